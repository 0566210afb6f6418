/*
 * Drives the label-printing code from template to paper. A LabelJob expands templates over the
 * sources, LabelRenderer turns it into bitmaps, and ZXing reads those bitmaps back so each test
 * can check the encoded text. The dialogs are shown as live WinForms forms, and Pump runs their
 * message loop until the preview image appears. Tests that touch the saved profile file wrap their
 * body in WithProfiles, which puts the file's earlier bytes back afterward. The static constructor
 * sends the profile folder to a fresh temp directory before any member is used.
 */
using System.Drawing.Printing;
using QuavaRex.Labels;

namespace RecMin.Tests;

/// <summary>The label printing jobs of 002, run as the program joins them.</summary>
public class LabelPrintingTests
{
    /// <summary>
    /// A static constructor runs before the first member of the class is touched, so the variable
    /// is set before any test reads LabelProfiles.FilePath. A value already set by the caller is
    /// kept, and the GUID gives each test process its own folder.
    /// </summary>
    static LabelPrintingTests()
    {
        // The profile file lives under RecMinPaths.AppDrawPath; tests keep it out of the user's folders.
        if (string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("RECMINX_TEST_DATA_ROOT")))
            Environment.SetEnvironmentVariable("RECMINX_TEST_DATA_ROOT", Path.Combine(Path.GetTempPath(), "recmin-tests-" + Guid.NewGuid().ToString("N")));
    }

    /// <summary>
    /// Both rows belong to one hole, and the second has sample M-02, which the dialog test expects
    /// in grid row 1 and the PNG test decodes from page 1.
    /// </summary>
    static readonly LabelSource[] Samples =
    [
        new("DH-001", 1.5, 2.75, "M-01", ""),
        new("DH-001", 2.75, 4, "M-02", ""),
    ];

    /// <summary>
    /// Recursive flattening that yields each control before its descendants, so First() returns the
    /// first match in depth-first order.
    /// </summary>
    static IEnumerable<Control> All(Control parent) =>
        parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));

    /// <summary>
    /// Polls for up to 20 seconds. DoEvents lets the form's timers and posted callbacks run between
    /// checks. On timeout it returns quietly and leaves the next Assert to report the failure.
    /// </summary>
    static void Pump(Func<bool> done)
    {
        var until = DateTime.UtcNow.AddSeconds(20);
        while (!done() && DateTime.UtcNow < until) { Application.DoEvents(); Thread.Sleep(20); }
    }

    /// <summary>
    /// Restricts ZXing to the one format matching the symbol, and any symbol not listed falls to
    /// DATA_MATRIX. When nothing decodes, the result is null, so an Assert.Equal against the
    /// expected text fails instead of throwing here.
    /// </summary>
    static string? Decode(Bitmap image, LabelSymbol symbol) =>
        new ZXing.BarcodeReader
        {
            Options = new ZXing.Common.DecodingOptions
            {
                TryHarder = true,
                PossibleFormats = [symbol switch
                {
                    LabelSymbol.QR => ZXing.BarcodeFormat.QR_CODE,
                    LabelSymbol.Code128 => ZXing.BarcodeFormat.CODE_128,
                    LabelSymbol.Code39 => ZXing.BarcodeFormat.CODE_39,
                    LabelSymbol.Ean13 => ZXing.BarcodeFormat.EAN_13,
                    _ => ZXing.BarcodeFormat.DATA_MATRIX,
                }],
            },
        }.Decode(image)?.Text;

    static void WithProfiles(Action test)
    {
        var file = LabelProfiles.FilePath;
        // A null snapshot records that no file existed, so the finally block deletes whatever the
        // test created rather than writing back an empty file.
        var before = File.Exists(file) ? File.ReadAllBytes(file) : null;
        try { test(); }
        finally { if (before is null) File.Delete(file); else File.WriteAllBytes(file, before); }
    }

    [Fact]
    public void DialogOpensForSourcesAndRendersTheLabelPage() => WithProfiles(() =>
    {
        // Starts the dialog with no saved profiles, so it opens on its defaults.
        File.Delete(LabelProfiles.FilePath);
        using var dialog = new LabelPrintingDialog(LabelSourceKind.Samples, Samples);
        dialog.Show();
        var picture = All(dialog).OfType<PictureBox>().First();
        // The preview is rendered asynchronously, so the grid and image are checked only after the
        // picture box gets its first image.
        Pump(() => picture.Image is not null);

        Assert.NotNull(picture.Image);
        var grid = All(dialog).OfType<DataGridView>().First();
        // One grid row per element of Samples.
        Assert.Equal(2, grid.Rows.Count);
        Assert.Equal("M-02", grid.Rows[1].Cells["Muestra"].Value);
        dialog.Close();
    });

    [Fact]
    public void TemplatesExpandIntoLabelsThatRenderAndScan()
    {
        // The series runs N = 1, 4, 7, 10 (start 1, step 3, up to 10), which is four values. Two
        // sources × four values × two copies gives the 16 labels asserted below, and copies sit
        // next to each other, so job[0] equals job[1].
        var options = new LabelOptions
        {
            Symbol = LabelSymbol.Code128, CodeTemplate = "{Sondeo}-{N:000}", TextTemplate = "{Sondeo} {Desde:0.00}",
            Series = true, Start = 1, End = 10, Step = 3, Copies = 2,
        };
        var job = new LabelJob([new("DH-7", 12.5, 13), new("DH-8", 0, 1)], options);

        Assert.Equal(16, job.Count);
        // {Desde:0.00} formats 12.5 as "12.50", and {N:000} formats 1 as "001".
        Assert.Equal(new LabelRecord("DH-7-001", "DH-7 12.50", ""), job[0]);
        Assert.Equal(job[0], job[1]);
        // job[2] is the first copy of N = 4. job[15] is the last copy of DH-8 at N = 10.
        Assert.Equal("DH-7-004", job[2].Code);
        Assert.Equal("DH-8-010", job[15].Code);
        LabelRenderer.Validate(job);
        using var label = LabelRenderer.Render(job[2], options);
        Assert.Equal(new Size(480, 240), label.Size);
        Assert.Equal("DH-7-004", Decode(label, LabelSymbol.Code128));
        // Without Roll = false, a page has the size of one label, so page 15 holds job[15].
        using var page = LabelRenderer.Page(job, 15, options.Dpi);
        Assert.Equal(label.Size, page.Size);
        Assert.Equal("DH-8-010", Decode(page, LabelSymbol.Code128));
    }

    [Fact]
    public void TemplateAndTextFaultsAreRefusedBeforePrinting()
    {
        // This source has no Desde value, so a template that uses {Desde} cannot be filled. Each
        // refusal is identified by the exception's Message code.
        LabelSource[] hole = [new("DH-1", null, 3)];
        Assert.Equal("InvalidTemplate", Assert.Throws<ArgumentException>(() => new LabelJob(hole, new() { CodeTemplate = "{N" })).Message);
        Assert.Equal("UnknownToken", Assert.Throws<ArgumentException>(() => new LabelJob(hole, new() { CodeTemplate = "{Pozo}" })).Message);
        Assert.Equal("MissingTokenValue", Assert.Throws<ArgumentException>(() => new LabelJob(hole, new() { CodeTemplate = "{Desde}" })).Message);
        // A from-depth of 5 past a to-depth of 3 is refused when the job is built, even with
        // default templates.
        Assert.Equal("InvalidSampleDepths", Assert.Throws<ArgumentException>(() => new LabelJob([new("DH-1", 5, 3)], new())).Message);
        // Sixty repetitions of "DH-1 " make 300 characters. Building the job accepts that, and
        // only LabelRenderer.Validate refuses the length, so Validate must run before printing.
        var longText = new LabelJob(hole, new() { CodeTemplate = "{Sondeo}", TextTemplate = string.Concat(Enumerable.Repeat("{Sondeo} ", 60)) });
        Assert.Equal("TextTooLong", Assert.Throws<ArgumentException>(() => LabelRenderer.Validate(longText)).Message);
    }

    [Fact]
    public void SheetPagesSkipUsedSlotsAndRefuseLabelsOffThePaper()
    {
        // Skip = 3 marks the first three slots of the sheet as used.
        var sheet = new LabelOptions { Roll = false, Width = 63.5f, Height = 38.1f, Skip = 3, CodeTemplate = "{Texto}" };
        var labels = Enumerable.Range(1, 20).Select(i => new LabelSource(Text: "L" + i)).ToArray();
        var job = new LabelJob(labels, sheet);
        var pages = new LabelPagination(sheet, job.Count);

        // A page holds 3 × 7 = 21 slots. The 3 skipped slots plus 20 labels make 23, which needs 2
        // pages, with 2 labels on the second.
        Assert.Equal((3, 7, 2), (pages.Columns, pages.Rows, pages.Pages));
        var first = pages.Slots(0, job.Count).First();
        Assert.Equal(0, first.Index);
        // Skipping one full row of 3 columns puts label 0 in row 1, column 0, one label height
        // (38.1) below the first row's top of 7.
        Assert.Equal(new RectangleF(7, 7 + 38.1f, 63.5f, 38.1f), first.Area);
        Assert.Equal(2, pages.Slots(1, job.Count).Count());
        LabelRenderer.Validate(job);
        // Shifting the grid 20 to the right pushes a column off the paper, which Validate refuses
        // for a new job built from the same options.
        sheet.OffsetX = 20;
        Assert.Equal("InvalidOffsets", Assert.Throws<ArgumentException>(() => LabelRenderer.Validate(new LabelJob(labels, sheet))).Message);
    }

    /// <summary>
    /// Captures each printed page as a bitmap. PageBounds is in hundredths of an inch, so doubling
    /// it at 200 dpi gives a bitmap of the same physical size.
    /// </summary>
    sealed class MemoryPrintController : PrintController
    {
        public readonly List<Bitmap> Pages = [];
        Graphics? graphics;
        public override Graphics OnStartPage(PrintDocument document, PrintPageEventArgs e)
        {
            var page = new Bitmap(e.PageBounds.Width * 2, e.PageBounds.Height * 2);
            page.SetResolution(200, 200);
            Pages.Add(page);
            // The Graphics is disposed at the end of each page, but the bitmap stays in Pages for
            // decoding, and the test disposes it.
            graphics = Graphics.FromImage(page);
            graphics.Clear(Color.White);
            return graphics;
        }
        public override void OnEndPage(PrintDocument document, PrintPageEventArgs e) => graphics?.Dispose();
    }

    // Mono prints only to a CUPS printer and the build machine has none, so the test names one in Mono's list
    // of installed printers; the pages still go to the in-memory controller.
    static void UseMemoryPrinter(PrinterSettings settings)
    {
        // This type exists only in Mono's System.Drawing. On other runtimes it is null and the
        // printer setup is left as it is.
        var unix = typeof(PrinterSettings).Assembly.GetType("System.Drawing.Printing.PrintingServicesUnix");
        if (unix is null) return;
        const System.Reflection.BindingFlags hidden = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Instance;
        // These private fields are set by name, and the null-forgiving operators turn a missing
        // field into a NullReferenceException.
        unix.GetField("cups_installed", hidden)!.SetValue(null, true);
        ((System.Collections.Hashtable)unix.GetField("installed_printers", hidden)!.GetValue(null)!)["memory"] = "memory";
        typeof(PrinterSettings).GetField("printer_name", hidden)!.SetValue(settings, "memory");
    }

    [Fact]
    public void PrintDocumentPrintsEveryPageOfTheJob()
    {
        // Unlike the adjacent copies in the template test, CompleteSets prints the whole set and
        // then repeats it. The roll layout puts one label on each page, which gives 4 pages.
        var options = new LabelOptions { Symbol = LabelSymbol.QR, CodeTemplate = "{Muestra}", TextTemplate = "{Sondeo}", Copies = 2, CompleteSets = true };
        var job = new LabelJob(Samples, options);
        var controller = new MemoryPrintController();
        using var document = new LabelPrintDocument(job) { PrintController = controller };
        UseMemoryPrinter(document.PrinterSettings);

        document.Print();

        Assert.Equal(4, controller.Pages.Count);
        Assert.Equal(4, document.PreparedLabels);
        Assert.False(document.WasCancelled);
        Assert.Equal(["M-01", "M-02", "M-01", "M-02"], controller.Pages.Select(p => Decode(p, LabelSymbol.QR)));
        controller.Pages.ForEach(p => p.Dispose());
    }

    [Fact]
    public void PreviewWindowShowsTheFirstLabels()
    {
        // With 21 slots a page, the 30 labels fill two sheet pages, which the test expects to show
        // as a maximum of 1 on the first NumericUpDown.
        var job = new LabelJob(Enumerable.Range(1, 30).Select(i => new LabelSource(Text: "P" + i)), new() { Roll = false, Width = 63.5f, Height = 38.1f });
        using var preview = new LabelPrintPreviewDialog(job, true);
        preview.Show();
        var picture = All(preview).OfType<PictureBox>().First();
        Pump(() => picture.Image is not null);

        Assert.NotNull(picture.Image);
        Assert.Equal(1, All(preview).OfType<NumericUpDown>().First().Maximum);
        preview.Close();
    }

    [Fact]
    public void PageSavedAsPngAndLabelImageCopied() => WithProfiles(() =>
    {
        // The Save PNG button writes LabelRenderer.Page at the job's dpi once the file dialog returns a name.
        var job = new LabelJob(Samples, new() { Symbol = LabelSymbol.DataMatrix, CodeTemplate = "{Muestra}" });
        var png = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".png");
        // In the roll layout, page index 1 is the second label, M-02.
        using (var page = LabelRenderer.Page(job, 1, job.Options.Dpi)) page.Save(png, System.Drawing.Imaging.ImageFormat.Png);
        using (var saved = new Bitmap(png))
        {
            Assert.Equal(new Size(480, 240), saved.Size);
            Assert.Equal("M-02", Decode(saved, LabelSymbol.DataMatrix));
        }
        File.Delete(png);

        File.Delete(LabelProfiles.FilePath);
        using var dialog = new LabelPrintingDialog(LabelSourceKind.Samples, Samples);
        dialog.Show();
        Pump(() => All(dialog).OfType<PictureBox>().First().Image is not null);
        // Clearing first means ContainsImage can pass only if the click placed an image.
        Clipboard.Clear();
        // Buttons and labels are found by their Text values, such as CopyImage and Copied.
        All(dialog).OfType<Button>().First(b => b.Text == "CopyImage").PerformClick();
        // Mono's X11 clipboard hands an image only to other programs, so the test sees that one was placed.
        Assert.True(Clipboard.ContainsImage());
        Assert.Contains("Copied", All(dialog).OfType<Label>().Select(l => l.Text));
        dialog.Close();
    });

    [Theory]
    [InlineData(LabelSymbol.QR, "Muestra ñ 12")]
    [InlineData(LabelSymbol.Code128, "DH-001/12.50")]
    [InlineData(LabelSymbol.Code39, "DH-001 12.50")]
    [InlineData(LabelSymbol.Ean13, "4006381333931")]
    [InlineData(LabelSymbol.DataMatrix, "DH-001|12.50")]
    public void BarcodesEncodeTheirText(LabelSymbol symbol, string text)
    {
        var matrix = LabelCodes.Encode(text, symbol);
        Assert.True(matrix.Width > 0);
        using var label = LabelRenderer.Render(new LabelRecord(text, "", ""), new() { Symbol = symbol, Width = 80, Height = 40 });
        Assert.Equal(text, Decode(label, symbol));
    }

    [Fact]
    public void BarcodeTextThatASymbolCannotHoldIsRefused()
    {
        Assert.Equal("InvalidSymbolData", Assert.Throws<ArgumentException>(() => LabelCodes.Encode("4006381333932", LabelSymbol.Ean13)).Message);
        Assert.Equal("InvalidSymbolData", Assert.Throws<ArgumentException>(() => LabelCodes.Encode("400638133393", LabelSymbol.Ean13)).Message);
        Assert.Equal("InvalidSymbolData", Assert.Throws<ArgumentException>(() => LabelCodes.Encode("dh-1", LabelSymbol.Code39)).Message);
        Assert.Equal("UseQrForUnicode", Assert.Throws<ArgumentException>(() => LabelCodes.Encode("Muestra ñ", LabelSymbol.Code128)).Message);
    }

    [Fact]
    public void ProfilesAreLoadedAtStartAndTheLastSettingsSavedOnClose() => WithProfiles(() =>
    {
        // "@last-Samples" holds the last settings for the Samples source kind. The dialog loads it
        // on open and writes it back on close.
        LabelProfiles.Save([
            new LabelOptions { Name = "Cajas", Width = 100, Height = 50 },
            new LabelOptions { Name = "@last-Samples", Symbol = LabelSymbol.Code39, CodeTemplate = "{Sondeo}", TextTemplate = "{Muestra}" },
        ]);
        Assert.Equal(["Cajas", "@last-Samples"], LabelProfiles.Load().Select(p => p.Name));

        using (var dialog = new LabelPrintingDialog(LabelSourceKind.Samples, Samples))
        {
            dialog.Show();
            Pump(() => All(dialog).OfType<PictureBox>().First().Image is not null);
            Assert.Contains("Cajas", All(dialog).OfType<ComboBox>().SelectMany(c => c.Items.Cast<object>()).Select(i => i.ToString()));
            dialog.Close();
        }

        var saved = LabelProfiles.Load();
        // The dialog's save on close must keep the user profile "Cajas" alongside the
        // last-settings entry.
        Assert.Equal(100, saved.Single(p => p.Name == "Cajas").Width);
        var last = saved.Single(p => p.Name == "@last-Samples");
        Assert.Equal((LabelSymbol.Code39, "{Sondeo}", "{Muestra}"), (last.Symbol, last.CodeTemplate, last.TextTemplate));
    });

    [Fact]
    public void UnreadableProfileFileIsNotOverwrittenOnClose() => WithProfiles(() =>
    {
        Directory.CreateDirectory(Path.GetDirectoryName(LabelProfiles.FilePath)!);
        // Malformed XML, so Load throws InvalidOperationException, as XmlSerializer does for
        // unreadable input.
        File.WriteAllText(LabelProfiles.FilePath, "<ArrayOfLabelOptions><broken>");
        Assert.Throws<InvalidOperationException>(() => LabelProfiles.Load());

        using (var dialog = new LabelPrintingDialog(LabelSourceKind.Free))
        {
            dialog.Show();
            Pump(() => All(dialog).OfType<PictureBox>().First().Image is not null);
            dialog.Close();
        }

        // After a failed load, closing the dialog must leave the unreadable file byte for byte as
        // it was.
        Assert.Equal("<ArrayOfLabelOptions><broken>", File.ReadAllText(LabelProfiles.FilePath));
    });

    [Fact]
    public void TabSeparatedPasteFillsTheFreeLabels() => WithProfiles(() =>
    {
        using var dialog = new LabelPrintingDialog(LabelSourceKind.Free);
        dialog.Show();
        Pump(() => All(dialog).OfType<PictureBox>().First().Image is not null);
        var grid = All(dialog).OfType<DataGridView>().First();
        ((TabControl)grid.Parent.Parent).SelectedTab = (TabPage)grid.Parent;
        grid.CurrentCell = grid.Rows[0].Cells["Texto"];
        // The clipboard holds two tab-separated cells, a quoted cell containing a tab, an empty
        // line, and a cell with bare quotes ending in LF. Each cell becomes one text line, the
        // empty line is dropped, and cells with a tab or quote are written back quoted with
        // doubled quotes.
        Clipboard.SetText("A-1\tA-2\r\n\"B\t1\"\r\n\r\nC-\"3\"\n");
        All(dialog).OfType<Button>().First(b => b.Text == "PasteData").PerformClick();

        Assert.Contains("Pasted", All(dialog).OfType<Label>().Select(l => l.Text));
        Assert.Equal(string.Join(Environment.NewLine, "A-1", "A-2", "\"B\t1\"", "\"C-\"\"3\"\"\""), All(dialog).OfType<TextBox>().First(t => t.Multiline && t.Text.StartsWith("A-1")).Text);
        dialog.Close();
    });

    [Fact]
    public void ClipboardTextRulesKeepQuotedCellsAndRefuseAnOpenQuote()
    {
        string[] cells = ["plain", "tab\there", "line\r\nbreak", "say \"hi\""];
        // Format followed by Parse gives back cells that hold tabs, CRLF and quotes unchanged.
        Assert.Equal(cells, LabelClipboard.Parse(LabelClipboard.Format(cells)));
        // A lone CR counts as a line break. Empty lines and blank or empty cells are dropped, so
        // only a, b and c remain.
        Assert.Equal(["a", "b", "c"], LabelClipboard.Parse("a\r\rb\t \t\nc\t"));
        // A quote that opens a cell and never closes is refused.
        Assert.Equal("ClipboardInvalid", Assert.Throws<ArgumentException>(() => LabelClipboard.Parse("a\t\"b\nc")).Message);
    }

    [Fact]
    public void ShowFreeOpensTheFreeLabelDialogModally() => WithProfiles(() =>
    {
        using var owner = new Form { ShowInTaskbar = false };
        owner.Show();
        LabelPrintingDialog? shown = null;
        bool rendered = false;
        using var timer = new System.Windows.Forms.Timer { Interval = 100 };
        // ShowFree blocks in its own modal loop, and the WinForms timer still ticks inside it. The
        // tick finds the dialog, waits for its image, and closes it so that ShowFree returns.
        timer.Tick += (_, _) =>
        {
            shown ??= Application.OpenForms.OfType<LabelPrintingDialog>().FirstOrDefault();
            if (shown is null) return;
            rendered = All(shown).OfType<PictureBox>().First().Image is not null;
            if (rendered) { timer.Stop(); shown.Close(); }
        };
        timer.Start();

        LabelPrintingDialog.ShowFree(owner.Handle, false);

        Assert.True(rendered);
        // Passes only if ShowFree disposes the dialog once it closes.
        Assert.True(shown!.IsDisposed);
        owner.Close();
    });
}
