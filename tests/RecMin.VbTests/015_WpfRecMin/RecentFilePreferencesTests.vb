Imports System.IO
Imports WpfRecMin

''' <summary>
''' Each Store() is a new instance over one RecentFiles.json, so Read shows what was written to disk
''' and not what one instance holds.
''' </summary>
Public Class RecentFilePreferencesTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "RecMinRecent" & Guid.NewGuid().ToString("N"))

    Private Function Store() As RecentFilePreferences
        Return New RecentFilePreferences(Path.Combine(_folder, "RecentFiles.json"))
    End Function

    Private Function FileIn(name As String) As String
        Return Path.Combine(_folder, name)
    End Function

    <Fact>
    Public Sub RememberedFilesComeBackNewestFirstWithTheirFormat()
        Dim recent = Store()
        recent.Remember(FileIn("pit.rmrx"), "rmrx")
        recent.Remember(FileIn("topo.dxf"), "DXF")

        Dim entries = Store().Read()
        Assert.Equal({FileIn("topo.dxf"), FileIn("pit.rmrx")}, entries.Select(Function(e) e.FileName))
        ' The format comes back upper-cased, so "rmrx" reads as "RMRX".
        Assert.Equal({"DXF", "RMRX"}, entries.Select(Function(e) e.Format))
    End Sub

    <Fact>
    Public Sub ListKeepsSixPathsOnceEachAndDropsUnknownFormats()
        Dim recent = Store()
        ' Seven paths go in, and the list keeps six, so lines1 falls off and lines7 to lines2
        ' remain.
        For i = 1 To 7
            recent.Remember(FileIn("lines" & i & ".lin"), "LIN")
        Next
        ' LINES3.lin matches lines3.lin without regard to case, so it moves to the top under its
        ' new spelling: LINES3, 7, 6, 5, 4, 2.
        recent.Remember(FileIn("LINES3.lin"), "LIN")
        ' DOC is not a known format, so the list read back stays as it was.
        recent.Remember(FileIn("notes.doc"), "DOC")

        Dim names = recent.Read().Select(Function(e) Path.GetFileName(e.FileName)).ToArray()
        ' A path seen again, whatever its case, moves to the top; the seventh-newest falls off.
        Assert.Equal({"LINES3.lin", "lines7.lin", "lines6.lin", "lines5.lin", "lines4.lin", "lines2.lin"}, names)
    End Sub

    <Fact>
    Public Sub DamagedOrRelativeEntriesReadAsNothing()
        Directory.CreateDirectory(_folder)
        File.WriteAllText(FileIn("RecentFiles.json"), "{not json")
        Assert.Empty(Store().Read())

        ' Valid JSON whose only entry has a relative path still reads as empty.
        File.WriteAllText(FileIn("RecentFiles.json"), "[{""FileName"":""relative.tot"",""Format"":""TOT""}]")
        Assert.Empty(Store().Read())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub
End Class
