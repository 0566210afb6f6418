/*
 * Lets the user preview and print a technical drawing page, or preview, print and save a captured
 * image, on a chosen printer and paper. The constructor builds the options column, loads saved
 * preferences, fills the printer list and then calls LoadPrinter, which fills the paper list and
 * runs the first Rebuild. Later edits go through Schedule, which restarts a short timer whose tick
 * calls Rebuild. Rebuild converts the paper to millimetres, validates the inputs and renders one
 * page into a metafile backed by a memory stream, then shows it in the preview and stores the
 * preferences. Print and SaveImage stop the timer and rebuild first, so the output matches the
 * current controls; page size, margins and pan offsets are fields shared by all these steps.
 */
using System.Globalization;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.Runtime.InteropServices;
using MelviLor;
using RMFreeCore.Localization;

namespace RMFreeForms;

/// <summary>
/// Runs in image mode whenever a capture callback is given, even if a page is also passed;
/// otherwise it runs in drawing mode, and the scale, fit and grid controls are shown only in
/// drawing mode.
/// </summary>
public sealed class TechnicalPrintForm : Form
{
    /// <summary>
    /// Used in ConfigurePaper on the measurement graphics handle to find how much of the sheet the
    /// printer cannot reach.
    /// </summary>
    [DllImport("gdi32.dll", ExactSpelling = true)]
    private static extern int GetDeviceCaps(IntPtr hdc, int index);

    private readonly TechnicalPrintPage _page;
    /// <summary>
    /// Takes a pixel width and height and returns a bitmap; a non-null callback selects image mode.
    /// </summary>
    private readonly Func<int, int, Bitmap>? _capture;
    private readonly PrintPreferences _settings;
    private readonly string? _preferencesPath;
    /// <summary>
    /// Cached capture and the pixel size it was made at, so Rebuild calls the callback again only
    /// when that size changes.
    /// </summary>
    private Bitmap? _image;
    private int _captureWidth, _captureHeight;
    private readonly NumericUpDown _dpi = new() { Minimum = 72, Maximum = 600, Value = 300, Dock = DockStyle.Top };
    private readonly Button _png = new() { AutoSize = true }, _pdf = new() { AutoSize = true };
    private readonly ComboBox _printer = new() { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top };
    private readonly ComboBox _paper = new() { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top, DisplayMember = nameof(PaperSize.PaperName) };
    private readonly ComboBox _scale = new() { Dock = DockStyle.Top };
    private readonly CheckBox _landscape = new() { AutoSize = true }, _grid = new() { AutoSize = true, Checked = true };
    private readonly NumericUpDown _margin = new() { Minimum = 5, Maximum = 100, Value = 10, Dock = DockStyle.Top };
    private readonly TextBox _step = new() { Text = "0", Dock = DockStyle.Top };
    private readonly Label _status = new() { AutoSize = true, MaximumSize = new(280, 0) };
    private readonly Button _print = new() { AutoSize = true };
    private readonly PagePreview _preview = new();
    /// <summary>
    /// With OriginAtMargins false, the print origin sits at the corner of the printable area, which
    /// PrintPage shifts back by the hard margins.
    /// </summary>
    private readonly PrintDocument _document = new() { DocumentName = "RecMin - Technical drawing", OriginAtMargins = false };
    /// <summary>
    /// Debounce timer: each Schedule restarts it, so Rebuild runs 350 ms after the last change, not
    /// once per keystroke.
    /// </summary>
    private readonly System.Windows.Forms.Timer _timer = new() { Interval = 350 };
    /// <summary>
    /// The stream backs _metafile; Rebuild replaces both together and Dispose frees the metafile
    /// before the stream.
    /// </summary>
    private MemoryStream? _stream;
    private Metafile? _metafile;
    /// <summary>
    /// While true, Schedule, LoadPrinter and Rebuild return at once, so filling lists in code does
    /// not start nested loads or rebuilds.
    /// </summary>
    private bool _loading;
    /// <summary>
    /// Page size in millimetres with orientation already applied, set by ConfigurePaper.
    /// </summary>
    private double _widthMm, _heightMm;
    /// <summary>
    /// Hard margins are the offsets of the printable area; the driver margin is the widest
    /// unprintable edge and is a lower bound for the margin used; the offsets are the accumulated
    /// pan in millimetres.
    /// </summary>
    private double _hardMarginXmm, _hardMarginYmm, _driverMarginMm, _offsetXmm, _offsetYmm;
    private readonly NumericUpDown _panStep = new()
    {
        Minimum = 0.1m, Maximum = 20m, DecimalPlaces = 1, Increment = 0.5m,
        Value = 2m, Width = 70
    };
    /// <summary>
    /// Fields because PositionControls wires their clicks to MoveDrawing.
    /// </summary>
    private readonly Button _panLeft = new(), _panRight = new(), _panUp = new(), _panDown = new(), _panReset = new();
    private readonly Label _panStatus = new() { AutoSize = true };
    private readonly CheckBox _footerEnabled = new() { AutoSize = true };
    private readonly TextBox _footerCompany = new() { Dock = DockStyle.Top };
    private readonly TextBox _footerTitle = new() { Dock = DockStyle.Top };
    private readonly TextBox _footerFree = new() { Dock = DockStyle.Top, Multiline = true, Height = 44, ScrollBars = ScrollBars.Vertical };
    private readonly TextBox _footerScale = new() { Dock = DockStyle.Top };
    private readonly TextBox _footerLogo = new() { Dock = DockStyle.Top, ReadOnly = true };
    private readonly ComboBox _footerSize = new() { Dock = DockStyle.Top, DropDownStyle = ComboBoxStyle.DropDownList };
    private readonly TableLayoutPanel _footerFields = new() { AutoSize = true, Dock = DockStyle.Top, ColumnCount = 1 };

