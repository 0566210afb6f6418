' Keeps section loft preferences (colour, model name, parameters) in a JSON file. The constructor
' loads and validates the file once and falls back to defaults on failure. GetOptions hands out a
' copy of the cached options, and Save validates, writes through a temporary file, then caches its
' own copy.
Imports System.IO
Imports System.Text.Json
Imports GalvaRo.Lines

Public Class SectionLoftOptions
    Public Property ColorArgb As Integer = Drawing.Color.FromArgb(197, 154, 82).ToArgb
    Public Property ModelName As String = ""
    Public Property Parameters As New SectionLoftParameters

End Class


Public NotInheritable Class SectionLoftPreferences

    Private ReadOnly _path As String
    Private _options As SectionLoftOptions

    Public Sub New(Optional path As String = Nothing)
        _path = If(path, IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, "SectionLoftPreferences.json"))
        _options = New SectionLoftOptions()
        ' A missing, unreadable or invalid file leaves the defaults.
        Try
            If Not File.Exists(_path) Then Return
            Dim stored = JsonSerializer.Deserialize(Of SectionLoftOptions)(File.ReadAllText(_path))
            If stored Is Nothing Then Return
            ' Validate may normalise the stored object in place, and its ArgumentException is
            ' caught below, so defaults remain.
            Validate(stored)
            _options = stored
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
        End Try
    End Sub

    Private Shared Sub Validate(options As SectionLoftOptions)
        If options.Parameters Is Nothing Then Throw New ArgumentException("InvalidParameters")
        options.Parameters.Validate()
        For Each lEnd In {options.Parameters.First, options.Parameters.Last}
            ' Both end sections need a positive length.
            If lEnd.Length <= 0 Then Throw New ArgumentException("InvalidParameters")
        Next
        options.ModelName = If(options.ModelName, "")
        ' Forces alpha to 255, e.g. &H00C59A52 becomes &HFFC59A52.
        options.ColorArgb = options.ColorArgb Or &HFF000000
    End Sub

    Public Function GetOptions() As SectionLoftOptions
        Dim json = JsonSerializer.Serialize(Of SectionLoftOptions)(_options)
        ' The JSON round trip gives callers a separate object, so edits to it leave the cache
        ' unchanged.
        Return JsonSerializer.Deserialize(Of SectionLoftOptions)(json)
    End Function

    Public Sub Save(options As SectionLoftOptions)
        ' Runs before any write, so invalid options never reach disk; it also normalises the
        ' caller's object.
        Validate(options)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
        Dim tempPath = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllText(tempPath, JsonSerializer.Serialize(options))
            FileMove(tempPath, _path, overwrite:=True)
            Dim json = JsonSerializer.Serialize(Of SectionLoftOptions)(options)
            ' Caches a copy only after the move, so the cache never runs ahead of the file.
            _options = JsonSerializer.Deserialize(Of SectionLoftOptions)(json)
        Finally
            ' Removes the temporary file if the write or move failed.
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Sub

End Class
