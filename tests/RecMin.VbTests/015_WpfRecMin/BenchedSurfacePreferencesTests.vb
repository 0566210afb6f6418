Imports System.IO
Imports GalvaRo.Earthworks.BenchedSurface
Imports WpfRecMin

Public Class BenchedSurfacePreferencesTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own GUID folder, which
    ''' Dispose removes.
    ''' </summary>
    Private ReadOnly _file As String = Path.Combine(Path.GetTempPath(), "RecMinBenched" & Guid.NewGuid().ToString("N"), "BenchedSurfacePreferences.json")

    <Fact>
    Public Sub TemplatesRosettesAndLastParametersComeBackInTheNextSession()
        Dim store As New BenchedSurfacePreferences(_file)
        ' A store with no file has no last parameters yet.
        Assert.Null(store.GetLastParameters())
        ' The padded " Pit A " and the later "pit a" name the same template once trimmed and
        ' compared without case. The later save wins and keeps its own spelling.
        store.SaveTemplate(" Pit A ", New BenchedSurfaceParameters With {.BenchHeight = 15, .StartVertexIndex = 4})
        store.SaveTemplate("pit a", New BenchedSurfaceParameters With {.BenchHeight = 10})
        store.SaveTemplate("Bench", New BenchedSurfaceParameters())
        store.SaveLast(New BenchedSurfaceParameters With {.BenchWidth = 9, .TriangleColorArgb = &HFF102030})
        store.SaveRosette(New SlopeRosette With {.Name = "North", .OriginX = 5,
            .Sectors = New List(Of SlopeRosetteSector) From {New SlopeRosetteSector With {.EndAzimuth = 180}, New SlopeRosetteSector With {.StartAzimuth = 180, .MeanSlopeDegrees = 60}}})

        ' A second instance reads only what the first one wrote, which models the next session.
        Dim read As New BenchedSurfacePreferences(_file)
        ' Same-named templates replace each other whatever their case; names come sorted.
        Assert.Equal({"Bench", "pit a"}, read.GetTemplates().Select(Function(t) t.Name))
        ' Index 1 is "pit a", which holds the later BenchHeight of 10.
        Assert.Equal(10.0, read.GetTemplates()(1).Parameters.BenchHeight)
        Assert.Equal(9.0, read.GetLastParameters().BenchWidth)
        Assert.Equal(&HFF102030, read.GetLastParameters().TriangleColorArgb)
        Dim rosette = Assert.Single(read.GetRosettes())
        ' OriginX was saved as 5 but reads back as 0.
        Assert.Equal(0.0, rosette.OriginX)
        Assert.Equal(60.0, rosette.Sectors(1).MeanSlopeDegrees)

        ' Deletion ignores case and is written to the file immediately, as the fresh instances
        ' below show.
        read.DeleteTemplate("BENCH")
        read.DeleteRosette("north")
        Assert.Single(New BenchedSurfacePreferences(_file).GetTemplates())
        Assert.Empty(New BenchedSurfacePreferences(_file).GetRosettes())
    End Sub

    <Fact>
    Public Sub RefusedEntriesAreNotSavedAndADamagedFileIsNotHalfLoaded()
        Dim store As New BenchedSurfacePreferences(_file)
        ' A blank name is refused.
        Assert.Throws(Of ArgumentException)(Sub() store.SaveTemplate(" ", New BenchedSurfaceParameters()))
        ' The only sector covers azimuths 0 to 90 and leaves the rest of the circle open, so the
        ' rosette is refused.
        Assert.Throws(Of ArgumentException)(Sub() store.SaveRosette(New SlopeRosette With {.Name = "Gap",
            .Sectors = New List(Of SlopeRosetteSector) From {New SlopeRosetteSector With {.EndAzimuth = 90}}}))
        ' Neither refusal creates the file.
        Assert.False(File.Exists(_file))

        Directory.CreateDirectory(Path.GetDirectoryName(_file))
        ' Two template names that differ only in case.
        File.WriteAllText(_file, "{""Templates"":[{""Name"":""A"",""Parameters"":{}},{""Name"":""a"",""Parameters"":{}}]}")
        ' Loading throws InvalidDataException instead of keeping one of the two entries.
        Assert.Throws(Of InvalidDataException)(Function() New BenchedSurfacePreferences(_file))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the test's GUID folder if the test created it.
        If Directory.Exists(Path.GetDirectoryName(_file)) Then Directory.Delete(Path.GetDirectoryName(_file), True)
    End Sub
End Class