    /// <summary>
    /// Looks up a localized string in the TechnicalPrint section, formatted with the given values.
    /// </summary>
    private static string T(string key, params object[] values) => LocalizationService.T("TechnicalPrint", key, values);

    /// <summary>
    /// Image-mode constructor; the page is null and every output comes from the capture callback.
    /// </summary>
    public TechnicalPrintForm(Func<int, int, Bitmap> capture, string? preferencesPath = null)
        : this(null, preferencesPath, capture)
    {
    }

    public TechnicalPrintForm(TechnicalPrintPage? page, string? preferencesPath = null, Func<int, int, Bitmap>? capture = null)
    {
        QuavaRex.Display.DialogLayout.Begin(this);
        // Stored before the null check; in image mode it stays null, and code that dereferences it
        // runs only in drawing mode.
        _page = page!;
        _capture = capture;
        if (page is null && capture is null) throw new ArgumentNullException(nameof(page));
        bool image = capture is not null;
        _preferencesPath = preferencesPath ?? PrintPreferences.DefaultPath;
        // Preferences are applied to the controls before any change handler is attached, so these
        // assignments do not schedule a rebuild.
        _settings = PrintPreferences.Load(_preferencesPath);
        _landscape.Checked = _settings.Landscape;
        _grid.Checked = _settings.Grid;
        _step.Text = _settings.GridStep.ToString(CultureInfo.CurrentCulture);
        _margin.Value = _settings.Margin;
        _dpi.Value = _settings.Dpi;
        Text = T(image ? "ImageTitle" : "Title");
        Width = 1180;
        Height = 800;
        MinimumSize = new(850, 600);
        StartPosition = FormStartPosition.CenterParent;
        BackColor = Color.White;
        ForeColor = Color.Black;
        var root = new TableLayoutPanel
        {
            Dock = DockStyle.Fill,
            ColumnCount = 2,
            Padding = new(12)
        };
        root.ColumnStyles.Add(new(SizeType.Absolute, 310));
        root.ColumnStyles.Add(new(SizeType.Percent, 100));
        var options = new TableLayoutPanel
        {
            Dock = DockStyle.Fill,
            ColumnCount = 1,
            AutoScroll = true,
            Padding = new(0, 0, 14, 0)
        };
        options.ColumnStyles.Add(new(SizeType.Percent, 100));

        // Appends each control in a new row of the single options column, counting rows as it
        // goes.
        void Row(Control c) { c.Margin = new(0, 4, 0, 8); options.Controls.Add(c, 0, options.RowCount++); }
        void Caption(string key, bool visible = true) =>
            Row(new Label { Text = T(key), AutoSize = true, MaximumSize = new(280, 0), Visible = visible });

        var plane = new Label { Text = image ? T("ImageMode") : T("Plane", page!.Plane), AutoSize = true };
        Row(plane);
        if (page?.HasPerspectivePanels == true)
            Row(new Label { Text = T("PerspectiveScale"), AutoSize = true, MaximumSize = new(280, 0) });
        Caption("Printer"); Row(_printer);
        Caption("Paper"); Row(_paper);
        _landscape.Text = T("Landscape"); Row(_landscape);
        Caption("Scale", !image);
        // Preset scale denominators; the combo is editable, so any number can be typed and Rebuild
        // parses it.
        _scale.Items.AddRange(["100", "200", "500", "1000", "2000", "5000", "10000", "25000", "50000"]);
        _scale.Text = _settings.Scale.ToString(CultureInfo.CurrentCulture);
        _scale.Visible = !image;
        Row(_scale);
        Row(PositionControls());
        var fit = new Button { Text = T("Fit"), AutoSize = true, Visible = !image };
        Row(fit);
        _grid.Text = T("Grid", page?.Plane ?? ""); _grid.Visible = !image; Row(_grid);
        Caption("GridStep", !image); _step.Visible = !image; Row(_step);
        Caption("Dpi", image); _dpi.Visible = image; Row(_dpi);
        Caption("Margin"); Row(_margin);
        Row(TitleBlockControls(image));
        Caption(image ? "ImageHint" : "Hint"); Row(_status);
        var actions = new FlowLayoutPanel { AutoSize = true, Dock = DockStyle.Top };
        _print.Text = T("Print");
        var close = new Button { Text = T("Close"), AutoSize = true };
        actions.Controls.Add(_print); actions.Controls.Add(close);
        var imageActions = new FlowLayoutPanel { AutoSize = true, Dock = DockStyle.Top, Visible = image };
        _png.Text = T("SavePng"); _pdf.Text = T("SavePdf"); imageActions.Controls.Add(_png); imageActions.Controls.Add(_pdf);
        options.RowStyles.Add(new(SizeType.AutoSize));
        var bottom = new FlowLayoutPanel
        {
            AutoSize = true,
            Dock = DockStyle.Bottom,
            FlowDirection = FlowDirection.TopDown,
            WrapContents = false
        };
        bottom.Controls.Add(actions);
        bottom.Controls.Add(imageActions);
        var left = new Panel { Dock = DockStyle.Fill };
        left.Controls.Add(options);
        left.Controls.Add(bottom);
        root.Controls.Add(left, 0, 0);
        root.Controls.Add(_preview, 1, 0);
        Controls.Add(root);
        // Paper, scale and grid step are wired through TextChanged; for the drop-down paper list
        // the text changes with the selection.
        _printer.SelectedIndexChanged += (_, _) => LoadPrinter();
        foreach (var c in new Control[] { _paper, _scale, _step })
            c.TextChanged += (_, _) => Schedule();
        _landscape.CheckedChanged += (_, _) => Schedule();
        _grid.CheckedChanged += (_, _) => Schedule();
        _margin.ValueChanged += (_, _) => Schedule();
        _dpi.ValueChanged += (_, _) => Schedule();
        // Fit runs ConfigurePaper first so the page size and driver margin are current, then
        // rounds FitScale up so the drawing fits the area left by margin and title block; setting
        // the scale text schedules the rebuild.
        fit.Click += (_, _) =>
        {
            try
            {
                ConfigurePaper();
                var area = TechnicalPrintPage.DrawingArea(_widthMm, _heightMm, EffectiveMargin(), _footerEnabled.Checked);
                _scale.Text = Math.Ceiling(_page!.FitScale(area)).ToString(CultureInfo.CurrentCulture);
            }
            catch (Exception ex) { Fail(ex); }
        };
        close.Click += (_, _) => Close();
        _print.Click += (_, _) => Print();
        _png.Click += (_, _) => SaveImage(false);
        _pdf.Click += (_, _) => SaveImage(true);
        // The timer is stopped so a pending tick cannot rebuild while the form closes.
        FormClosing += (_, _) => { _timer.Stop(); SavePreferences(); };
        // Stopping first makes each tick one-shot.
        _timer.Tick += (_, _) => { _timer.Stop(); Rebuild(); };
        _document.PrintPage += PrintPage;
        // The list is filled with _loading set, so SelectedIndexChanged does not call LoadPrinter;
        // the one explicit call after finally does that.
        _loading = true;
        try
        {
            foreach (string p in PrinterSettings.InstalledPrinters) _printer.Items.Add(p);
            // Picks the saved printer if it is still installed, else the document's default
            // printer, else the first entry; with no printers the index is -1.
            var selected = _printer.Items.Contains(_settings.Printer) ? _settings.Printer : _document.PrinterSettings.PrinterName;
            var i = _printer.Items.IndexOf(selected);
            _printer.SelectedIndex = i >= 0 ? i : (_printer.Items.Count > 0 ? 0 : -1);
        }
        catch (Exception ex) { Fail(ex); }
        finally { _loading = false; }
        LoadPrinter();
    }

