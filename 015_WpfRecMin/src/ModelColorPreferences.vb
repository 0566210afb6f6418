Imports System.IO
Imports System.Text.Json
Imports RMFreeCore.Common

''' <summary>Tool result color palette stored in one easy-to-edit JSON file.</summary>
Public NotInheritable Class ModelColorPreferences
    Private ReadOnly _path As String
    ''' <summary>
    ''' Shared across all instances, so saves from every tool in this process are serialized.
    ''' Reads do not take this lock.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object()

    ''' <summary>Selects the common palette file for a result tool.</summary>
    Public Sub New(tool As String, Optional path As String = Nothing)
        ' Without an explicit path, a tool named "Block" uses "BlockColors.json" under the
        ' drawing folder.
        _path = If(path, IO.Path.Combine(RecMinPaths.AppDrawPath, tool & "Colors.json"))
    End Sub

    Private Function ReadAll() As Dictionary(Of String, Integer)
        Try
            If File.Exists(_path) Then
                ' The copy makes key lookup case-insensitive. A file holding only "null" makes
                ' the copy throw ArgumentNullException, which is caught below. Keys that
                ' differ only in case make the copy throw too. In both cases the file reads as
                ' empty.
                Return New Dictionary(Of String, Integer)(JsonSerializer.Deserialize(Of Dictionary(Of String, Integer))(File.ReadAllText(_path)), StringComparer.OrdinalIgnoreCase)
            End If
        Catch ex As Exception When (TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException)
        End Try
        ' A missing, locked or malformed file yields an empty palette, so Read returns its
        ' fallbacks.
        Return New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>Reports whether this palette stores the named class color.</summary>
    Public Function Contains(key As String) As Boolean
        Return ReadAll().ContainsKey(key)
    End Function

    ''' <summary>Returns the palette stored for this result tool.</summary>
    Public Function ReadPalette() As Dictionary(Of String, Integer)
        Return ReadAll()
    End Function

    ''' <summary>Reads a saved color, or the fallback when none is saved.</summary>
    ''' <param name="key">Class or layer name to look up.</param>
    ''' <param name="fallback">ARGB value used when the class has not been saved yet.</param>
    ''' <returns>Saved ARGB value, or fallback.</returns>
    Public Function Read(key As String, fallback As Integer) As Integer
        Dim value As Integer
        Return If(ReadAll().TryGetValue(key, value), value, fallback)
    End Function

    ''' <summary>Saves one class color by rewriting the common palette file.</summary>
    ''' <param name="key">Class or layer name.</param>
    ''' <param name="argb">ARGB color to save.</param>
    Public Sub [Save](key As String, argb As Integer)
        [Save](New Dictionary(Of String, Integer) From {{key, argb}})
    End Sub

    ''' <summary>Applies color changes from one result tool and rewrites the whole common palette file.</summary>
    Public Sub [Save](values As IReadOnlyDictionary(Of String, Integer))
        ' The lock covers the whole read, merge and write, so concurrent saves in this process
        ' keep each other's keys. Other processes are not covered.
        SyncLock Gate
            Dim palette = ReadAll()
            For Each item In values
                palette(item.Key) = item.Value
            Next

            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
            ' The unique temporary file sits beside the target, so the move replaces it within
            ' one folder and readers never see a half-written palette.
            Dim temp = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                File.WriteAllText(temp, JsonSerializer.Serialize(palette))
                ' Up to four tries with three 25 ms waits. On the last try the filter is
                ' false, so the error reaches the caller.
                For attempt = 0 To 3
                    Try
                        FileMove(temp, _path, True)
                        Exit For
                    Catch ex As Exception When (TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException) AndAlso attempt < 3
                        Threading.Thread.Sleep(25)
                    End Try
                Next
            Finally
                ' After a successful move the temporary file is gone. After a failure it is
                ' removed here.
                If File.Exists(temp) Then File.Delete(temp)
            End Try
        End SyncLock
    End Sub
End Class
