Imports System.IO
Imports System.Text.Json

''' <summary>
''' Persists the block-surface cone angle chosen by the RecMin operator.
''' </summary>
Public NotInheritable Class BlockSurfaceConePreferences
    Private ReadOnly _path As String
    Private _angle As Double

    Public Sub New(Optional path As String = Nothing)
        _path = If(path, IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, "BlockSurfaceConePreferences.json"))
        _angle = New BlockSurfaceConeOptions().SlopeDegrees
        ' A missing, unreadable or invalid file leaves the default angle.
        Try
            If Not File.Exists(_path) Then Return
            Dim stored = JsonSerializer.Deserialize(Of BlockSurfaceConeOptions)(File.ReadAllText(_path))
            If stored IsNot Nothing AndAlso ValidAngle(stored.SlopeDegrees) Then _angle = stored.SlopeDegrees
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Validates the cone slope angle in degrees.
    ''' </summary>
    Private Shared Function ValidAngle(value As Double) As Boolean
        ' Both bounds are exclusive, and NaN or infinity is rejected.
        Return IsFinite(value) AndAlso value > 0.0 AndAlso value < 90.0
    End Function

    ''' <summary>
    ''' Returns the current cone angle.
    ''' </summary>
    Public Function GetAngle() As Double
        Return _angle
    End Function

    ''' <summary>
    ''' Saves the cone angle by replacing the complete preferences file.
    ''' </summary>
    Public Sub SaveAngle(value As Double)
        If Not ValidAngle(value) Then
            Throw New ArgumentException("InvalidAngle")
        End If

        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
        Dim temp As String = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllText(temp, JsonSerializer.Serialize(New BlockSurfaceConeOptions() With {.SlopeDegrees = value}))
            ' Four move attempts 25 ms apart; the last failure is not caught and reaches the
            ' caller.
            For attempt As Integer = 0 To 3
                Try
                    FileMove(temp, _path, True)
                    Exit For
                Catch ex As Exception When (TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException) AndAlso attempt < 3
                    System.Threading.Thread.Sleep(25)
                End Try
            Next
            ' Set only after the move succeeds, so a failed save keeps the old angle.
            _angle = value
        Finally
            ' Removes the temp file when the move never happened.
            If File.Exists(temp) Then File.Delete(temp)
        End Try
    End Sub
End Class