    /// <summary>
    /// Outputs are disabled at once so a stale page cannot be printed or saved before the pending
    /// rebuild runs.
    /// </summary>
    private void Schedule()
    {
        if (_loading) return;
        _print.Enabled = _png.Enabled = _pdf.Enabled = false;
        _timer.Stop();
        _timer.Start();
    }

    /// <summary>
    /// Reloads the paper list for the selected printer and rebuilds; the preview is cleared first
    /// because the old page no longer matches.
    /// </summary>
    private void LoadPrinter()
    {
        if (_loading) return;
        _loading = true;
        try
        {
            _preview.Page = null;
            _preview.Invalidate();
            _paper.Items.Clear();
            if (_printer.SelectedItem is string name)
            {
                // A clone of the printer's default page settings becomes the document's defaults,
                // which ConfigurePaper then edits.
                _document.PrinterSettings = new PrinterSettings { PrinterName = name };
                _document.DefaultPageSettings = (PageSettings)_document.PrinterSettings.DefaultPageSettings.Clone();
                foreach (PaperSize p in _document.PrinterSettings.PaperSizes) _paper.Items.Add(p);
            }
            else if (_capture is not null)
            {
                // With no printer selected, image mode still offers three sizes, given in
                // hundredths of an inch like the printer sizes; A4's 827 × 1169 gives about 210 ×
                // 297 mm.
                _paper.Items.Add(new PaperSize("A4", 827, 1169) { RawKind = (int)PaperKind.A4 });
                _paper.Items.Add(new PaperSize("A3", 1169, 1654) { RawKind = (int)PaperKind.A3 });
                _paper.Items.Add(new PaperSize("Letter", 850, 1100) { RawKind = (int)PaperKind.Letter });
            }
            else throw new InvalidOperationException(T("NoPrinter"));
            // Restores the saved paper if the settings find it in the list, else the first entry.
            var i = _settings.FindPaper(_paper.Items.Cast<PaperSize>());
            _paper.SelectedIndex = i >= 0 ? i : (_paper.Items.Count > 0 ? 0 : -1);
        }
        catch (Exception ex) { Fail(ex); }
        finally { _loading = false; }
        // Called after finally, so _loading is already false and Rebuild is not skipped.
        Rebuild();
    }

