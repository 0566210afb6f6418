' Stores the surface envelope flags in a JSON file, loaded once in the constructor and left at
' defaults when the file is absent or unreadable. GetOptions returns a copy, and SaveOptions
' writes a temp file, passes it to FileMove and only then updates the cached options.
Imports System.IO
Imports System.Text.Json

Public Class SurfaceEnvelopeOptions
    Public Property Upper As Boolean = True
    Public Property HideSources As Boolean = True
    Public Property CleanGeometry As Boolean = True
    Public Property OmitVerticalFaces As Boolean = False
End Class

Public NotInheritable Class SurfaceEnvelopePreferences
    Private ReadOnly _path As String
    Private _options As SurfaceEnvelopeOptions

    Public Sub New(Optional path As String = Nothing)
        _path = If(path, IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, "SurfaceEnvelopePreferences.json"))
        _options = New SurfaceEnvelopeOptions()
        ' A missing or unreadable file leaves the defaults.
        Try
            ' A file holding JSON null deserializes to Nothing, so the defaults are kept.
            If File.Exists(_path) Then _options = If(JsonSerializer.Deserialize(Of SurfaceEnvelopeOptions)(File.ReadAllText(_path)), _options)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
        End Try
    End Sub

    Public Function GetOptions() As SurfaceEnvelopeOptions
        ' A fresh copy stops callers from changing the cached options.
        Return New SurfaceEnvelopeOptions With {.Upper = _options.Upper, .HideSources = _options.HideSources, .CleanGeometry = _options.CleanGeometry, .OmitVerticalFaces = _options.OmitVerticalFaces}
    End Function

    Public Sub SaveOptions(upper As Boolean, hideSources As Boolean, cleanGeometry As Boolean, Optional omitVerticalFaces As Boolean = False)
        Dim opts = New SurfaceEnvelopeOptions With {.Upper = upper, .HideSources = hideSources, .CleanGeometry = cleanGeometry, .OmitVerticalFaces = omitVerticalFaces}
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(_path)))
        ' The random suffix keeps concurrent saves from sharing one temp file.
        Dim tempPath = _path & "." & Guid.NewGuid.ToString("N") & ".tmp"
        Try
            File.WriteAllText(tempPath, JsonSerializer.Serialize(opts))
            FileMove(tempPath, _path, True)
            _options = opts
        Finally
            ' Removes the temp file if the write or move threw and left it behind.
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Sub
End Class
