Imports System.IO
Imports GarmeRen
Imports WpfRecMin

' Settings the note dialog and the roof/base model dialog keep between sessions.
Public Class RememberedSettingsTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID suffix keeps each test's settings files apart, and Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "RecMinRemember" & Guid.NewGuid().ToString("N"))

    Private Function FileIn(name As String) As String
        Return Path.Combine(_folder, name)
    End Function

    <Fact>
    Public Sub NewNotesTakeTheLastAppearance()
        ' With nothing saved, Apply overwrites the entity's BackgroundArgb of 5 with 0.
        Dim note = New NoteAppearancePreferences(FileIn("notes.json")).Apply(New NoteEntity With {.BackgroundArgb = 5})
        ' Nothing saved: no outline, transparent.
        Assert.Equal(NoteOutline.None, note.Outline)
        Assert.Equal(0, note.BackgroundArgb)

        ' The RGB value &H336699 is saved and comes back with a full alpha byte as &HFF336699.
        Call New NoteAppearancePreferences(FileIn("notes.json")).Save(NoteOutline.Circle, &H336699, False)
        note = New NoteAppearancePreferences(FileIn("notes.json")).Apply(New NoteEntity())
        Assert.Equal(NoteOutline.Circle, note.Outline)
        Assert.Equal(&HFF336699, note.BackgroundArgb)

        ' A stored outline that is no NoteOutline reads as none; the other keys stay.
        Dim colors = New ModelColorPreferences("NoteAppearance", FileIn("notes.json"))
        ' 42 is not a NoteOutline member, so the outline reads as None while the background saved
        ' earlier stays.
        colors.Save("Outline", 42)
        Assert.Equal(NoteOutline.None, New NoteAppearancePreferences(FileIn("notes.json")).Outline())
        Assert.Equal(&HFF336699, colors.Read("background", 0))
    End Sub

    <Fact>
    Public Sub RoofBaseCalculationIsRememberedOnlyWhenItCanRunAgain()
        ' Read gives Nothing until a usable calculation has been saved.
        Dim store = New RoofBaseCalculationPreferences(FileIn("roof.json"))
        Assert.Null(store.Read())
        store.Save(New RoofBaseCalculationMemory With {.Field = "@zones", .Category = "Ore", .StepSize = 5, .Holes = New List(Of String) From {"DH-1"}})
        Dim read = New RoofBaseCalculationPreferences(FileIn("roof.json")).Read()
        Assert.Equal("Ore", read.Category)
        Assert.Equal({"DH-1"}, read.Holes)

        ' Each bad entry changes one thing in the good one: a field without the leading "@", a
        ' blank category, a step size of 0, or an output mode of 3.
        For Each bad In {New RoofBaseCalculationMemory With {.Field = "CU", .Category = "Ore"},
                         New RoofBaseCalculationMemory With {.Field = "@zones", .Category = " "},
                         New RoofBaseCalculationMemory With {.Field = "@zones", .Category = "Ore", .StepSize = 0},
                         New RoofBaseCalculationMemory With {.Field = "@zones", .Category = "Ore", .OutputMode = 3}}
            ' Saving a bad entry replaces the good one, so Read returns Nothing instead of the
            ' older good values.
            store.Save(bad)
            Assert.Null(store.Read())
        Next
        ' An unparsable file also reads as Nothing rather than throwing.
        File.WriteAllText(FileIn("roof.json"), "{")
        Assert.Null(store.Read())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub
End Class