    /// <summary>
    /// Sets _widthMm and _heightMm from the chosen paper and orientation and, when a printer is
    /// used, the hard and driver margins.
    /// </summary>
    private void ConfigurePaper()
    {
        PaperSize paper = _paper.SelectedItem as PaperSize ?? throw new InvalidOperationException(T("NoPrinter"));
        // Without a printer in image mode the size comes from the paper entry itself, swapped for
        // landscape, and no driver margin applies.
        if (_printer.SelectedIndex < 0 && _capture is not null)
        {
            // PaperSize values are hundredths of an inch, so × 0.254 gives millimetres; A4
            // landscape takes 1169 as width, giving 296.9 mm.
            _widthMm = (_landscape.Checked ? paper.Height : paper.Width) * 0.254;
            _heightMm = (_landscape.Checked ? paper.Width : paper.Height) * 0.254;
            _driverMarginMm = 0;
        }
        else
        {
            if (!_document.PrinterSettings.IsValid) throw new InvalidOperationException(T("NoPrinter"));
            _document.DefaultPageSettings.PaperSize = paper;
            _document.DefaultPageSettings.Landscape = _landscape.Checked;
            // Bounds already reflect the orientation set just above, so no swap is needed here.
            var bounds = _document.DefaultPageSettings.Bounds;
            _widthMm = bounds.Width * 0.254;
            _heightMm = bounds.Height * 0.254;
            // The handle must be released before the graphics is disposed, which the finally block
            // does ahead of the using.
            using var dc = _document.PrinterSettings.CreateMeasurementGraphics(_document.DefaultPageSettings);
            IntPtr hdc = dc.GetHdc();
            try
            {
                // Device values are turned into millimetres as value × 25.4 divided by these two
                // per-axis figures; with 600 and a left offset of 120, the hard margin is 120 ×
                // 25.4 / 600 = 5.08 mm.
                double devW = GetDeviceCaps(hdc, 88), devH = GetDeviceCaps(hdc, 90);
                if (devW <= 0 || devH <= 0) throw new InvalidOperationException(T("NoPrinter"));
                int leftM = GetDeviceCaps(hdc, 112), topM = GetDeviceCaps(hdc, 113);
                _hardMarginXmm = leftM * 25.4 / devW;
                _hardMarginYmm = topM * 25.4 / devH;
                // The right and bottom strips are what remains after subtracting a second
                // capability and the leading offset from the first, in the same units.
                double right = (GetDeviceCaps(hdc, 110) - GetDeviceCaps(hdc, 8) - leftM) * 25.4 / devW;
                double bottom = (GetDeviceCaps(hdc, 111) - GetDeviceCaps(hdc, 10) - topM) * 25.4 / devH;
                // The widest of the four strips, never below zero, is kept as one margin for all
                // sides.
                _driverMarginMm = Math.Max(0, Math.Max(Math.Max(_hardMarginXmm, _hardMarginYmm), Math.Max(right, bottom)));
            }
            finally { dc.ReleaseHdc(hdc); }
        }
    }

    /// <summary>
    /// Raises the user margin to the driver margin; 5 mm asked with a 6.35 mm driver margin gives
    /// 6.35 mm.
    /// </summary>
    private double EffectiveMargin() => Math.Max((double)_margin.Value, _driverMarginMm);

