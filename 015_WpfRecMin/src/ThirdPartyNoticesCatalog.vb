' Loads a component catalogue from components.json under a root folder and reads the notice files
' that the catalogue refers to. The constructor parses the JSON once into Components.
' ResolveNotice keeps a relative path inside the root, and ReadNotice builds on it to check file
' type and size before returning plain text.
Imports System.IO
Imports System.Text.Json

''' <summary>
''' Read-only access to the packaged third-party catalogue consumed by the UI.
''' </summary>
Public NotInheritable Class ThirdPartyNoticesCatalog

    Public ReadOnly Property Components As New List(Of Component)
    Private ReadOnly _root As String

    Public Sub New(root As String)
        _root = Path.GetFullPath(root)

        Using document = JsonDocument.Parse(File.ReadAllText(Path.Combine(_root, "components.json")))
            Dim data = document.RootElement
            ' GetProperty throws when the key is missing and GetInt32 throws when the value is not
            ' a number, and any version other than 1 is refused.
            data = data.GetProperty("SchemaVersion")
            If data.GetInt32 <> 1 Then Throw New InvalidDataException("Catalogue schema")

            data = document.RootElement
            data = data.GetProperty("Components")
            For Each e In data.EnumerateArray
                Dim item As New Component

                ' Each key is also the name of a Component string property, which is set by
                ' reflection; missing or non-string values keep the empty default.
                For Each name In {"Name", "Version", "DeclaredLicense", "Authors"}
                    Dim value As JsonElement
                    If e.TryGetProperty(name, value) AndAlso value.ValueKind = JsonValueKind.String Then
                        GetType(Component).GetProperty(name).SetValue(item, value.GetString)
                    End If
                Next

                For Each name In {"Notices", "Review"}
                    Dim values As JsonElement
                    If e.TryGetProperty(name, values) Then
                        Dim target = If(name = "Notices", item.Notices, item.Review)
                        ' Elements are read with GetString, so these must be arrays of strings or
                        ' nulls, and anything else throws out of the constructor.
                        For Each value In values.EnumerateArray : target.Add(value.GetString) : Next
                    End If
                Next

                Components.Add(item)
            Next
        End Using
    End Sub

    Public Function ResolveNotice(relative As String) As String
        If String.IsNullOrWhiteSpace(relative) OrElse Path.IsPathRooted(relative) Then Throw New InvalidDataException("Notice path")

        Dim fullPath = Path.GetFullPath(Path.Combine(_root, relative))
        ' The appended separator means the result must lie strictly inside root. With root C:\Lic,
        ' "a\b.txt" becomes C:\Lic\a\b.txt and passes, while "..\x.txt" becomes C:\x.txt and
        ' fails, as does a sibling folder such as C:\Lic2.
        If Not fullPath.StartsWith(_root.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Notice path")

        Return fullPath
    End Function

    Public Function ReadNotice(relative As String) As String
        Dim text As String

        Dim fullPath = ResolveNotice(relative)
        Dim extension = Path.GetExtension(fullPath).ToLowerInvariant

        ' Files with no extension are allowed, and the 8,000,000-byte limit is checked before any
        ' read.
        If Not {".txt", ".md", ".rtf", ".license", ""}.Contains(extension) Then Throw New InvalidDataException("Notice format")
        If New FileInfo(fullPath).Length > 8_000_000L Then Throw New InvalidDataException("Notice size")

        If extension = ".rtf" Then
            ' RTF content goes through a Windows Forms RichTextBox, whose Text property gives the
            ' plain text without formatting.
            Using box As New System.Windows.Forms.RichTextBox
                box.Rtf = File.ReadAllText(fullPath)
                text = box.Text
            End Using
        Else
            text = File.ReadAllText(fullPath)
        End If

        Return text
    End Function

    Public Class Component

        Public Property Name As String = ""
        Public Property Version As String = ""
        Public Property DeclaredLicense As String = ""

        Public ReadOnly Property DisplayLicense As String
            Get
                ' Only this one placeholder licence value is replaced with localised text; any
                ' other value is shown as declared.
                Return If(DeclaredLicense = "See supplied notices", ThirdPartyNoticesDialog.T("SeeNotices"), DeclaredLicense)
            End Get
        End Property

        Public Property Authors As String = ""
        Public Property Notices As New List(Of String)
        Public Property Review As New List(Of String)
    End Class

End Class
