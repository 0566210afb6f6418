' Turns a cursor position into labelled coordinate text. Format returns an empty string if any
' coordinate is not finite or the view is unknown. Otherwise, a snapped point shows all three axes
' and an unsnapped one shows only the two axes of its view.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Globalization
Imports GarmeRen

Public NotInheritable Class CursorCoordinateReadout
    Public Shared Function IsFinite(point As Point3D) As Boolean
        Return RecMinCompat.IsFinite(point.X) AndAlso RecMinCompat.IsFinite(point.Y) AndAlso RecMinCompat.IsFinite(point.Z)
    End Function
    Public Shared Function Format(x As Double, y As Double, z As Double, view As TipoVista,
                               snapped As Boolean,
                               Optional culture As CultureInfo = Nothing) As String
        If Not IsFinite(New Point3D(x, y, z)) Then
            Return ""
        End If

        Dim text As String
        If snapped Then
            text = "X: {0:#,##0.##}  Y: {1:#,##0.##}  Z: {2:#,##0.##}"
        Else
            Select Case view
                Case TipoVista.XY
                    text = "X: {0:#,##0.##}  Y: {1:#,##0.##}"
                Case TipoVista.XZ
                    text = "X: {0:#,##0.##}  Z: {2:#,##0.##}"
                Case TipoVista.YZ
                    text = "Y: {1:#,##0.##}  Z: {2:#,##0.##}"
                Case Else
                    Return ""
            End Select
        End If

        ' Indexes 0, 1 and 2 map to x, y and z, so every pattern gets all three arguments. Under
        ' invariant culture, 1234.567 prints as 1,234.57.
        Return String.Format(If(culture, CultureInfo.CurrentCulture), text, x, y, z)
    End Function
End Class
