/*
 * Drives the program's dialogs and helpers through their real controls and files. Modal forms run
 * inside ModalDriver.Run, whose step finds controls through All and clicks them; Run returns once
 * the form closes. Settings-style helpers are checked by writing a temporary file, reading it back
 * with a fresh instance, and deleting it.
 */
using System.IO.Compression;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using RMFreeForms;

namespace RecMin.Tests;

[Trait("Process", "009Dialogs")] // run in a test process of their own (see .ci/run)
public class FormsDialogTests
{
    /// <summary>
    /// Depth first, each control before its own children, so a nested button or text box is found
    /// wherever its panel puts it; the root itself is not listed.
    /// </summary>
    internal static IEnumerable<Control> All(Control root) => root.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));

    [Fact]
    public void FormulaEditorReturnsTheValidatedFormulaWithQuotedFields()
    {
        using var owner = new Form { ShowInTaskbar = false };
        // Edit takes this window's handle as its owner, so the window must be shown first.
        owner.Show();
        DbColumnInfo[] fields = [new() { Name = "ley", DataType = typeof(double) }, new() { Name = "lito", DataType = typeof(string) }];
        bool acceptedBeforeValidation = true;
        string formula = "";
        ModalDriver.Run(() => formula = DatabaseFormulaDialog.Edit(owner.Handle, fields, BlockDatabaseType.MariaDb, "", false), () =>
        {
            // The step returns false until the dialog has opened, so Run calls it again on a later
            // tick.
            if (ModalDriver.Open(nameof(DatabaseFormulaDialog)) is not { } dialog) return false;
            var controls = All(dialog).ToList();
            // Buttons are found by their translated caption, so the test works in any interface
            // language.
            Button Button(string key) => controls.OfType<Button>().First(b => b.Text == DatabaseFormulaDialog.T(key));
            controls.OfType<TextBox>().First(t => t.Multiline).Text = "ley * 2";
            // Read before Validate is clicked: Accept starts disabled and is enabled only by a
            // successful validation.
            acceptedBeforeValidation = Button("Accept").Enabled;
            Button("Validate").PerformClick();
            Button("Accept").PerformClick();
            return true;
        });
        Assert.False(acceptedBeforeValidation);
        // Validation wraps each known field name in backticks, so "ley * 2" comes back as "`ley` *
        // 2".
        Assert.Equal("`ley` * 2", formula);
        owner.Close();
    }

    [Fact]
    public void InterfaceSettingsAreWrittenOnAcceptAndRolledBackOnCancel()
    {
        // Opens the settings form on a fresh settings object, selects dark mode, and then accepts
        // or cancels. The callback records DarkMode each time the form previews the settings.
        RMFreeCore.Configuration.InterfaceSettings Run(bool accept, List<bool> previews)
        {
            // The form is built before Run installs its own context, so this thread's pump has to
            // be set up here first.
            using var ui = ModalDriver.OnThisThread();
            var settings = new RMFreeCore.Configuration.InterfaceSettings();
            using var form = new FrmInterfaceSettings(settings, s => previews.Add(s.DarkMode));
            ModalDriver.Run(() => form.ShowDialog(), () =>
            {
                var controls = All(form).ToList();
                controls.OfType<RadioButton>().First(r => r.Name == "rbDarkModeYes").Checked = true;
                controls.OfType<Button>().First(b => b.Name == (accept ? "btnAccept" : "btnCancel")).PerformClick();
                return true;
            });
            return settings;
        }
        var accepted = new List<bool>();
        Assert.True(Run(true, accepted).DarkMode);
        // When the form is accepted, every preview showed dark mode and the setting is kept.
        Assert.True(accepted.Count > 0 && accepted.All(dark => dark));
        var cancelled = new List<bool>();
        Assert.False(Run(false, cancelled).DarkMode);
        // When the form is cancelled, the first preview was dark and the last one is back to
        // light, matching the setting that was rolled back.
        Assert.True(cancelled.First() && !cancelled.Last());
    }

    [Fact]
    public void PdfOfAPrintPageHoldsTheImageAsAZlibStream()
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".pdf");
        // A 2 x 1 image, red then blue, gives a known six-byte RGB stream: 255 0 0, 0 0 255.
        using var image = new Bitmap(2, 1);
        image.SetPixel(0, 0, Color.Red);
        image.SetPixel(1, 0, Color.Blue);
        ImagePrintOutput.SavePdf(image, path, 210, 297, 10);
        byte[] pdf = File.ReadAllBytes(path);
        File.Delete(path);
        string text = System.Text.Encoding.ASCII.GetString(pdf);
        Assert.StartsWith("%PDF-1.4", text);
        // An A4 page of 210 x 297 mm at 72 points per inch: 210 / 25.4 * 72 = 595.275591 and 297 /
        // 25.4 * 72 = 841.889764.
        Assert.Contains("/MediaBox [0 0 595.275591 841.889764]", text);
        int length = int.Parse(System.Text.RegularExpressions.Regex.Match(text, @"/FlateDecode /Length (\d+)").Groups[1].Value);
        // Adding 7 skips "stream\n". The search starts at the image object, so it lands on the
        // image's stream and not an earlier one.
        int start = text.IndexOf("stream\n", text.IndexOf("/Subtype /Image")) + 7;
        // 0x78 0x01 is a zlib header for deflate with a 32 KB window and the lowest compression
        // level.
        Assert.Equal(new byte[] { 0x78, 0x01 }, pdf.Skip(start).Take(2));
        // The raw deflate data starts after the 2-byte header and stops before the 4-byte
        // checksum, so it is Length minus 6 bytes.
        using var inflate = new DeflateStream(new MemoryStream(pdf, start + 2, length - 6), CompressionMode.Decompress);
        var pixels = new MemoryStream();
        inflate.CopyTo(pixels);
        Assert.Equal(new byte[] { 255, 0, 0, 0, 0, 255 }, pixels.ToArray());
        // The Adler-32 of the six pixel bytes: a = 1 + 255 + 255 = 511 (0x01FF), and b = 256 * 5 +
        // 511 = 1791 (0x06FF).
        Assert.Equal(new byte[] { 0x06, 0xFF, 0x01, 0xFF }, pdf.Skip(start + length - 4).Take(4));
    }

    [Fact]
    public void DepositColoursAreRememberedPerDepositAndSurviveABadFile()
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".json");
        File.WriteAllText(path, "{ not json");
        var mina = new DepositInfo { Codigo = 1, Nombre = "Mina", TipoBd = BlockDatabaseType.MariaDb, BdGeodata = "mina" };
        var otra = new DepositInfo { Codigo = 2, Nombre = "Otra", TipoBd = BlockDatabaseType.PostgreSql, BdGeodata = "otra" };
        var preferences = new DepositColorPreferences(path);
        // A file that is not valid JSON is read as empty rather than throwing.
        Assert.Null(preferences.Get(mina));
        preferences.RememberBlocks(mina, "ley", "Leyes");
        // The first choice is stored as Right and the second as Left. An empty second part is kept
        // as it is.
        preferences.RememberDrillholes(mina, new("cu", "Cobre"), new("lito", ""));
        // A new instance reads only the file, so this proves the choices were written to disk.
        var saved = new DepositColorPreferences(path).Get(mina)!;
        Assert.Equal((new DepositColorChoice("ley", "Leyes"), new DepositColorChoice("cu", "Cobre"), new DepositColorChoice("lito", "")), (saved.Blocks, saved.Right, saved.Left));
        // Choices are kept per deposit, so the second deposit still has none.
        Assert.Null(preferences.Get(otra));
        File.Delete(path);
    }

    [Fact]
    public void SqlHistoryKeepsTheLatestQueryFirstPerTable()
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".json");
        var history = new BlockSqlHistory(path);
        DbBlkInfo table = new() { TipoDb = BlockDatabaseType.MariaDb, Conexion = new() { Host = "h", Port = "3306" }, GeodataDb = "mina", NombreTablaBlks = "blk" };
        DbBlkInfo other = new() { TipoDb = BlockDatabaseType.MariaDb, Conexion = new() { Host = "h", Port = "3306" }, GeodataDb = "mina", NombreTablaBlks = "blk2" };
        history.Remember(table, "ley > 1");
        history.Remember(table, "ley > 2");
        history.Remember(table, "ley > 1");
        history.Remember(table, " ");
        // Remembering a query again moves it to the front without adding a duplicate, and a blank
        // query is ignored. The order goes ley > 1, then ley > 2, then ley > 1 again, which leaves
        // ["ley > 1", "ley > 2"].
        Assert.Equal(["ley > 1", "ley > 2"], new BlockSqlHistory(path).Get(table));
        // The table name is part of the key, so a second table with the same server and database
        // has no history.
        Assert.Empty(history.Get(other));
        File.Delete(path);
    }
}
