' Keeps one set of LinearGeometryParameters, loaded from a JSON file at construction and replaced
' by Save, which writes a temporary file and passes it to FileMove before updating the held value.
' Callers get and hand over copies made by a JSON round trip, so they never share the held
' instance.
Imports System.IO
Imports System.Text.Json
Imports GalvaRo.Lines

''' <summary>
''' Typed load/save for LinearGeometry parameters, stored as JSON.
''' </summary>
Public NotInheritable Class LinearGeometryPreferences
    Private ReadOnly _path As String
    Private _parameters As LinearGeometryParameters

    Public Sub New(Optional path As String = Nothing)
        ' With no path given, the file is a fixed name under AppDrawPath.
        _path = If(path, IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, "LinearGeometryPreferences.json"))
        _parameters = New LinearGeometryParameters()
        ' A missing, unreadable or invalid file leaves the defaults.
        Try
            If Not File.Exists(_path) Then Return
            Dim stored = JsonSerializer.Deserialize(Of LinearGeometryParameters)(File.ReadAllText(_path))
            If stored Is Nothing Then Return
            ' An ArgumentException from Validate is caught below, so the defaults stay.
            stored.Validate()
            _parameters = stored
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
        End Try
    End Sub

    Public Function GetParameters() As LinearGeometryParameters
        ' The round trip gives the caller a separate copy; edits to it change nothing until Save.
        Return JsonSerializer.Deserialize(Of LinearGeometryParameters)(
            JsonSerializer.Serialize(_parameters))
    End Function

    Public Sub Save(parameters As LinearGeometryParameters)
        ' Validating first keeps an invalid value off disk and out of memory.
        parameters.Validate()
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
        ' A unique name keeps concurrent saves off the same temporary file.
        Dim tmpPath As String = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllText(tmpPath, JsonSerializer.Serialize(parameters))
            FileMove(tmpPath, _path, overwrite:=True)
            _parameters = JsonSerializer.Deserialize(Of LinearGeometryParameters)(
                JsonSerializer.Serialize(parameters))
        Finally
            ' If writing or the move throws, the leftover temporary file is removed and the
            ' exception still propagates.
            If File.Exists(tmpPath) Then File.Delete(tmpPath)
        End Try
    End Sub

End Class
