' Stores the last roof-base calculation settings as JSON. Read loads and validates the file, and
' returns Nothing for a missing, unreadable or invalid file. Save writes through a temporary file.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text.Json
Imports RMFreeCore.Common

Public NotInheritable Class RoofBaseCalculationPreferences
    Private ReadOnly _path As String

    Public Sub New(Optional path As String = Nothing)
        ' A path from the caller wins; otherwise the file sits under the application drawing
        ' folder.
        _path = If(path, IO.Path.Combine(RecMinPaths.AppDrawPath, "RoofBaseLastCalculation.json"))
    End Sub

    Public Function Read() As RoofBaseCalculationMemory
        Try
            If Not File.Exists(_path) Then Return Nothing

            Dim data = JsonSerializer.Deserialize(Of RoofBaseCalculationMemory)(File.ReadAllText(_path))
            ' Any failed check discards the whole record: a StepSize of 0, an OutputMode of 3 or a
            ' null Guides list all yield Nothing.
            If data Is Nothing OrElse data.Version <> 1 OrElse
               Not {"@lithology", "@zones"}.Contains(data.Field) OrElse
               String.IsNullOrWhiteSpace(data.Category) OrElse
               Not IsFinite(data.StepSize) OrElse data.StepSize <= 0R OrElse
               Not IsFinite(data.Extension) OrElse data.Extension < 0R OrElse
               data.OutputMode < 0 OrElse data.OutputMode > 2 OrElse
               data.Holes Is Nothing OrElse data.Intervals Is Nothing OrElse data.Guides Is Nothing Then
                Return Nothing
            End If

            Return data
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                  TypeOf ex Is UnauthorizedAccessException OrElse
                                  TypeOf ex Is JsonException OrElse
                                  TypeOf ex Is ArgumentException
            ' Only I/O, access, JSON and argument errors are swallowed; other exceptions still
            ' reach the caller.
            Return Nothing
        End Try
    End Function

    Public Sub Save(data As RoofBaseCalculationMemory)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))

        ' The GUID suffix gives each save its own temp file beside the target.
        Dim temporaryPath = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllText(temporaryPath, JsonSerializer.Serialize(data))
            FileMove(temporaryPath, _path, overwrite:=True)
        Finally
            ' Removes a temp file left behind when the write or the move fails.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Sub
End Class
