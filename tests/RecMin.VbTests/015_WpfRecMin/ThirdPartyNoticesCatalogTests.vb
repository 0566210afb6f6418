Imports System.IO
Imports WpfRecMin

' The packaged third-party catalogue (components.json and its notice files) that the notices window shows.
Public Class ThirdPartyNoticesCatalogTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own package root, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "RecMinNotices" & Guid.NewGuid().ToString("N"))

    Private Sub Write(relative As String, text As String)
        Dim file = Path.Combine(_root, relative)
        ' Parent folders are created first so that nested notice paths can be written.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
    End Sub

    <Fact>
    Public Sub CatalogueListsComponentsAndReadsTheirNotices()
        ' Schema version 1 is accepted; Authors is the number 5 and not a string, and the second
        ' component has only a Name and a Review list.
        Write("components.json", "{""SchemaVersion"":1,""Components"":[{""Name"":""ZXing.Net"",""Version"":""0.16"",""DeclaredLicense"":""Apache-2.0"",""Authors"":5,""Notices"":[""Licencias/ZXing-LICENSE.txt""]},{""Name"":""Helper"",""Review"":[""checked""]}]}")
        Write("Licencias/ZXing-LICENSE.txt", "Apache License")
        ' An RTF notice is read as its plain text, which is "Rich notice" after trimming.
        Write("Licencias/Other.rtf", "{\rtf1\ansi Rich notice\par}")

        Dim catalog As New ThirdPartyNoticesCatalog(_root)

        ' Components come back in the order the file lists them.
        Assert.Equal({"ZXing.Net", "Helper"}, catalog.Components.Select(Function(c) c.Name))
        ' A value that is not a string keeps the default.
        Assert.Equal("", catalog.Components(0).Authors)
        Assert.Equal("Apache License", catalog.ReadNotice(catalog.Components(0).Notices.Single()))
        Assert.Equal({"checked"}, catalog.Components(1).Review)
        Assert.Equal("Rich notice", catalog.ReadNotice("Licencias/Other.rtf").Trim())
    End Sub

    <Fact>
    Public Sub NoticesOutsideThePackageOrOfOtherKindsAreRefused()
        Write("components.json", "{""SchemaVersion"":1,""Components"":[]}")
        Write("notice.exe", "MZ")
        ' The root is given with a trailing "." segment, so the check must compare normalised
        ' paths.
        Dim catalog As New ThirdPartyNoticesCatalog(Path.Combine(_root, "."))
        ' A parent-folder escape, an absolute path even inside the root, and an empty string are
        ' each refused with the message "Notice path".
        For Each relative In {"../outside.txt", Path.Combine(_root, "components.json"), ""}
            Assert.Equal("Notice path", Assert.Throws(Of InvalidDataException)(Function() catalog.ResolveNotice(relative)).Message)
        Next
        ' A file inside the root with a kind other than text or RTF is refused with "Notice
        ' format".
        Assert.Equal("Notice format", Assert.Throws(Of InvalidDataException)(Function() catalog.ReadNotice("notice.exe")).Message)

        Write("components.json", "{""SchemaVersion"":2,""Components"":[]}")
        ' Schema version 2 is rejected when the catalogue is built.
        Assert.Throws(Of InvalidDataException)(Function() New ThirdPartyNoticesCatalog(_root))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub
End Class
