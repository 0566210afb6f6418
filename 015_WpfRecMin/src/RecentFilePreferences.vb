' Stores up to six recently opened files, each as a full path plus a format tag, in a JSON file
' that defaults to RecentFiles.json under RecMinPaths.AppDrawPath. Read loads the file and drops
' invalid entries, and it returns an empty array if the file is missing or on any error accepted
' by PreferenceError. Remember puts the new entry in front of the entries Read returns, writes the
' list to a uniquely named temporary file, moves that file over the target with a few retries, and
' finally deletes the temporary file.
Imports System.IO
Imports System.Linq
Imports System.Text.Json
Imports System.Threading
Imports RMFreeCore.Common

Public NotInheritable Class RecentFilePreferences
    Private ReadOnly _path As String

    Public Sub New(Optional path As String = Nothing)
        _path = If(path, IO.Path.Combine(RecMinPaths.AppDrawPath, "RecentFiles.json"))
    End Sub

    ''' <summary>
    ''' An entry needs a non-blank, fully qualified file name and a format from this fixed,
    ''' case-sensitive list.
    ''' </summary>
    Private Shared Function Valid(entry As Entry) As Boolean
        Return entry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entry.FileName) AndAlso
                IsPathFullyQualified(entry.FileName) AndAlso
                {"LIN", "TOT", "SUP", "SU", "PTS", "T3", "RMRX", "DXF", "SHP", "RASTER"}.Contains(entry.Format)
    End Function

    Public Function Read() As Entry()
        Try
            If File.Exists(_path) Then
                Dim values = JsonSerializer.Deserialize(Of Entry())(File.ReadAllText(_path))
                ' The valid entries are keyed by FileName with a case-insensitive ordinal
                ' comparer, and at most six are returned.
                If values IsNot Nothing Then Return DistinctBy(values.Where(AddressOf Valid),
                    Function(item) item.FileName, StringComparer.OrdinalIgnoreCase).Take(6).ToArray()
            End If
        Catch ex As Exception When PreferenceError(ex)
        End Try
        Return Array.Empty(Of Entry)()
    End Function

    ''' <summary>
    ''' Only these exception types are swallowed by Read and Remember; any other exception
    ''' propagates to the caller.
    ''' </summary>
    Private Shared Function PreferenceError(ex As Exception) As Boolean
        Return TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
    End Function

    Public Sub Remember(fileName As String, format As String)
        Dim temporary As String = Nothing
        Try
            ' The path is stored in full form, and the format is upper-cased. A null format
            ' becomes "", which Valid rejects, so nothing is saved.
            Dim item As New Entry() With {.FileName = IO.Path.GetFullPath(fileName), .Format = If(format, "").ToUpperInvariant()}
            If Not Valid(item) Then Return
            ' The new entry is placed first, and older entries with the same name in any letter
            ' case are dropped, which keeps at most six entries.
            Dim values = {item}.Concat(Read().Where(Function(old) Not String.Equals(old.FileName, item.FileName,
                StringComparison.OrdinalIgnoreCase))).Take(6).ToArray()
            Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(_path)))
            ' A GUID makes the temporary name unique beside the target file, so concurrent writers
            ' do not share a temporary file.
            temporary = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
            File.WriteAllText(temporary, JsonSerializer.Serialize(values))
            ' The move is tried up to four times, with pauses of 25, 50 and 75 ms. A fourth
            ' failure fails the filter and falls to the outer catch.
            For attempt = 0 To 3
                Try
                    FileMove(temporary, _path, True)
                    Exit For
                Catch ex As Exception When attempt < 3 AndAlso (TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException)
                    Thread.Sleep(25 * (attempt + 1))
                End Try
            Next
        Catch ex As Exception When PreferenceError(ex)
        Finally
            ' Cleans up the temporary file if the move did not happen; errors from deleting it are
            ' swallowed by the same filter.
            If temporary IsNot Nothing Then
                Try
                    File.Delete(temporary)
                Catch ex As Exception When PreferenceError(ex)
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This is the JSON shape of each element in the array.
    ''' </summary>
    Public NotInheritable Class Entry
        Public Property FileName As String
        Public Property Format As String
    End Class
End Class
