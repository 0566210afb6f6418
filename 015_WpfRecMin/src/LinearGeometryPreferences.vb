Imports System.IO
Imports System.Text.Json
Imports GalvaRo.Lines

''' <summary>
''' Typed load/save for LinearGeometry parameters, stored as JSON.
''' </summary>
Public NotInheritable Class LinearGeometryPreferences
    Private ReadOnly _path As String
    Private _parameters As LinearGeometryParameters

    Public Function GetParameters() As LinearGeometryParameters
        ' The JSON round trip returns a separate object, so callers cannot alter the cached
        ' settings.
        Return JsonSerializer.Deserialize(Of LinearGeometryParameters)(
            JsonSerializer.Serialize(_parameters))
    End Function

    Public Sub Save(parameters As LinearGeometryParameters)
        parameters.Validate()
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
        Dim tmpPath As String = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllText(tmpPath, JsonSerializer.Serialize(parameters))
            ' Replaces the stored file only after the whole write has succeeded.
            FileMove(tmpPath, _path, overwrite:=True)
            ' Updated only after saving, so a failed save keeps the old settings.
            _parameters = parameters
        Finally
            If File.Exists(tmpPath) Then File.Delete(tmpPath)
        End Try
    End Sub

End Class
