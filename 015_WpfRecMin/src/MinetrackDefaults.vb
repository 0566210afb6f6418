' Loads and stores the default Minetrack login. Save turns credentials into JSON, encrypts them
' with DPAPI for the current Windows user, and replaces the identity file through a temporary
' file. Read tries the sources in order: that file, then the newest legacy OreControl user.config
' (importing its preferences and saving the credentials through Save), then two environment
' variables, and last an embedded DPAPI-protected resource. TryRead wraps Read and turns the
' expected I/O, crypto, JSON and validation failures into Nothing. Every DPAPI call passes the
' same entropy bytes, so Read can only decrypt what Save wrote while that string stays identical.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports OreControl.Services
Imports RMFreeCore.Common
Imports RMFreeCore.Integrations.Minetrack

''' <summary>Default credentials stored in Identity.bin and seeded from legacy OreControl settings once.</summary>
Friend NotInheritable Class MinetrackDefaults

    ''' <summary>
    ''' Resolved once, when the class is first used; every read and write goes through this one
    ''' path.
    ''' </summary>
    Private Shared ReadOnly IdentityPath As String = RecMinUserStorage.Default.IdentityPath

    Public Shared Sub Save(credentials As MinetrackCredentials)
        ' The plaintext JSON buffer is cleared in Finally, whether encryption and writing succeed
        ' or throw.
        Dim plain = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(credentials))
        Try
            ' These entropy bytes must match the ones in Read; otherwise Unprotect raises a
            ' CryptographicException and TryRead returns Nothing.
            Dim protectedBytes = ProtectedData.Protect(plain, Encoding.UTF8.GetBytes("RecMin.Minetrack.Defaults.v1"),
                DataProtectionScope.CurrentUser)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IdentityPath))
            ' Writing to a sibling .tmp file and then moving it over the target with overwrite
            ' keeps a half-written file from replacing a good identity file.
            IO.File.WriteAllBytes(IdentityPath & ".tmp", protectedBytes)
            FileMove(IdentityPath & ".tmp", IdentityPath, True)
        Finally
            Array.Clear(plain, 0, plain.Length)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing for the listed exception types, which include Read's
    ''' InvalidOperationException for incomplete credentials or a missing resource; any other
    ''' exception still propagates.
    ''' </summary>
    Public Shared Function TryRead() As MinetrackCredentials
        Try
            Return Read()
        Catch ex As Exception When TypeOf ex Is CryptographicException OrElse TypeOf ex Is IO.IOException OrElse
            TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is Text.Json.JsonException OrElse
            TypeOf ex Is UnauthorizedAccessException
            Return Nothing
        End Try
    End Function

    Public Shared Function Read() As MinetrackCredentials
        ' The user's Identity.bin wins. Otherwise the most recently written legacy
        ' OreControl user.config is imported by reading its XML directly.
        If IO.File.Exists(IdentityPath) Then
            ' If the identity file exists but can't be decrypted or is incomplete, this throws
            ' rather than falling through to the legacy, environment or resource sources.
            Dim plain = ProtectedData.Unprotect(IO.File.ReadAllBytes(IdentityPath),
                Encoding.UTF8.GetBytes("RecMin.Minetrack.Defaults.v1"), DataProtectionScope.CurrentUser)
            Try
                ' Uses the default case-sensitive property matching on the UTF-8 bytes, which
                ' suits JSON written by Save.
                Dim credentials = JsonSerializer.Deserialize(Of MinetrackCredentials)(plain)
                If credentials Is Nothing OrElse String.IsNullOrWhiteSpace(credentials.Email) OrElse
                    String.IsNullOrWhiteSpace(credentials.Password) Then _
                    Throw New InvalidOperationException("MinetrackCredentials")
                Return credentials
            Finally
                Array.Clear(plain, 0, plain.Length)
            End Try
        End If
        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim candidates As New List(Of IO.FileInfo)()
        ' Both LocalApplicationData roots are scanned for OreControl* subfolders, and each
        ' user.config anywhere below them becomes a candidate.
        For Each root In {IO.Path.Combine(local, "OreControl"), IO.Path.Combine(local, "LanriTra")}
            If IO.Directory.Exists(root) Then
                For Each directory In IO.Directory.GetDirectories(root, "OreControl*")
                    candidates.AddRange(New IO.DirectoryInfo(directory).EnumerateFiles("user.config",
                        IO.SearchOption.AllDirectories))
                Next
            End If
        Next
        ' The newest file by last write time is tried first; a file that lacks a non-blank ApiUser
        ' or ApiPassword, or fails with an IO or XML error, is skipped and the next older one is
        ' tried.
        For Each file In candidates.OrderByDescending(Function(f) f.LastWriteTimeUtc)
            Try
                Dim document = XDocument.Load(file.FullName)
                Dim settings = document.Descendants("setting").ToArray()
                ' Takes the value child of the first setting element whose name attribute is
                ' ApiUser; the null-conditional operators yield Nothing when either is absent.
                Dim user = settings.FirstOrDefault(Function(s) CStr(s.Attribute("name")) = "ApiUser") _
                    ?.Element("value")?.Value
                Dim password = settings.FirstOrDefault(Function(s) CStr(s.Attribute("name")) = "ApiPassword") _
                    ?.Element("value")?.Value
                If String.IsNullOrWhiteSpace(user) OrElse String.IsNullOrWhiteSpace(password) Then Continue For
                Dim credentials = New MinetrackCredentials(user, password)
                ' Preferences are imported and credentials saved only from the first usable file,
                ' so later runs find the identity file and skip this scan; an IOException from
                ' Save is caught below and moves on to the next candidate.
                ApiIdentity.ImportPreferences(document)
                Save(credentials)
                Return credentials
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is System.Xml.XmlException
            End Try
        Next

        ' The environment variables are used only as a pair and are not written to the identity
        ' file.
        Dim email = Environment.GetEnvironmentVariable("MINETRACK_EMAIL")
        Dim pass = Environment.GetEnvironmentVariable("MINETRACK_PASSWORD")
        If Not String.IsNullOrWhiteSpace(email) AndAlso Not String.IsNullOrWhiteSpace(pass) Then
            Return New MinetrackCredentials(email, pass)
        End If

        ' Last resort is the embedded resource; if it is absent, an InvalidOperationException is
        ' raised, which TryRead maps to Nothing.
        Using resource As IO.Stream = GetType(MinetrackDefaults).Assembly.GetManifestResourceStream(
            "WpfRecMin.Resources.MinetrackDefaults.bin")
            Using memory As New IO.MemoryStream()
                If resource Is Nothing Then Throw New InvalidOperationException("MinetrackCredentials")
                resource.CopyTo(memory)
                Dim plain = ProtectedData.Unprotect(memory.ToArray(), Encoding.UTF8.GetBytes("RecMin.Minetrack.Defaults.v1"),
                    DataProtectionScope.CurrentUser)
                Try
                    ' Here the bytes are decoded to a string and property names match
                    ' case-insensitively, unlike the identity-file path.
                    Dim credentials = JsonSerializer.Deserialize(Of MinetrackCredentials)(Encoding.UTF8.GetString(plain),
                        New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
                    If credentials Is Nothing OrElse String.IsNullOrWhiteSpace(credentials.Email) OrElse
                        String.IsNullOrWhiteSpace(credentials.Password) Then _
                        Throw New InvalidOperationException("MinetrackCredentials")
                    Return credentials
                Finally
                    Array.Clear(plain, 0, plain.Length)
                End Try
            End Using
        End Using
    End Function

End Class
