Imports System.IO
Imports GalvaRo.Lines
Imports WpfRecMin

' The stores that the cone, linear geometry and section loft dialogs keep their last parameters in.
Public Class DialogPreferencesTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance and so its own folder.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "RecMinPrefs" & Guid.NewGuid().ToString("N"))

    Private Function FileIn(name As String) As String
        Return Path.Combine(_folder, name)
    End Function

    <Fact>
    Public Sub SavedParametersComeBackInTheNextSession()
        Dim cone = New BlockSurfaceConePreferences(FileIn("cone.json"))
        ' With no file present, the default angle of 45 is returned.
        Assert.Equal(45.0, cone.GetAngle())
        cone.SaveAngle(37.5)
        ' A new instance reads the value back from the file.
        Assert.Equal(37.5, New BlockSurfaceConePreferences(FileIn("cone.json")).GetAngle())

        Dim linear = New LinearGeometryPreferences(FileIn("linear.json"))
        Dim parameters = linear.GetParameters()
        parameters.Width = 12.5
        linear.Save(parameters)
        Assert.Equal(12.5, New LinearGeometryPreferences(FileIn("linear.json")).GetParameters().Width)

        Dim loft = New SectionLoftPreferences(FileIn("loft.json"))
        Dim options = loft.GetOptions()
        options.ModelName = "Tunnel"
        ' The value has no alpha byte. On reading, the high byte 00 comes back as FF.
        options.ColorArgb = &H102030
        options.Parameters.First.Length = 4
        options.Parameters.Last.Length = 6
        loft.Save(options)
        Dim read = New SectionLoftPreferences(FileIn("loft.json")).GetOptions()
        Assert.Equal("Tunnel", read.ModelName)
        ' Saved opaque.
        Assert.Equal(&HFF102030, read.ColorArgb)
        Assert.Equal(6.0, read.Parameters.Last.Length)
    End Sub

    <Fact>
    Public Sub EditsAfterSavingDoNotReachTheStoredParameters()
        Dim linear = New LinearGeometryPreferences(FileIn("linear.json"))
        Dim parameters = linear.GetParameters()
        parameters.Width = 12.5
        linear.Save(parameters)
        ' Save keeps a copy of what it was given: editing the object afterwards leaves the stored
        ' width at 12.5.
        parameters.Width = 99
        Assert.Equal(12.5, linear.GetParameters().Width)
    End Sub

    <Fact>
    Public Sub RefusedValuesAreNotSavedAndDamagedFilesGiveDefaults()
        Dim cone = New BlockSurfaceConePreferences(FileIn("cone.json"))
        ' 90 is refused and no file is created.
        Assert.Throws(Of ArgumentException)(Sub() cone.SaveAngle(90))
        Assert.False(File.Exists(FileIn("cone.json")))

        ' An out-of-range value in the file (95 degrees) is ignored, and the default is returned.
        File.WriteAllText(FileIn("cone.json"), "{""SlopeDegrees"":95}")
        Assert.Equal(45.0, New BlockSurfaceConePreferences(FileIn("cone.json")).GetAngle())
        ' An invalid width in the file falls back to the default width.
        File.WriteAllText(FileIn("linear.json"), "{""Width"":-1}")
        Assert.Equal(New LinearGeometryParameters().Width, New LinearGeometryPreferences(FileIn("linear.json")).GetParameters().Width)
        ' Malformed JSON gives default options, with an empty model name.
        File.WriteAllText(FileIn("loft.json"), "{not json")
        Assert.Equal("", New SectionLoftPreferences(FileIn("loft.json")).GetOptions().ModelName)
    End Sub

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub
End Class