    /// <summary>
    /// Order matters: the preview drops the page before the old metafile and stream are disposed,
    /// so it never paints a freed object; any failure goes to Fail, which leaves every output
    /// disabled.
    /// </summary>
    private void Rebuild()
    {
        if (_loading || IsDisposed) return;
        try
        {
            _preview.Page = null;
            _metafile?.Dispose(); _metafile = null;
            _stream?.Dispose(); _stream = null;
            ConfigurePaper();
            // The scale must be finite and in (0, 1e12]; the grid step may be zero but not
            // negative.
            if (!double.TryParse(_scale.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out double scale) ||
                !double.IsFinite(scale) || scale <= 0 || scale > 1e12)
                throw new ArgumentException(T("InvalidScale"));
            if (!double.TryParse(_step.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out double step) ||
                !double.IsFinite(step) || step < 0)
                throw new ArgumentException(T("InvalidGrid"));
            // In drawing mode the read-only footer scale box is filled from the parsed scale, up
            // to six decimals, before the title block is read.
            if (_capture is null) _footerScale.Text = T("Footer", scale.ToString("0.######", CultureInfo.CurrentCulture));
            PrintTitleBlock footer = ReadTitleBlock();
            // Checked before rendering so an unreadable logo yields a localized message instead of
            // a failure inside the renderer.
            ValidateLogo(footer);
            _stream = new MemoryStream();
            if (_capture is null)
                _metafile = _page!.CreateMetafile(_stream, _widthMm, _heightMm, EffectiveMargin(), scale, _grid.Checked, step, footer, _offsetXmm, _offsetYmm);
            else
            {
                double drawingMargin = EffectiveMargin();
                // The margin on both sides must leave a positive area.
                if (_widthMm <= 2 * drawingMargin || _heightMm <= 2 * drawingMargin)
                    throw new ArgumentException(T("InvalidMargin"));
                // Pixel size of the area inside the margins at the chosen DPI; A4 portrait with 10
                // mm at 300 dpi gives 190.058 × 300 / 25.4 = 2244.8, so 2245 wide, and 3271 high.
                int width = (int)Math.Ceiling((_widthMm - 2 * drawingMargin) * (double)_dpi.Value / 25.4);
                int height = (int)Math.Ceiling((_heightMm - 2 * drawingMargin) * (double)_dpi.Value / 25.4);
                // Caps each side at 16384 pixels and the total at 60 million.
                if (width > 16384 || height > 16384 || (long)width * height > 60_000_000)
                    throw new ArgumentException(T("ImageTooLarge"));
                // Only a change of pixel size captures again; title block or pan changes reuse the
                // cached bitmap.
                if (_image is null || width != _captureWidth || height != _captureHeight)
                {
                    Bitmap? captured = _capture(width, height) ?? throw new InvalidOperationException(T("CaptureFailed"));
                    _image?.Dispose(); _image = captured; _captureWidth = width; _captureHeight = height;
                }
                _image.SetResolution((float)_dpi.Value, (float)_dpi.Value);
                _metafile = ImagePrintOutput.Page(_stream, _image, _widthMm, _heightMm, drawingMargin, footer, _offsetXmm, _offsetYmm);
            }
            _preview.PageWidthMm = _widthMm;
            _preview.PageHeightMm = _heightMm;
            _preview.Page = _metafile;
            _preview.Invalidate();
            // Printing needs a selected, valid printer; PNG and PDF saving exists only in image
            // mode.
            _print.Enabled = _printer.SelectedIndex >= 0 && _document.PrinterSettings.IsValid;
            _png.Enabled = _pdf.Enabled = _capture is not null;
            if (_capture is null)
            {
                var area = TechnicalPrintPage.DrawingArea(_widthMm, _heightMm, EffectiveMargin(), footer.Enabled);
                // Each area dimension is divided by the fixed factor and multiplied by the scale
                // denominator over 1000, so doubling the scale doubles both reported figures.
                _status.Text = T("Extent", area.Width / 3.7795275590551185 * scale / 1000.0, area.Height / 3.7795275590551185 * scale / 1000.0);
            }
            else _status.Text = T("ImageSize", _image!.Width, _image.Height, _dpi.Value);
            // Preferences are written after every successful rebuild, not only on close.
            SavePreferences();
        }
        catch (Exception ex) { Fail(ex); }
    }

    /// <summary>
    /// Clears the preview and disables all outputs; an exception whose message is exactly GridDense
    /// gets its own localized text.
    /// </summary>
    private void Fail(Exception ex)
    {
        _preview.Page = null;
        _preview.Invalidate();
        _print.Enabled = _png.Enabled = _pdf.Enabled = false;
        _status.Text = ex.Message == "GridDense" ? T("DenseGrid") : T("Error", ex.Message);
    }

