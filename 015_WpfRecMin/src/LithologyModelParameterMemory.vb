Imports System.IO
Imports System.Text.Json
Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces
Imports RMFreeCore.Common

''' <summary>Implicit link remembered across program sessions.
''' Hole and category keys are stable across different geometric models.</summary>
Public NotInheritable Class RememberedImplicitLink
    Public Property CategoryKey As String
    Public Property FirstHole As String
    Public Property SecondHole As String
    Public Property Link As ImplicitIntervalLink
End Class

''' <summary>Persistent set of remembered implicit links.</summary>
Public NotInheritable Class ImplicitLinkMemory
    Public Property Version As Integer = 1
    Public Property UseLocalEllipsoids As Boolean
    Public Property LastCategoryKey As String
    Public Property Links As New List(Of RememberedImplicitLink)
End Class

''' <summary>Persistencia JSON de <see cref="LithologyModelParameters"/> en el directorio de datos de usuario.</summary>
Public NotInheritable Class LithologyModelPreferences

    Private ReadOnly _path As String
    ''' <summary>
    ''' The links file must be read and written with these same options; the parameters file
    ''' uses the defaults.
    ''' </summary>
    Private Shared ReadOnly LinkJson As JsonSerializerOptions = New JsonSerializerOptions With {
        .IncludeFields = True}

    Public Sub New(Optional path As String = Nothing)
        _path = If(path, IO.Path.Combine(RecMinPaths.AppDrawPath, "LithologyModelPreferences.json"))
    End Sub

    Public Function Read() As LithologyModelParameters
        Try
            If File.Exists(_path) Then
                ' A file holding the JSON literal null deserializes to Nothing and falls
                ' through to defaults.
                Dim loaded = JsonSerializer.Deserialize(Of LithologyModelParameters)(File.ReadAllText(_path))
                If loaded IsNot Nothing Then
                    loaded.Grid()
                    ' RecMin.Core replaces this for the current project and does not expose it to the UI.
                    loaded.IncludedCategories = Nothing
                    Return loaded
                End If
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                  TypeOf ex Is UnauthorizedAccessException OrElse
                                  TypeOf ex Is JsonException OrElse
                                  TypeOf ex Is ArgumentException
            ' Invalid or inaccessible preferences: continue with application defaults.
        End Try
        Return New LithologyModelParameters()
    End Function

    Public Sub Save(data As LithologyModelParameters)
        data.Grid()
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
        ' Round-trips through JSON to get a copy, so clearing IncludedCategories below leaves
        ' the caller's object unchanged.
        Dim persisted = JsonSerializer.Deserialize(Of LithologyModelParameters)(JsonSerializer.Serialize(data))
        ' Project-specific categories may not be available when the program starts.
        persisted.IncludedCategories = Nothing
        ' A unique name beside the target keeps concurrent saves apart and lets the move stay
        ' within one folder.
        Dim temporary = $"{_path}.{Guid.NewGuid():N}.tmp"
        Try
            File.WriteAllText(temporary, JsonSerializer.Serialize(persisted))
            CommitTemporary(temporary, _path)
        Finally
            ' Only finds the file when the write or move failed; after a successful move the
            ' temporary no longer exists.
            If File.Exists(temporary) Then File.Delete(temporary)
        End Try
    End Sub

    Public Function ReadIntervalLinks() As ImplicitLinkMemory
        Try
            Dim path = _path & ".interval-links.json"
            If File.Exists(path) Then
                Dim data = JsonSerializer.Deserialize(Of ImplicitLinkMemory)(File.ReadAllText(path), LinkJson)
                ' An unknown Version or missing Links list gives defaults. Otherwise bad
                ' entries are dropped one by one and the rest are kept.
                If data IsNot Nothing AndAlso data.Version = 1 AndAlso data.Links IsNot Nothing Then
                    data.Links = data.Links.Where(AddressOf ValidRememberedLink).ToList()
                    Return data
                End If
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                  TypeOf ex Is UnauthorizedAccessException OrElse
                                  TypeOf ex Is JsonException OrElse
                                  TypeOf ex Is ArgumentException
            ' Remembered links are optional; an invalid file must not affect model launch.
        End Try
        Return New ImplicitLinkMemory
    End Function

    Private Shared Function ValidRememberedLink(item As RememberedImplicitLink) As Boolean
        ' IndexOf < 1 rejects a key with no NUL character (-1) and one that starts with it
        ' (0), so the key needs a non-empty part before a NUL.
        If item Is Nothing OrElse String.IsNullOrEmpty(item.CategoryKey) OrElse item.CategoryKey.IndexOf(ChrW(0)) < 1 OrElse
           String.IsNullOrEmpty(item.FirstHole) OrElse String.IsNullOrEmpty(item.SecondHole) Then Return False
        Dim link = item.Link
        If link Is Nothing OrElse link.First Is Nothing OrElse link.Second Is Nothing OrElse
           String.IsNullOrEmpty(link.First.Category) OrElse
           (link.FirstPath IsNot Nothing AndAlso link.FirstPath.Length < 2) OrElse
           (link.SecondPath IsNot Nothing AndAlso link.SecondPath.Length < 2) Then Return False
        Try
            ImplicitIntervalLinks.Validate(link)
            Dim start = link.Start
            Dim [end] = link.End
            Dim values = New Double() {start.X, start.Y, start.Z, [end].X, [end].Y, [end].Z}
            ' Rejects NaN or infinite endpoints; one such coordinate drops the whole link.
            Return values.All(Function(value) IsFinite(value))
        Catch e As ArgumentException
            Return False
        End Try
    End Function

    Public Sub SaveIntervalLinks(data As ImplicitLinkMemory)
        Dim linksPath = _path & ".interval-links.json"
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(linksPath)))
        Dim temporary = $"{linksPath}.{Guid.NewGuid():N}.tmp"
        Try
            File.WriteAllText(temporary, JsonSerializer.Serialize(data, LinkJson))
            CommitTemporary(temporary, linksPath)
        Finally
            If File.Exists(temporary) Then File.Delete(temporary)
        End Try
    End Sub

    Private Shared Sub CommitTemporary(temporary As String, destination As String)
        ' This local transaction is brief (temporary write + atomic replacement).
        ' A small short bounded wait is used only for transient contention,
        ' without an asynchronous state machine; repeated failures
        ' are given to the owning operation instead of remaining hidden in a
        ' background task or weakening durability.
        For attempt = 0 To 3
            Try
                ' Overwrite is true, so an existing target is replaced in one step.
                FileMove(temporary, destination, True)
                Exit For
            Catch e As IOException When attempt < 3
                ' Waits 25, 50 and 75 ms after the first three failures. On the fourth attempt
                ' the filters no longer match, so the exception reaches the caller.
                Threading.Thread.Sleep(25 * (attempt + 1))
            Catch e As UnauthorizedAccessException When attempt < 3
                Threading.Thread.Sleep(25 * (attempt + 1))
            End Try
        Next
    End Sub

End Class
