' Picks and records the starting folder for file dialogs, keyed by the project's default deposit
' plus a format category. Key builds the lookup key from Category. InitialDirectory reads a JSON
' file of folders shared across projects, but only for projects with a default deposit, and then
' falls back to the project's own FileDialogDirectories map. Remember writes to the project map
' and then to the shared file. Exceptions of the kinds listed in PreferenceError are swallowed;
' any other exception propagates.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports MelviLor

''' <summary>
''' Remembers file dialog directories per project deposit/category.
''' </summary>
Public NotInheritable Class ProjectFileFolderPreferences
    Private ReadOnly _path As String

    Public Sub New(Optional path As String = Nothing)
        ' With no path given, the shared JSON file sits under RecMinPaths.AppDrawPath.
        _path = If(path, IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath,
                                      "FileDialogFolders.json"))
    End Sub

    Public Shared Function Category(format As String) As String
        ' A null format becomes empty, leading dots are dropped and case is ignored, so ".png"
        ' gives "PNG" and then "Images", while null or "" gives "Other".
        Select Case (If(format, "")).TrimStart("."c).ToUpperInvariant()
            Case "RMRX"
                Return "RMRX"
            Case "TOT", "SU", "SUP", "T3", "LIN", "PTS"
                Return "RecMin"
            Case "DXF", "DWG"
                Return "DXF"
            Case "RASTER", "BMP", "PNG", "JPG", "JPEG", "TIF", "TIFF",
                 "GIF", "ECW", "JP2", "IMG", "ASC", "VRT"
                Return "Images"
            Case "SHP"
                Return "Shape"
            Case Else
                Return "Other"
        End Select
    End Function

    Private Shared Function Key(project As ProyectoGeom, format As String) As String
        Dim deposit = project.DefaultDeposit
        ' Without a deposit every key starts with "drawing", and such keys only ever reach the
        ' project's own map, never the shared file.
        Dim depositKey = "drawing"
        If deposit IsNot Nothing Then
            ' A nonzero Codigo identifies the deposit by itself; otherwise the key uses type,
            ' connection id, database and the upper-cased FileAccess, so paths differing only in
            ' case share a key.
            Dim parts = If(deposit.Codigo <> 0UI,
                {"deposit", deposit.Codigo.ToString(CultureInfo.InvariantCulture)},
                {deposit.TipoBd.ToString(), deposit.IdConnection.ToString(CultureInfo.InvariantCulture), deposit.Database,
                 (If(deposit.FileAccess, "")).ToUpperInvariant()})
            ' The parts array is serialized to JSON and passed through Sha256HashData and
            ' ToHexString, then joined with the category, e.g. "<hex>/DXF".
            depositKey = ToHexString(Sha256HashData(System.Text.Encoding.UTF8.GetBytes(
                JsonSerializer.Serialize(parts))))
        End If
        Return $"{depositKey}/{Category(format)}"
    End Function

    Private Function Load() As Dictionary(Of String, String)
        Try
            If File.Exists(_path) Then
                Dim result = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(File.ReadAllText(_path))
                ' A file containing JSON null deserializes to Nothing and falls through to an
                ' empty dictionary.
                If result IsNot Nothing Then Return result
            End If
        Catch ex As Exception When PreferenceError(ex)
        End Try
        Return New Dictionary(Of String, String)(StringComparer.Ordinal)
    End Function

    Private Shared Function PreferenceError(ex As Exception) As Boolean
        Return TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
            TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException OrElse
            TypeOf ex Is NotSupportedException
    End Function

    Public Function InitialDirectory(project As ProyectoGeom, format As String) As String
        If project Is Nothing OrElse project.IsDisposed Then Return Nothing

        Dim folder As String = Nothing
        Dim preferenceKey = Key(project, format)
        If project.DefaultDeposit IsNot Nothing Then
            ' On a missing key, folder is Nothing, which Directory.Exists treats as false, so the
            ' code falls back to the project map.
            Load().TryGetValue(preferenceKey, folder)
            If Directory.Exists(folder) Then Return folder
        End If

        ' This path is also taken when the saved shared folder has been deleted.
        project.FileDialogDirectories.TryGetValue(preferenceKey, folder)
        Return If(Directory.Exists(folder), folder, Nothing)
    End Function

    Public Sub Remember(project As ProyectoGeom, format As String, fileName As String)
        If project Is Nothing OrElse project.IsDisposed OrElse String.IsNullOrWhiteSpace(fileName) Then Return
        Dim tempFile As String = Nothing

        Try
            ' A relative name is resolved against the current directory; a folder that no longer
            ' exists is not recorded.
            Dim folder = Path.GetDirectoryName(Path.GetFullPath(fileName))
            If Not Directory.Exists(folder) Then Return

            Dim preferenceKey = Key(project, format)
            ' The project map is updated before the shared file is touched, so it keeps the folder
            ' even if the file write fails.
            project.FileDialogDirectories(preferenceKey) = folder
            If project.DefaultDeposit Is Nothing Then Return

            ' The file is read without swallowing errors, so an unreadable file is left untouched.
            Dim preferences As Dictionary(Of String, String) = Nothing
            If File.Exists(_path) Then
                preferences = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(File.ReadAllText(_path))
            End If
            If preferences Is Nothing Then preferences = New Dictionary(Of String, String)(StringComparer.Ordinal)
            preferences(preferenceKey) = folder
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
            ' The temporary file is written beside the target and then moved onto _path with
            ' FileMove; the Finally block deletes it if it is still there.
            tempFile = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
            File.WriteAllText(tempFile, JsonSerializer.Serialize(preferences))
            FileMove(tempFile, _path, True)
        Catch ex As Exception When PreferenceError(ex)
        Finally
            If tempFile IsNot Nothing Then
                Try
                    If File.Exists(tempFile) Then File.Delete(tempFile)
                Catch ex As Exception When PreferenceError(ex)
                End Try
            End If
        End Try
    End Sub

    Public Sub RememberOpened(project As ProyectoGeom, context As ProyectoGeom, format As String, fileName As String)
        Remember(project, format, fileName)
        ' When the opened project has no deposit but a different context project has one, the
        ' folder is also stored under the context's deposit key.
        If project IsNot Nothing AndAlso project.DefaultDeposit Is Nothing AndAlso
           context?.DefaultDeposit IsNot Nothing AndAlso Not ReferenceEquals(project, context) Then
            Remember(context, format, fileName)
        End If
    End Sub
End Class