    /// <summary>
    /// Prints the current metafile as one page; without a metafile or graphics the job is
    /// cancelled.
    /// </summary>
    private void PrintPage(object? sender, PrintPageEventArgs e)
    {
        if (_metafile is null || e.Graphics is null) { e.Cancel = true; return; }
        var state = e.Graphics.Save();
        try
        {
            // Millimetre units let the metafile be drawn at the page size in millimetres.
            e.Graphics.PageUnit = GraphicsUnit.Millimeter;
            // For a real print the origin sits at the printable corner, so shifting back by the
            // hard margins puts (0, 0) at the sheet corner; a preview controller skips the shift.
            if (!_document.PrintController.IsPreview)
                e.Graphics.TranslateTransform((float)-_hardMarginXmm, (float)-_hardMarginYmm);
            e.Graphics.DrawImage(_metafile, new RectangleF(0, 0, (float)_widthMm, (float)_heightMm));
            e.HasMorePages = false;
        }
        finally { e.Graphics.Restore(state); }
    }

    /// <summary>
    /// Flushes any pending change first; if that rebuild failed or no printer is valid, nothing is
    /// printed.
    /// </summary>
    private void Print()
    {
        _timer.Stop();
        Rebuild();
        if (!_print.Enabled) return;
        try
        {
            _document.Print();
            _status.Text = T("Sent");
        }
        catch (Exception ex) { Fail(ex); }
    }

    /// <summary>
    /// The title block is stored every time; the remaining fields only when a paper is chosen and
    /// scale and step pass the same checks as in Rebuild, so invalid typing keeps the last valid
    /// values.
    /// </summary>
    private void SavePreferences()
    {
        _settings.TitleBlock = ReadTitleBlock();
        if (_paper.SelectedItem is PaperSize paper &&
            double.TryParse(_scale.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out double scale) &&
            double.IsFinite(scale) && scale > 0 && scale <= 1e12 &&
            double.TryParse(_step.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out double step) &&
            double.IsFinite(step) && step >= 0)
        {
            // With no printer selected the saved printer name is kept.
            _settings.Printer = _printer.SelectedItem as string ?? _settings.Printer;
            _settings.PaperKind = paper.RawKind;
            _settings.PaperName = paper.PaperName;
            _settings.PaperWidth = paper.Width;
            _settings.PaperHeight = paper.Height;
            _settings.Landscape = _landscape.Checked;
            _settings.Scale = scale;
            _settings.Grid = _grid.Checked;
            _settings.GridStep = step;
            _settings.Margin = _margin.Value;
            _settings.Dpi = _dpi.Value;
        }
        // Only IO and access errors are caught; they are appended to the status text instead of
        // being thrown.
        try { _settings.Save(_preferencesPath); }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        { _status.Text += Environment.NewLine + T("PreferencesFailed", ex.Message); }
    }

    /// <summary>
    /// Rebuilds first, then returns silently when there is no metafile or captured image, as in
    /// drawing mode or after a failure.
    /// </summary>
    private void SaveImage(bool pdf)
    {
        _timer.Stop();
        Rebuild();
        if (_metafile is null || _image is null) return;
        using var dialog = new SaveFileDialog
        {
            Filter = pdf ? "PDF (*.pdf)|*.pdf" : "PNG (*.png)|*.png",
            DefaultExt = pdf ? "pdf" : "png",
            FileName = "RecMin_3D",
            AddExtension = true,
            OverwritePrompt = true
        };
        if (dialog.ShowDialog(this) != DialogResult.OK) return;
        try
        {
            using Bitmap? whole = _footerEnabled.Checked || _offsetXmm != 0 || _offsetYmm != 0 ? ComposeImagePage() : null;
            Bitmap output = whole ?? _image;
            if (pdf) ImagePrintOutput.SavePdf(
                output, dialog.FileName, _widthMm, _heightMm, whole is not null ? 0 : EffectiveMargin());
            else ImagePrintOutput.SavePng(output, dialog.FileName, (int)_dpi.Value);
            _status.Text = T("Saved", dialog.FileName);
        }
        catch (Exception ex) { Fail(ex); }
    }

