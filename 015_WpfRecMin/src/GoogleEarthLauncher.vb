' Finds a Google Earth executable and opens the given file with it. Fixed install paths under the
' program-files and local-data folders are collected first, registry App Paths entries are then
' put ahead of them, and the first candidate that exists is started through the shell with the
' file's full path. If no candidate exists, a FileNotFoundException with a localized message is
' thrown.
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32

Friend NotInheritable Class GoogleEarthLauncher

    Public Shared Sub Open(path As String)
        Dim candidates As New List(Of String)

        Dim programFoldersRoots = {
            Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
            Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86),
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        }

        For Each root In programFoldersRoots
            If String.IsNullOrEmpty(root) Then Continue For
            For Each folderName In {"Google Earth Pro", "Google Earth"}
                candidates.Add(IO.Path.Combine(root, "Google", folderName, "client", "googleearth.exe"))
            Next
        Next

        For Each hive In {Registry.CurrentUser, Registry.LocalMachine}
            Using key = hive.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\googleearth.exe")
                ' The null-conditional call yields Nothing when the subkey is absent, and the
                ' empty value name reads the key's default value.
                Dim registryValue = TryCast(key?.GetValue(""), String)
                If Not String.IsNullOrWhiteSpace(registryValue) Then
                    ' Inserting at index zero gives registry paths priority over folder guesses.
                    ' Because HKLM is processed after HKCU, its entry ends up first. The trim
                    ' removes surrounding quotes that a registry path may carry.
                    candidates.Insert(0, registryValue.Trim(""""c))
                End If
            End Using
        Next

        Dim executable = candidates.FirstOrDefault(Function(candidate) File.Exists(candidate))
        If executable Is Nothing Then
            Throw New FileNotFoundException(KmlExportOptionsWindow.T("EarthMissing"))
        End If

        Dim psi As New ProcessStartInfo(executable) With {
            .UseShellExecute = True
        }
        ' Quoting keeps a path with spaces as one argument, and GetFullPath resolves a relative
        ' path against the current directory.
        psi.Arguments = """" & IO.Path.GetFullPath(path) & """"
        Process.Start(psi)
    End Sub

End Class
