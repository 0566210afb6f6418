' Holds the editable measurements of one vertex and turns them into localized text, one line per
' value that is present, so a measurement with no values produces an empty string.
Imports System.Globalization

Imports RMFreeCore.Localization
Imports GarmeRen

''' <summary>
''' Mediciones editables de un vértice geométrico.
''' </summary>
Public NotInheritable Class GeometryVertexMeasurement

    Public Property Position As Point3D

    Public Property PreviousLength As Double?
    Public Property NextLength As Double?
    Public Property AngleDegrees As Double?

    ''' <summary>
    ''' DisplayText reads Length directly, so this must not be set to Nothing.
    ''' </summary>
    Public Property BranchLengths As Double() = Array.Empty(Of Double)()

    Public Function DisplayText() As String

        ' The current UI culture sets the decimal separator, and "0.###" keeps up to three
        ' decimals, so 1.23456 shows as 1.235 and 2.5 as 2.5.
        Dim culture = CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)
        Dim lines As New List(Of String)()

        If PreviousLength.HasValue Then
            lines.Add(LocalizationService.T("MainWindow", "Edit.PreviousLength", PreviousLength.Value.ToString("0.###", culture)))
        End If

        If NextLength.HasValue Then
            lines.Add(LocalizationService.T("MainWindow", "Edit.NextLength", NextLength.Value.ToString("0.###", culture)))
        End If

        If AngleDegrees.HasValue Then
            lines.Add(LocalizationService.T("MainWindow", "Edit.VertexAngle", AngleDegrees.Value.ToString("0.###", culture)))
        End If

        If BranchLengths.Length > 0 Then
            ' The full count is passed, but only six values are listed, each with " m". With eight
            ' branches, the count is 8 and six values are followed by "; …".
            lines.Add(LocalizationService.T("MainWindow", "Edit.BranchLengths", BranchLengths.Length, String.Join("; ", BranchLengths.Take(6).Select(Function(v) v.ToString("0.###", culture) & " m")) & If(BranchLengths.Length > 6, "; …", "")))
        End If

        Return String.Join(Environment.NewLine, lines)

    End Function

End Class