    /// <summary>
    /// The timer goes first so no tick rebuilds during disposal, and the preview drops the page
    /// before the metafile is freed; the form also disposes the page it was given.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            _timer.Dispose();
            _preview.Page = null;
            _document.Dispose();
            _metafile?.Dispose();
            _stream?.Dispose();
            _image?.Dispose();
            _page?.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Builds a 3 × 3 pad with arrows on the edges and reset in the middle, plus the step box and
    /// offset label.
    /// </summary>
    private Control PositionControls()
    {
        var panel = new FlowLayoutPanel
        {
            AutoSize = true, Dock = DockStyle.Top, FlowDirection = FlowDirection.TopDown, WrapContents = false
        };
        panel.Controls.Add(new Label { Text = T("PanDrawing"), AutoSize = true });
        var arrows = new TableLayoutPanel { AutoSize = true, ColumnCount = 3, RowCount = 3 };
        arrows.ColumnStyles.Add(new(SizeType.Absolute, 36));
        arrows.ColumnStyles.Add(new(SizeType.Absolute, 84));
        arrows.ColumnStyles.Add(new(SizeType.Absolute, 36));
        // Each click moves by the direction times the pan step in millimetres; y grows downward,
        // so up is −1. With step 2, two clicks right give an X offset of 4.
        void Arrow(Button button, string text, string name, int col, int row, double x, double y)
        {
            button.Text = text;
            button.AccessibleName = T(name);
            button.Size = new(col == 1 ? 78 : 30, 26);
            button.Margin = new(2);
            button.Click += (_, _) => MoveDrawing(x * (double)_panStep.Value, y * (double)_panStep.Value);
            arrows.Controls.Add(button, col, row);
        }
        Arrow(_panUp, "↑", "PanUp", 1, 0, 0, -1);
        Arrow(_panLeft, "←", "PanLeft", 0, 1, -1, 0);
        Arrow(_panRight, "→", "PanRight", 2, 1, 1, 0);
        Arrow(_panDown, "↓", "PanDown", 1, 2, 0, 1);
        _panReset.Text = T("PanReset");
        _panReset.Size = new(78, 26); _panReset.Margin = new(2);
        // Zeroes both offsets, then MoveDrawing(0, 0) refreshes the label and rebuilds.
        _panReset.Click += (_, _) => { _offsetXmm = 0; _offsetYmm = 0; MoveDrawing(0, 0); };
        arrows.Controls.Add(_panReset, 1, 1);
        panel.Controls.Add(arrows);
        var stepRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
        stepRow.Controls.Add(new Label { Text = T("PanStep"), AutoSize = true, Padding = new(0, 4, 0, 0) });
        stepRow.Controls.Add(_panStep);
        panel.Controls.Add(stepRow);
        panel.Controls.Add(_panStatus);
        UpdatePositionStatus();
        return panel;
    }

    /// <summary>
    /// Bypasses the debounce and rebuilds at once, so each pan click shows immediately.
    /// </summary>
    private void MoveDrawing(double x, double y)
    {
        _offsetXmm += x; _offsetYmm += y; UpdatePositionStatus(); _timer.Stop(); Rebuild();
    }

    private void UpdatePositionStatus() => _panStatus.Text = T("PanPosition", _offsetXmm, _offsetYmm);

    /// <summary>
    /// Fills the title block fields from the saved preferences; the scale field is editable only in
    /// image mode, since in drawing mode Rebuild writes it.
    /// </summary>
    private Control TitleBlockControls(bool imageMode)
    {
        var footer = _settings.TitleBlock;
        _footerEnabled.Text = T("TitleBlockEnabled");
        _footerEnabled.Checked = footer.Enabled;
        _footerCompany.Text = footer.Company; _footerTitle.Text = footer.Title; _footerFree.Text = footer.FreeText;
        _footerLogo.Text = footer.LogoPath;
        _footerScale.Text = imageMode ? footer.ScaleText : "";
        _footerScale.ReadOnly = !imageMode;
        _footerSize.Items.AddRange([T("TitleBlockSmall"), T("TitleBlockMedium"), T("TitleBlockLarge")]);
        // Clamped to the three size entries added just above.
        _footerSize.SelectedIndex = Math.Clamp(footer.SizeIndex, 0, 2);
        _footerFields.ColumnStyles.Add(new(SizeType.Percent, 100));
        // Adds a caption and its input as two rows, naming the input after the caption for
        // accessibility.
        void Field(string caption, Control input)
        {
            _footerFields.Controls.Add(new Label { Text = T(caption), AutoSize = true, Margin = new(0, 5, 0, 2) }, 0, _footerFields.RowCount++);
            input.Margin = new(0, 0, 0, 3);
            _footerFields.Controls.Add(input, 0, _footerFields.RowCount++);
            input.AccessibleName = T(caption);
        }
        Field("TitleBlockSize", _footerSize);
        Field("TitleBlockCompany", _footerCompany);
        Field("TitleBlockTitle", _footerTitle);
        Field("TitleBlockScale", _footerScale);
        Field("TitleBlockFree", _footerFree);
        Field("TitleBlockLogo", _footerLogo);
        var browse = new Button { Text = T("TitleBlockBrowse"), AutoSize = true };
        var clear = new Button { Text = T("TitleBlockClear"), AutoSize = true };
        var logoActions = new FlowLayoutPanel { AutoSize = true, Dock = DockStyle.Top, Margin = Padding.Empty };
        logoActions.Controls.Add(browse); logoActions.Controls.Add(clear);
        _footerFields.Controls.Add(logoActions, 0, _footerFields.RowCount++);
        browse.Click += (_, _) =>
        {
            using var dialog = new OpenFileDialog
            {
                Filter = T("TitleBlockLogoFilter"),
                CheckFileExists = true,
                Multiselect = false
            };
            if (dialog.ShowDialog(this) == DialogResult.OK) _footerLogo.Text = dialog.FileName;
        };
        clear.Click += (_, _) => _footerLogo.Text = "";
        foreach (TextBox box in new[] { _footerCompany, _footerTitle, _footerFree, _footerLogo })
            box.TextChanged += (_, _) => Schedule();
        // In drawing mode this read-only box is written by Rebuild, so it is not wired to
        // Schedule.
        if (imageMode) _footerScale.TextChanged += (_, _) => Schedule();
        _footerSize.SelectedIndexChanged += (_, _) => Schedule();
        _footerEnabled.CheckedChanged += (_, _) =>
        {
            // The fields are hidden and disabled together with the checkbox.
            _footerFields.Enabled = _footerFields.Visible = _footerEnabled.Checked;
            Schedule();
        };
        _footerFields.Enabled = _footerFields.Visible = footer.Enabled;
        var panel = new TableLayoutPanel { AutoSize = true, Dock = DockStyle.Top, ColumnCount = 1 };
        panel.ColumnStyles.Add(new(SizeType.Percent, 100));
        panel.Controls.Add(_footerEnabled, 0, 0);
        panel.Controls.Add(_footerFields, 0, 1);
        return panel;
    }

