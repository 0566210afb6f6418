Imports System.IO
Imports System.Text.Json
Imports GarmeRen
Imports RMFreeCore.Common
Imports WpfRecMin

Public Class PitConfigurationTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "RecMinPit" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' The legacy XML sits in the Documents source, while the storage itself is rooted elsewhere
    ''' ("Common"). Migration must therefore find the file through the sources.
    ''' </summary>
    Private Function Storage(legacyXml As String) As RecMinUserStorage
        Dim documents = Path.Combine(_folder, "Documents")
        Directory.CreateDirectory(documents)
        File.WriteAllText(Path.Combine(documents, "conos_plantillas.xml"), legacyXml)
        Return New RecMinUserStorage(Path.Combine(_folder, "Common"), New RecMinStorageSources With {.Documents = documents})
    End Function

    <Fact>
    Public Sub LegacyTemplatesBecomeTheTemplateLibrary()
        ' The values use decimal commas ("2,5", "110,5"). The second template has no name.
        Dim storage = Me.Storage(
            "<Plantillas><Plantilla><nombre>Norte</nombre><campo_ley>CU</campo_ley>" &
            "<coste_mina_waste_valor>2,5</coste_mina_waste_valor><coste_mina_waste_camposino>False</coste_mina_waste_camposino>" &
            "<coste_mina_waste_campo>CWASTE</coste_mina_waste_campo><coste_mina_waste_pertonsino>False</coste_mina_waste_pertonsino>" &
            "<angulo_valor>50</angulo_valor><angulo_camposino>True</angulo_camposino><angulo_campo>ANG</angulo_campo>" &
            "<valores_ley><v>90</v><v>110,5</v></valores_ley><campo_guardar>PIT_N</campo_guardar></Plantilla>" &
            "<Plantilla><campo_ley>AU</campo_ley></Plantilla></Plantillas>")

        ' The first request for the template file migrates the legacy XML and returns the path of
        ' Templates.json.
        Dim library = PitConfiguration.TemplateFile(storage)

        Assert.Equal(Path.Combine(storage.PitDirectory, "Templates.json"), library)
        Dim templates = JsonSerializer.Deserialize(Of Dictionary(Of String, PitConfiguration))(File.ReadAllText(library))
        ' The unnamed template is dropped.
        Dim norte = Assert.Single(templates).Value
        Assert.Equal("CU", norte.Parameter("Grade").Field)
        Assert.Equal(2.5, norte.Parameter("Waste").Value)
        ' With "False" in _camposino, both the field and the fixed value are kept.
        Assert.Equal("CWASTE", norte.Parameter("Waste").Field)
        ' "True" in _camposino keeps the fixed value and no field.
        Assert.Equal(50.0, norte.Parameter("Angle").Value)
        Assert.Equal("", norte.Parameter("Angle").Field)
        ' pertonsino False makes WastePerVolume True. The ore cost has no such entry, so
        ' OrePerVolume stays False.
        Assert.True(norte.WastePerVolume)
        Assert.False(norte.OrePerVolume)
        ' The prices come back highest first, so 110.5 comes before 90.
        Assert.Equal({110.5F, 90.0F}, norte.PriceValues())
        Assert.Equal("PIT_N", norte.Output)
    End Sub

    <Fact>
    Public Sub DamagedLegacyFileLeavesAnEmptyLibraryAndAWarning()
        ' A single unreadable number ("cuarenta") drops the whole file. The result is an empty
        ' library and a warning that starts with the file name.
        Dim storage = Me.Storage("<Plantillas><Plantilla><nombre>X</nombre><angulo_valor>cuarenta</angulo_valor></Plantilla></Plantillas>")

        Dim library = PitConfiguration.TemplateFile(storage)

        Assert.Empty(JsonSerializer.Deserialize(Of Dictionary(Of String, PitConfiguration))(File.ReadAllText(library)))
        Assert.Contains(storage.MigrationWarnings, Function(w) w.StartsWith("conos_plantillas.xml"))
    End Sub

    <Fact>
    Public Sub PriceListsAreReadHighestFirstAndRefusedWhenUnusable()
        ' Both ";" and line breaks separate prices, empty entries are skipped, and the result is
        ' sorted from highest to lowest.
        Assert.Equal({100.0F, 90.0F, 80.0F}, New PitConfiguration With {.Prices = "90;;100" & vbCrLf & "80"}.PriceValues())
        ' The market price proposed for the default list 100..50 is its median, 70.
        Assert.Equal(70.0F, New PitConfiguration().AutomaticMarketPrice())
        ' Three values from 50 in steps of 25 give 50, 75 and 100, which are read back highest
        ' first.
        Assert.Equal({100.0F, 75.0F, 50.0F}, New PitConfiguration With {.Prices = PitConfiguration.GeneratePrices(50D, 25D, 3)}.PriceValues())

        ' Each is refused: a repeated price, a zero, an empty list, and 1e40, which is beyond the
        ' largest Single.
        For Each prices In {"100; 100", "100; 0", "", "1e40"}
            Dim bad = Assert.Throws(Of ArgumentException)(Sub() Call New PitConfiguration With {.Prices = prices}.PriceValues())
            Assert.Contains("PriceRange", bad.Message)
        Next
        ' A step of zero cannot generate distinct prices and is refused.
        Assert.Contains("GeneratorRange", Assert.Throws(Of ArgumentException)(Sub() PitConfiguration.GeneratePrices(50D, 0D, 3)).Message)
        ' A thousands separator makes the text an invalid number.
        Assert.Contains("ValidNumber", Assert.Throws(Of FormatException)(Sub() PitConfiguration.ParseNumber("1,000.5")).Message)
    End Sub

    <Fact>
    Public Sub ValidateRefusesConfigurationsThatCannotRunOrSaveSafely()
        Dim fields = {New BlockFieldDef With {.Name = "CU", .DataType = BlockFieldType.Double},
                      New BlockFieldDef With {.Name = "DENS", .DataType = BlockFieldType.Double},
                      New BlockFieldDef With {.Name = "ROCK", .DataType = BlockFieldType.String}}
        ' Each call builds a fresh valid configuration, so one refusal's change never carries into
        ' the next check.
        Dim configuration = Function()
                                Dim c As New PitConfiguration()
                                c.Parameter("Grade").Field = "CU"
                                c.Parameter("Weight").Field = "DENS"
                                Return c
                            End Function
        ' The baseline must pass; otherwise every refusal below would prove nothing.
        configuration().Validate(fields)

        ' Each key is the fragment expected in the message. "dens" clashes with DENS when case is
        ' ignored. The last entry replaces the eighth parameter with a bare Grade entry.
        Dim refusals As New Dictionary(Of String, Action(Of PitConfiguration)) From {
            {"SelectGradeWeight", Sub(c) c.Parameter("Weight").Field = ""},
            {"MissingTemplateField", Sub(c) c.Parameter("Grade").Field = "ROCK"},
            {"InvalidValue", Sub(c) c.Parameter("Waste").Value = Double.NaN},
            {"CheckRanges", Sub(c) c.Parameter("Angle").Value = 90},
            {"InvalidTasks", Sub(c) c.Workers = 2},
            {"InvalidField", Sub(c) c.Output = "ID"},
            {"OutputUsed", Sub(c) c.Output = "dens"},
            {"IncompleteTemplate", Sub(c) c.Parameters(7) = New PitParameter With {.Key = "Grade"}}}
        For Each refusal In refusals
            Dim c = configuration()
            refusal.Value.Invoke(c)
            Assert.Contains(refusal.Key, Assert.Throws(Of ArgumentException)(Sub() c.Validate(fields)).Message)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub
End Class
