/*
 * Covers file-based settings and diagnostics. The tests save a legend to the library under a
 * fingerprint check and read it back, resolve localized strings with fallback from a culture file,
 * validate each file-dialog filter in the shipped language file, and round-trip a settings
 * provider through its file. They also store entity transform templates, write a recovery log and
 * sample process memory. Most tests work in a fresh directory from NewDirectory.
 * LocalizationService is configured through a static Initialize, so each test that uses it first
 * calls Initialize with its own directory.
 */
using System.Configuration;
using RMFreeCore.Common;
using RMFreeCore.Configuration;
using RMFreeCore.Diagnostics;
using RMFreeCore.IO.Xml;
using RMFreeCore.Localization;

namespace RecMin.Tests;

public class CoreSettingsTests
{
    /// <summary>
    /// Creates the directory right away, because the code under test writes files into it.
    /// </summary>
    static string NewDirectory()
    {
        string path = Path.Combine(Path.GetTempPath(), "recmin-tests", Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(path);
        return path;
    }

    [Fact]
    public void LegendSavedToTheLibraryIsReadBack()
    {
        string directory = NewDirectory();
        // unchecked is needed because 0xFF808080 is above int.MaxValue and only fits an int as a
        // negative value.
        var legend = new LegendDefinition { Name = "Leyes", IsNumeric = true, IsInterval = true, NullColor = unchecked((int)0xFF808080) };
        // The read-back minimums 1.0, 0.5 and 0.0 show three intervals from 0 in steps of 0.5,
        // listed highest first.
        legend.Items.AddRange(LegendLibrary.GenerateIntervals(0m, 0.5m, 3));
        // Save takes the library's current fingerprint and returns the new one, which the stale
        // save below must leave unchanged.
        string fingerprint = LegendLibrary.Save(directory, null, legend, LegendLibrary.Fingerprint(directory));

        LegendDefinition read = Assert.Single(LegendsXmlReader.LoadLegendDefinitions(directory));
        Assert.Equal("Leyes", read.Name);
        Assert.True(read.IsInterval);
        Assert.Equal(new double?[] { 1.0, 0.5, 0.0 }, read.Items.Select(i => i.MinValue));
        // The interval starting at 0.5 keeps its colour and sits second in the read-back list.
        Assert.Equal(legend.Items.Single(i => i.MinValue == 0.5).ColorArgb, read.Items[1].ColorArgb);
        // The preview's top row labels the highest interval, which starts at 1.
        Assert.Equal("≥ 1", LegendsXmlReader.CreateLegendPreview(read)!.Rows[0].Text);
        // A save against a stale fingerprint is refused.
        Assert.Throws<IOException>(() => LegendLibrary.Save(directory, "Leyes", legend, "missing"));
        Assert.Equal(fingerprint, LegendLibrary.Fingerprint(directory));
    }

    [Fact]
    public void LocalizationReadsTheCultureFileOverTheDefault()
    {
        string directory = NewDirectory();
        // en-GB defines Open and a formatted Save; es-ES defines only Open, so Save has to come
        // from en-GB.
        File.WriteAllText(Path.Combine(directory, "Projects_strings_en-GB.xml"),
            """<strings><Menu><entry key="Open" value="Open" /><entry key="Save" value="Save {0}" /></Menu></strings>""");
        File.WriteAllText(Path.Combine(directory, "Projects_strings_es-ES.xml"),
            """<strings><Menu><entry key="Open" value="Abrir" /></Menu></strings>""");
        LocalizationService.Initialize("es-ES", directory);
        Assert.Equal("Abrir", LocalizationService.T("Menu", "Open"));
        // Save falls back to en-GB, and "a" fills {0}.
        Assert.Equal("Save a", LocalizationService.T("Menu", "Save", "a"));
        // A key missing from every culture file comes back as [Section.Key].
        Assert.Equal("[Menu.Close]", LocalizationService.T("Menu", "Close"));
        // The available cultures are taken from the culture suffixes in the file names.
        Assert.Equal(new[] { "en-GB", "es-ES" }, LocalizationService.GetAvailableCultures().Select(c => c.Name).OrderBy(n => n));
    }

    /// <summary>
    /// The language file 015 ships (linked into this output at the program's Resources\Localization), loaded as
    /// Application.OnStartup loads it for its default culture, es-ES, which falls back to en-GB: every filter that a
    /// file dialog of 009 or 015 reads is taken by a WinForms dialog, which refuses a missing key ("[Section.Key]")
    /// or a malformed filter.
    /// </summary>
    [Theory]
    [InlineData("MainWindow", "OpenFiles.LinesFilter")]
    [InlineData("MainWindow", "OpenFiles.SceneFilter")]
    [InlineData("MainWindow", "OpenFiles.SurfacesFilter")]
    [InlineData("MainWindow", "OpenFiles.PointsFilter")]
    [InlineData("MainWindow", "OpenFiles.TriangulationsFilter")]
    [InlineData("MainWindow", "OpenFiles.RmrxFilter")]
    [InlineData("MainWindow", "OpenFiles.DxfFilter")]
    [InlineData("MainWindow", "OpenFiles.RasterFilter")]
    [InlineData("MainWindow", "OpenFiles.AllFilter")]
    [InlineData("MainWindow", "SaveRmrx.Filter")]
    [InlineData("MainWindow", "Document.SaveAsFilter")]
    [InlineData("ShapeImport", "Filter")]
    [InlineData("EntityFileExport", "CsvFilter")]
    [InlineData("EntityFileExport", "PointFilter")]
    [InlineData("EntityFileExport", "LineFilter")]
    [InlineData("EntityFileExport", "SurfaceFilter")]
    [InlineData("EntityFileExport", "TriangleFilter")]
    [InlineData("LineVertexExport", "Filter")]
    [InlineData("GradeTonnage", "CsvFilter")]
    [InlineData("GradeTonnage", "PngFilter")]
    [InlineData("ModelingHelp", "TextFilter")]
    [InlineData("Deposits", "AccessFilter")]
    [InlineData("Deposits", "ProCatalogFilter")]
    [InlineData("BlockTableImport", "DataFilter")]
    [InlineData("BlockTableImport", "MetadataFilter")]
    [InlineData("RasterContours", "Filter")]
    [InlineData("Pentahedral", "DatabaseFilter")]
    [InlineData("LinearGeometry", "SectionFilter")]
    [InlineData("FrmBlockSelect", "ExternalDb.DialogFilter")]
    [InlineData("TechnicalPrint", "TitleBlockLogoFilter")]
    public void TheShippedLanguageFileHoldsAValidFilterForEachFileDialog(string section, string key)
    {
        // Loads the language files from the Resources\Localization folder under the test output
        // directory.
        LocalizationService.Initialize("es-ES", Path.Combine(AppContext.BaseDirectory, "Resources", "Localization"));
        using var dialog = new OpenFileDialog();
        // Setting Filter throws ArgumentException on a malformed filter, and that exception alone
        // would fail this test.
        dialog.Filter = LocalizationService.T(section, key);
    }

    /// <summary>
    /// Sends the provider's storage to the given file instead of the default settings path.
    /// </summary>
    sealed class FileSettings(string file) : PersistentSettingsProvider
    {
        protected override string SettingsFilePath => file;
    }

    [Fact]
    public void UserSettingsPersistAndTemplatesAreStored()
    {
        string directory = NewDirectory();
        var provider = new FileSettings(Path.Combine(directory, "user.config"));
        var property = new SettingsProperty("DarkMode") { PropertyType = typeof(string), Provider = provider, SerializeAs = SettingsSerializeAs.String };
        // The property is marked user-scoped, as a user setting would be.
        property.Attributes.Add(typeof(UserScopedSettingAttribute), new UserScopedSettingAttribute());
        var values = new SettingsPropertyValueCollection { new SettingsPropertyValue(property) { PropertyValue = "True" } };
        provider.SetPropertyValues(new SettingsContext(), values);
        var read = provider.GetPropertyValues(new SettingsContext(), new SettingsPropertyCollection { property });
        // The value written through SetPropertyValues is read back as its serialized string.
        Assert.Equal("True", read["DarkMode"].SerializedValue);

        var templates = new EntityTransformTemplates(Path.Combine(directory, "templates.json"));
        templates.Save("Rampa", new GarmeRen.EntityTransformParameters());
        // "RAMPA" is refused after "Rampa", so template names clash regardless of case.
        Assert.Throws<ArgumentException>(() => templates.Save("RAMPA", new GarmeRen.EntityTransformParameters()));
        // A new instance reads the file, so the template persisted on disk and was not only held
        // in memory.
        Assert.Equal("Rampa", Assert.Single(new EntityTransformTemplates(Path.Combine(directory, "templates.json")).Read().Templates).Name);
    }

    [Fact]
    public void RecoveryStoreLogsTheSessionAndMemoryIsSampled()
    {
        string root = NewDirectory();
        using (var store = new RecoveryStore(root))
        {
            // The operation text carries a password so that redaction of logged text can be
            // checked below.
            store.Operation("Open pwd=secret");
            store.MarkClean();
            Assert.Contains("Session started", File.ReadAllText(store.LogPath));
        }
        // Redact replaces the value after pwd= up to the semicolon and leaves the rest as it was.
        Assert.Equal("pwd=[redacted];x", RecoveryStore.Redact("pwd=abc;x"));

        using var memory = new ProcessMemorySession(startSampling: false);
        Guid id = memory.BeginOperation("Load", "test");
        memory.CompleteOperation(id, true);
        // The last record belongs to the operation just completed, taken in its After phase.
        ProcessMemoryRecord row = memory.Records().Last();
        Assert.Equal(MemoryRecordPhase.After, row.Phase);
        Assert.True(row.After.WorkingSet > 0);
        Assert.True(row.After.SystemTotalPhysicalBytes > 0);
    }
}