    /// <summary>
    /// Snapshot of the title block controls; a missing size selection (−1) clamps to 0.
    /// </summary>
    private PrintTitleBlock ReadTitleBlock() => new()
    {
        Enabled = _footerEnabled.Checked, Company = _footerCompany.Text, Title = _footerTitle.Text,
        FreeText = _footerFree.Text, LogoPath = _footerLogo.Text, ScaleText = _footerScale.Text,
        SizeIndex = Math.Clamp(_footerSize.SelectedIndex, 0, 2)
    };

    /// <summary>
    /// Runs only when the title block is enabled and a logo path is set; it loads the file once to
    /// prove it decodes, disposes it at once, and wraps the listed failures in an ArgumentException
    /// with a localized message and the original as inner exception.
    /// </summary>
    private static void ValidateLogo(PrintTitleBlock settings)
    {
        if (!settings.Enabled || string.IsNullOrWhiteSpace(settings.LogoPath)) return;
        try { using var image = Image.FromFile(settings.LogoPath); }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or ArgumentException or OutOfMemoryException)
        { throw new ArgumentException(T("TitleBlockLogoError", settings.LogoPath), ex); }
    }

    /// <summary>
    /// Rasterizes the whole page metafile at the chosen DPI on white; A4 portrait at 300 dpi gives
    /// 2481 × 3507 pixels, under the same caps as Rebuild. On failure the bitmap is disposed; on
    /// success the caller owns it.
    /// </summary>
    private Bitmap ComposeImagePage()
    {
        int width = (int)Math.Ceiling(_widthMm * (double)_dpi.Value / 25.4);
        int height = (int)Math.Ceiling(_heightMm * (double)_dpi.Value / 25.4);
        if (width > 16384 || height > 16384 || (long)width * height > 60_000_000)
            throw new ArgumentException(T("ImageTooLarge"));
        var bitmap = new Bitmap(width, height);
        try
        {
            bitmap.SetResolution((float)_dpi.Value, (float)_dpi.Value);
            using var g = Graphics.FromImage(bitmap);
            g.Clear(Color.White);
            g.DrawImage(_metafile!, new Rectangle(0, 0, width, height));
            return bitmap;
        }
        catch { bitmap.Dispose(); throw; }
    }

    /// <summary>
    /// Draws the page scaled to fit with an 18-pixel border each side and aspect kept, centred,
    /// over a black shadow offset by 3 pixels; for an 800 × 600 panel and A4 the factor is min(764
    /// / 210, 564 / 297) ≈ 1.9, giving about 399 × 564 pixels.
    /// </summary>
    private sealed class PagePreview : Panel
    {
        public Metafile? Page { get; set; }
        public double PageWidthMm { get; set; }
        public double PageHeightMm { get; set; }

        public PagePreview()
        {
            Dock = DockStyle.Fill;
            BackColor = Color.DimGray;
            DoubleBuffered = true;
            ResizeRedraw = true;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Nothing is drawn without a page or when the panel is under 40 pixels in either
            // direction.
            if (Page is null || ClientSize.Width < 40 || ClientSize.Height < 40) return;
            double scale = Math.Min((ClientSize.Width - 36) / PageWidthMm, (ClientSize.Height - 36) / PageHeightMm);
            float width = (float)(PageWidthMm * scale), height = (float)(PageHeightMm * scale);
            var pageRect = new RectangleF((ClientSize.Width - width) / 2, (ClientSize.Height - height) / 2, width, height);
            e.Graphics.FillRectangle(Brushes.Black, pageRect.X + 3, pageRect.Y + 3, pageRect.Width, pageRect.Height);
            e.Graphics.FillRectangle(Brushes.White, pageRect);
            e.Graphics.DrawImage(Page, pageRect);
        }
    }
}
