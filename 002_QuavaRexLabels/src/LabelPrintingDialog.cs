/*
 * A modal WinForms dialog that builds label print jobs from source rows or from typed or pasted
 * free text, and previews, prints, exports and saves settings for them. Every settings control
 * funnels into Changed, which drops the cached job and restarts a 350 ms debounce timer; the timer
 * then calls RenderPreview, which runs Build (grid rows plus Read's options) and draws one page.
 * Apply, LoadProfiles and RenderPreview raise the shared loading flag so the control events they
 * trigger do not re-enter that path. Print, SavePng and the printer dialogs run through Work,
 * which disables inputs and owns the cancellation source that the close handlers use. In free
 * mode, synchronizingFree keeps the free-text box and the grid's Texto column mirroring each other
 * without feedback loops.
 */
using System.Data;
using QuavaRex.Display;

namespace QuavaRex.Labels;

/// <summary>Modal label printing dialog.</summary>
public sealed class LabelPrintingDialog : Form
{
    /// <summary>
    /// Chooses the visible columns, the default templates and whether the free-text editing tools
    /// are added.
    /// </summary>
    private readonly LabelSourceKind kind;
    private readonly bool dark;
    /// <summary>
    /// Rows passed in by the caller, copied into sourceTable once in the constructor; later edits
    /// happen on the table, not here.
    /// </summary>
    private readonly LabelSource[] input;
    private readonly TextBox free = new() { Multiline = true, ScrollBars = ScrollBars.Vertical, Height = 95 };
    private readonly TextBox code = new(), caption = new(), prefix = new(), suffix = new(), type = new(), repeat = new(), footerText = new();
    private readonly ComboBox symbols = new() { DropDownStyle = ComboBoxStyle.DropDownList },
        profiles = new() { DropDownStyle = ComboBoxStyle.DropDownList },
        font = new() { DropDownStyle = ComboBoxStyle.DropDownList },
        tokens = new() { DropDownStyle = ComboBoxStyle.DropDownList };
    private readonly CheckBox series = new() { AutoSize = true }, series2 = new() { AutoSize = true },
        sets = new() { AutoSize = true }, roll = new() { AutoSize = true }, showText = new() { AutoSize = true },
        above = new() { AutoSize = true }, bold = new() { AutoSize = true }, date = new() { AutoSize = true };
    private readonly NumericUpDown start = N(0, 999999999, 1), end = N(0, 999999999, 1), step = N(1, 999999999, 1),
        start2 = N(0, 999999999, 1), end2 = N(0, 999999999, 1), step2 = N(1, 999999999, 1), copies = N(1, 9999, 1),
        codeWidth = N(0, 500, 0, 1), codeHeight = N(0, 1000, 0, 1), width = N(10, 500, 60, 1), height = N(10, 1000, 30, 1),
        pageWidth = N(10, 1000, 210, 1), pageHeight = N(10, 2000, 297, 1), margin = N(0, 100, 7, 1),
        gapX = N(0, 100, 2.5M, 1), gapY = N(0, 100, 0, 1), padding = N(0, 50, 2, 1), offsetX = N(-20, 20, 0, 2), offsetY = N(-20, 20, 0, 2),
        skip = N(0, 9999, 0), fontSize = N(4, 72, 8, 1), dpi = N(72, 1200, 203), page = N(1, 1000000, 1);
    private readonly PictureBox picture = new SharpPictureBox { Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.Zoom, BackColor = Color.FromArgb(50,57,68) };
    private readonly DataGridView sources = new() { Dock = DockStyle.Fill, AllowUserToAddRows = false, AllowUserToDeleteRows = false, RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill };
    private readonly Label status = new() { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft };
    private readonly Label summary = new() { AutoSize = true };
    private readonly Label scope = new() { Dock = DockStyle.Fill };
    /// <summary>
    /// Coalesces bursts of changes: Changed restarts it, and a tick renders once, so three
    /// keystrokes 100 ms apart cause a single preview render about 350 ms after the last one.
    /// </summary>
    private readonly System.Windows.Forms.Timer debounce = new() { Interval = 350 };
    private readonly List<LabelOptions> saved = [];
    /// <summary>
    /// Last job built for the preview; Changed clears it so stale options are never kept after an
    /// edit.
    /// </summary>
    private LabelJob? job;
    /// <summary>
    /// loading suppresses change handling while controls are set from code; busy marks a running
    /// Work; profilesReadable becomes false when loading profiles failed, which stops the close
    /// handler from overwriting the stored file; synchronizingFree guards the free-text/grid
    /// mirroring.
    /// </summary>
    private bool loading = true, busy, profilesReadable = true, synchronizingFree;
    private readonly DataTable sourceTable = new();
    private readonly Button print, printPreview, closeButton;
    /// <summary>
    /// Maps each label key passed to Field to the control shown beside it.
    /// </summary>
    private readonly Dictionary<string, Control> settingsControls = [];
    /// <summary>
    /// Exists only while Work runs; cancelled from the close paths and disposed in Work's finally
    /// block.
    /// </summary>
    private CancellationTokenSource? workCancellation;
    /// <summary>
    /// Set when the user closes during work, so that Work closes the form once the operation ends.
    /// </summary>
    private bool closeRequested;

    public LabelPrintingDialog(LabelSourceKind sourceKind, IEnumerable<LabelSource>? sourceRows = null, bool darkMode = false)
    {
        DialogLayout.Begin(this);
        // A null row sequence becomes an empty array, so input.Length and the table fill below
        // never see null.
        kind = sourceKind; dark = darkMode; input = sourceRows?.ToArray() ?? [];
        Text = T("Title"); Font = new("Segoe UI", 10); ClientSize = new(1190, 760); MinimumSize = new(980, 640);
        StartPosition = FormStartPosition.CenterParent; ShowInTaskbar = false; Padding = new(18);
        TableLayoutPanel root = new() { Dock = DockStyle.Fill, ColumnCount = 1, RowCount = 5 };
        root.ColumnStyles.Add(new(SizeType.Percent, 100)); root.RowStyles.Add(new(SizeType.Absolute, 74));
        root.RowStyles.Add(new(SizeType.AutoSize)); root.RowStyles.Add(new(SizeType.Percent, 100)); root.RowStyles.Add(new(SizeType.Absolute, 46)); root.RowStyles.Add(new(SizeType.AutoSize)); Controls.Add(root);
        Panel header = new() { Dock = DockStyle.Fill };
        header.Controls.Add(scope); header.Controls.Add(new Label { Text = T("Title"), Font = new("Segoe UI", 20, FontStyle.Bold), Height = 38, Dock = DockStyle.Top });
        // The scope line is looked up by kind, e.g. "Scope.Samples", and is given the row count.
        scope.Text = T("Scope." + kind, input.Length);
        root.Controls.Add(header, 0, 0);
        FlowLayoutPanel profileBar = new() { Dock = DockStyle.Fill, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowOnly, WrapContents = true, Padding = new(0, 0, 0, 6) };
        profiles.Width = 290;
        profileBar.Controls.Add(new Label { Text = T("Profile"), AutoSize = true, Padding = new(0, 7, 8, 0) });
        profileBar.Controls.Add(profiles);
        profileBar.Controls.Add(Button("SaveProfile", (_, _) => SaveProfile()));
        root.Controls.Add(profileBar, 0, 1);
        TableLayoutPanel main = new() { Dock = DockStyle.Fill, ColumnCount = 2, RowCount = 1 };
        main.ColumnStyles.Add(new(SizeType.Absolute, 455)); main.ColumnStyles.Add(new(SizeType.Percent, 100)); root.Controls.Add(main, 0, 2);
        TabControl tabs = new() { Dock = DockStyle.Fill };
        main.Controls.Add(tabs, 0, 0);
        TableLayoutPanel content = Tab(tabs, "Content"), repeats = Tab(tabs, "Repetitions"), layout = Tab(tabs, "Layout");
        // Only the free kind gets the multi-line entry box as the first content field.
        if (kind == LabelSourceKind.Free) Field(content, "FreeLines", free, 100);
        symbols.DataSource = Enum.GetValues<LabelSymbol>(); Field(content, "Symbol", symbols); Field(content, "CodeTemplate", code);
        caption.Multiline = true; Field(content, "TextTemplate", caption, 64);
        // Placeholder tokens offered for insertion into the templates; the Insert buttons write
        // the selected one at the caret, replacing any selected text.
        tokens.Items.AddRange(["{Sondeo}", "{Muestra}", "{Desde:0.00}", "{Hasta:0.00}", "{HastaCm:00000}", "{Texto}", "{N:0000}", "{N2:00}", "{Tipo}", "{Repeticion}", "{Fecha}"]);
        tokens.SelectedIndex = 0; Field(content, "Tokens", tokens);
        FlowLayoutPanel insert = new() { Dock = DockStyle.Fill, AutoSize = true };
        insert.Controls.Add(Button("InsertCode", (_, _) => code.SelectedText = Convert.ToString(tokens.SelectedItem)!));
        insert.Controls.Add(Button("InsertText", (_, _) => caption.SelectedText = Convert.ToString(tokens.SelectedItem)!));
        Full(content, insert, 44);
        Field(content, "Prefix", prefix); Field(content, "Suffix", suffix); Field(content, "SampleType", type); Field(content, "RepeatCode", repeat);
        Full(content, new Label { Text = T("TemplateHelp"), AutoSize = true, MaximumSize = new(400, 0) }, 92);
        Field(repeats, "Copies", copies); sets.Text = T("CompleteSets"); Full(repeats, sets, 42);
        SeriesFields(repeats, series, "Series1", start, end, step); SeriesFields(repeats, series2, "Series2", start2, end2, step2);
        Full(repeats, new Label { Text = T("SeriesHelp"), AutoSize = true, MaximumSize = new(400, 0) }, 95);
        roll.Text = T("Roll"); Full(layout, roll, 38);
        Pair(layout, "Size", width, height); Pair(layout, "CodeSize", codeWidth, codeHeight); Pair(layout, "PageSize", pageWidth, pageHeight); Field(layout, "Margin", margin);
        Pair(layout, "Gaps", gapX, gapY); Field(layout, "Padding", padding); Pair(layout, "Offsets", offsetX, offsetY); Field(layout, "Skip", skip); Field(layout, "Dpi", dpi);
        font.Items.AddRange(FontFamily.Families.Select(f => f.Name).ToArray()); font.SelectedItem = "Arial"; Field(layout, "Font", font); Field(layout, "FontSize", fontSize);
        showText.Text = T("ShowText");
        above.Text = T("TextAbove");
        bold.Text = T("Bold");
        FlowLayoutPanel textFlow = new() { Dock = DockStyle.Fill, AutoSize = true };
        textFlow.Controls.AddRange([showText, above, bold]);
        Full(layout, textFlow, 70); Field(layout, "Footer", footerText); date.Text = T("Date"); Full(layout, date, 40);
        TabControl output = new() { Dock = DockStyle.Fill };
        TabPage preview = new(T("Preview")) { Padding = new(12) }, data = new(T("SourceData")) { Padding = new(8) };
        output.TabPages.AddRange([preview, data]);
        main.Controls.Add(output, 1, 0);
        preview.Controls.Add(picture);
        FlowLayoutPanel pageBar = new() { Dock = DockStyle.Top, Height = 38 };
        pageBar.Controls.Add(new Label { Text = T("Page"), AutoSize = true, Padding = new(0, 6, 4, 0) }); page.Width = 78; pageBar.Controls.Add(page); pageBar.Controls.Add(summary);
        preview.Controls.Add(pageBar);
        data.Controls.Add(sources);
        // Column names double as template token names and as the keys Build and
        // OnSourceColumnsBound read; Desde and Hasta are typed double.
        foreach (var (column, type) in new[] { ("Sondeo", typeof(string)), ("Desde", typeof(double)), ("Hasta", typeof(double)), ("Muestra", typeof(string)), ("Texto", typeof(string)) })
            sourceTable.Columns.Add(column, type);
        // Missing From/To values are stored as DBNull so the typed double columns accept them.
        foreach (var row in input) sourceTable.Rows.Add(row.Hole, row.From ?? (object)DBNull.Value, row.To ?? (object)DBNull.Value, row.Sample, row.Text);
        // Column setup waits for DataBindingComplete because the grid generates its columns from
        // the table only when binding finishes.
        sources.DataSource = sourceTable; sources.DataBindingComplete += (_, _) => OnSourceColumnsBound(); sources.CellEndEdit += (_, _) => Changed();
        if (kind == LabelSourceKind.Free) ConfigureFreeData(data);
        root.Controls.Add(status, 0, 3);
        FlowLayoutPanel actions = new() { Dock = DockStyle.Fill, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowOnly, Padding = new(0, 4, 0, 4), FlowDirection = FlowDirection.RightToLeft, WrapContents = true };
        closeButton = Button("Close", (_, _) => CloseDialog());
        actions.Controls.Add(closeButton);
        print = Button("Print", async (_, _) => await Print(false)); printPreview = Button("PrintPreview", async (_, _) => await Print(true));
        actions.Controls.Add(print); actions.Controls.Add(printPreview);
        actions.Controls.Add(Button("SavePng", async (_, _) => await SavePng()));
        actions.Controls.Add(Button("CopyImage", (_, _) => CopyImage()));
        root.Controls.Add(actions, 0, 4);
        // Hooks change tracking on every control inside the settings tabs; the free box is skipped
        // because ConfigureFreeData gives it its own handler that parses the text first.
        foreach (Control control in Descendants(tabs))
        {
            if (control is TextBox text && text != free) text.TextChanged += (_, _) => Changed();
            if (control is NumericUpDown number) number.ValueChanged += (_, _) => Changed();
            if (control is CheckBox check) check.CheckedChanged += (_, _) => Changed();
            if (control is ComboBox combo) combo.SelectedIndexChanged += (_, _) => Changed();
        }
        // Picking a profile applies its options, except while LoadProfiles is refilling the list.
        profiles.SelectedIndexChanged += (_, _) => { if (!loading && profiles.SelectedItem is Profile selected) Apply(selected.Options); };
        // Page changes redraw at once without the debounce, but not while RenderPreview itself
        // adjusts page.Maximum.
        page.ValueChanged += (_, _) => { if (!loading) RenderPreview(); };
        debounce.Tick += (_, _) => { debounce.Stop(); RenderPreview(); };
        Theme(this);
        print.BackColor = Color.FromArgb(37,99,235); print.ForeColor = Color.White;
        // Seeds the free-text box; in free mode its handler would parse this into the grid, but it
        // is not yet attached here, and loading is still true.
        free.Text = "RecMin";
        try
        {
            // A profile read failure leaves saved empty and shows the error, but the dialog still
            // opens with the built-in presets.
            saved.AddRange(LabelProfiles.Load());
        }
        catch (Exception exception)
        {
            profilesReadable = false;
            status.Text = T("ProfileReadFailed", exception.Message);
        }
        LoadProfiles();
        // Reopens with the settings last used for this kind, falling back to the kind's defaults.
        LabelOptions? remembered = saved.FirstOrDefault(p => p.Name == "@last-" + kind);
        Apply(remembered ?? Defaults(kind));
        // While work runs, closing is refused: the request is remembered, the work is cancelled,
        // and Work's finally block calls Close again.
        FormClosing += (_, e) =>
        {
            if (!busy) return;
            closeRequested = true;
            workCancellation?.Cancel();
            e.Cancel = true;
            status.Text = T("Canceling");
        };
        Shown += (_, _) =>
        {
            // Shrinks the window to the screen's working area on small displays, then draws the
            // first preview.
            if (Height > Screen.FromControl(this).WorkingArea.Height) Height = Screen.FromControl(this).WorkingArea.Height;
            RenderPreview();
        };
        // Frees the timer and preview bitmap, then stores the current settings as this kind's
        // "@last-" profile, replacing the old one; save errors are swallowed so closing never
        // fails.
        FormClosed += (_, _) =>
        {
            debounce.Dispose();
            picture.Image?.Dispose();
            try
            {
                if (!profilesReadable) return;
                LabelOptions last = Read(); last.Name = "@last-" + kind;
                saved.RemoveAll(p => p.Name == last.Name);
                saved.Add(last); LabelProfiles.Save(saved);
            }
            catch { }
        };
    }

    /// <summary>
    /// Opens the free-text variant modally over a window identified only by its native handle.
    /// </summary>
    public static void ShowFree(IntPtr owner, bool darkMode)
    {
        using var dialog = new LabelPrintingDialog(LabelSourceKind.Free, darkMode: darkMode);
        dialog.ShowDialog(new WindowOwner(owner));
    }

    /// <summary>
    /// Per-kind default templates: drill holes use the hole name, samples the sample id, free mode
    /// the typed text, each followed by the type and repetition tokens; the sample caption adds a
    /// second line with hole and depth range.
    /// </summary>
    public static LabelOptions Defaults(LabelSourceKind kind) => new()
    {
        CodeTemplate = kind == LabelSourceKind.Drillholes ? "{Sondeo}{Tipo}{Repeticion}" : kind == LabelSourceKind.Samples ? "{Muestra}{Tipo}{Repeticion}" : "{Texto}{Tipo}{Repeticion}",
        TextTemplate = kind == LabelSourceKind.Drillholes ? "{Sondeo}{Tipo}{Repeticion}" : kind == LabelSourceKind.Samples ? "{Muestra}{Tipo}{Repeticion}\n{Sondeo} · {Desde:0.00}–{Hasta:0.00} m" : "{Texto}{Tipo}{Repeticion}"
    };

    /// <summary>
    /// All UI text goes through LabelText.T by key, with format arguments.
    /// </summary>
    public static string T(string key, params object[] args) => LabelText.T(key, args);
    /// <summary>
    /// Spinner factory; e.g. N(0, 100, 2.5M, 1) gives a 0–100 field with one decimal place starting
    /// at 2.5.
    /// </summary>
    private static NumericUpDown N(decimal min, decimal max, decimal value, int decimals = 0) => new()
    { Minimum = min, Maximum = max, Value = value, DecimalPlaces = decimals, ThousandsSeparator = false, Width = 94 };
    /// <summary>
    /// Walks the control tree depth first, yielding each parent before its children.
    /// </summary>
    private static IEnumerable<Control> Descendants(Control parent)
    {
        foreach (Control child in parent.Controls)
        {
            yield return child;
            foreach (Control grand in Descendants(child)) yield return grand;
        }
    }
    /// <summary>
    /// Each tab holds one two-column table (155 px labels, remaining width for inputs) that the
    /// helpers below append rows to.
    /// </summary>
    private TableLayoutPanel Tab(TabControl tabs, string title)
    {
        TabPage page = new(T(title)) { Padding = new(10), AutoScroll = true };
        tabs.TabPages.Add(page);
        TableLayoutPanel table = new() { Dock = DockStyle.Top, AutoSize = true, ColumnCount = 2 };
        table.ColumnStyles.Add(new(SizeType.Absolute, 155)); table.ColumnStyles.Add(new(SizeType.Percent, 100));
        page.Controls.Add(table);
        return table;
    }
    private void Field(TableLayoutPanel table, string label, Control control, int height = 42)
    {
        // RowCount++ returns the old count, so every call appends a new row at the bottom.
        int row = table.RowCount++; table.RowStyles.Add(new(SizeType.Absolute, height));
        table.Controls.Add(new Label { Text = T(label), Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft }, 0, row);
        control.Dock = DockStyle.Fill; control.Margin = new(5, 7, 5, 7); table.Controls.Add(control, 1, row);
        settingsControls[label] = control;
    }
    private void Full(TableLayoutPanel table, Control control, int height)
    {
        // Adds a control spanning both columns; flow panels switch their row to AutoSize so
        // wrapped buttons are not clipped by the fixed height.
        int row = table.RowCount++; table.RowStyles.Add(new(SizeType.Absolute, height)); table.Controls.Add(control, 0, row); table.SetColumnSpan(control, 2); control.Dock = DockStyle.Fill;
        if (control is FlowLayoutPanel flow)
        {
            table.RowStyles[row].SizeType = SizeType.AutoSize;
            flow.AutoSize = true; flow.AutoSizeMode = AutoSizeMode.GrowOnly; flow.Margin = Padding.Empty;
        }
    }
    /// <summary>
    /// Places two inputs side by side at 50% each under one label, e.g. width and height.
    /// </summary>
    private void Pair(TableLayoutPanel table, string label, Control first, Control second)
    {
        TableLayoutPanel inner = new() { Dock = DockStyle.Fill, ColumnCount = 2 };
        inner.ColumnStyles.Add(new(SizeType.Percent, 50)); inner.ColumnStyles.Add(new(SizeType.Percent, 50));
        first.Dock = second.Dock = DockStyle.Fill; inner.Controls.Add(first, 0, 0); inner.Controls.Add(second, 1, 0);
        Field(table, label, inner, 44);
    }
    /// <summary>
    /// Adds a series checkbox and its start/end/step fields, and lets the checkbox enable or
    /// disable those three fields.
    /// </summary>
    private void SeriesFields(TableLayoutPanel table, CheckBox enabled, string name, NumericUpDown first, NumericUpDown last, NumericUpDown increment)
    {
        enabled.Text = T(name); Full(table, enabled, 42);
        Field(table, "Start", first); Field(table, "End", last); Field(table, "Step", increment);
        enabled.CheckedChanged += (_, _) => first.Enabled = last.Enabled = increment.Enabled = enabled.Checked;
    }
    private Button Button(string key, EventHandler handler)
    {
        Button button = new() { Text = T(key), AutoSize = true, AutoSizeMode = AutoSizeMode.GrowOnly, MinimumSize = new(95, 38), FlatStyle = FlatStyle.Flat, Margin = new(5, 2, 3, 2), Padding = new(10, 5, 10, 5) };
        button.Click += handler; return button;
    }
    /// <summary>
    /// Applies the light or dark palette recursively; the preview box keeps its own background, and
    /// editable controls get the field colour instead of the page colour.
    /// </summary>
    private void Theme(Control control)
    {
        Color back = dark ? Color.FromArgb(23, 30, 40) : Color.FromArgb(242, 245, 250), field = dark ? Color.FromArgb(34, 45, 59) : Color.White, ink = dark ? Color.FromArgb(230, 237, 245) : Color.FromArgb(30, 41, 59);
        if (control != picture) control.BackColor = control is TextBoxBase or ComboBox or NumericUpDown or DataGridView ? field : back;
        control.ForeColor = ink;
        if (control is Button button) button.FlatAppearance.BorderColor = dark ? Color.FromArgb(66, 82, 105) : Color.FromArgb(211, 221, 234);
        if (control is DataGridView grid)
        {
            grid.BackgroundColor = field; grid.BorderStyle = BorderStyle.None; grid.EnableHeadersVisualStyles = false;
            grid.ColumnHeadersDefaultCellStyle.BackColor = back; grid.ColumnHeadersDefaultCellStyle.ForeColor = ink;
            grid.DefaultCellStyle.BackColor = field; grid.DefaultCellStyle.ForeColor = ink;
            grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(37,99,235); grid.DefaultCellStyle.SelectionForeColor = Color.White;
            grid.RowTemplate.Height = 30;
        }
        foreach (Control child in control.Controls) Theme(child);
    }
    private void LoadProfiles()
    {
        loading = true; profiles.Items.Clear();
        LabelOptions defaults = Defaults(kind);
        profiles.Items.Add(new Profile(T("Roll6030"), defaults));
        LabelOptions roll = Defaults(kind); roll.Width = 50; roll.Height = 25; roll.FontSize = 7;
        profiles.Items.Add(new Profile(T("Roll5025"), roll));
        LabelOptions core = Defaults(kind); core.Width = 100; core.Height = 50;
        profiles.Items.Add(new Profile(T("Roll10050"), core));
        LabelOptions sheet = Defaults(kind); sheet.Roll = false; sheet.Width = 63.5F; sheet.Height = 38.1F;
        profiles.Items.Add(new Profile(T("SheetA4"), sheet));
        // Only sample labels get the extra preset whose code adds the end depth in centimetres.
        if (kind == LabelSourceKind.Samples)
        {
            LabelOptions legacy = Defaults(kind); legacy.CodeTemplate = "{Sondeo}{HastaCm:00000}{Tipo}{Repeticion}";
            profiles.Items.Add(new Profile(T("LegacySample"), legacy));
        }
        foreach (LabelOptions remembered in saved.Where(p => !p.Name.StartsWith("@last-")))
            profiles.Items.Add(new Profile(remembered.Name, remembered));
        profiles.SelectedIndex = 0; loading = false;
    }

    /// <summary>
    /// Snapshots every control into a new options object; decimals are cast to int or float and the
    /// font falls back to Arial when nothing is selected.
    /// </summary>
    private LabelOptions Read() => new()
    {
        Symbol = (LabelSymbol)symbols.SelectedItem!, CodeTemplate = code.Text, TextTemplate = caption.Text, Prefix = prefix.Text,
        Suffix = suffix.Text, SampleType = type.Text, RepeatCode = repeat.Text,
        Series = series.Checked, Start = (int)start.Value, End = (int)end.Value, Step = (int)step.Value,
        Series2 = series2.Checked, Start2 = (int)start2.Value, End2 = (int)end2.Value, Step2 = (int)step2.Value,
        Copies = (int)copies.Value, CompleteSets = sets.Checked, Roll = roll.Checked,
        Width = (float)width.Value, Height = (float)height.Value, PageWidth = (float)pageWidth.Value, PageHeight = (float)pageHeight.Value,
        Margin = (float)margin.Value, GapX = (float)gapX.Value, GapY = (float)gapY.Value, Padding = (float)padding.Value,
        CodeWidth = (float)codeWidth.Value, CodeHeight = (float)codeHeight.Value, OffsetX = (float)offsetX.Value, OffsetY = (float)offsetY.Value,
        Skip = (int)skip.Value, FontFamily = Convert.ToString(font.SelectedItem) ?? "Arial", FontSize = (float)fontSize.Value,
        Bold = bold.Checked, ShowText = showText.Checked,
        TextAbove = above.Checked, Footer = footerText.Text, Date = date.Checked, Dpi = (int)dpi.Value
    };

    /// <summary>
    /// Writes options into the controls with loading raised, so no individual change is processed,
    /// and then runs Changed once in finally even if a step throws.
    /// </summary>
    private void Apply(LabelOptions options)
    {
        loading = true;
        try
        {
            symbols.SelectedItem = options.Symbol; code.Text = options.CodeTemplate; caption.Text = options.TextTemplate;
            prefix.Text = options.Prefix; suffix.Text = options.Suffix; type.Text = options.SampleType; repeat.Text = options.RepeatCode;
            series.Checked = options.Series; series2.Checked = options.Series2; sets.Checked = options.CompleteSets; roll.Checked = options.Roll;
            showText.Checked = options.ShowText; above.Checked = options.TextAbove; bold.Checked = options.Bold; date.Checked = options.Date;
            footerText.Text = options.Footer; font.SelectedItem = options.FontFamily;
            // Stored values are clamped to each spinner's range before assignment, because setting
            // a NumericUpDown outside it throws; e.g. a stored Dpi of 2400 becomes 1200 and a
            // Width of 5 becomes 10.
            foreach ((NumericUpDown control, int value) in new[] { (start, options.Start), (end, options.End), (step, options.Step), (start2, options.Start2), (end2, options.End2),
                (step2, options.Step2), (copies, options.Copies), (skip, options.Skip), (dpi, options.Dpi) })
                control.Value = Math.Clamp(value, (int)control.Minimum, (int)control.Maximum);
            foreach ((NumericUpDown control, float value) in new[] { (width, options.Width), (height, options.Height), (codeWidth, options.CodeWidth), (codeHeight, options.CodeHeight),
                (pageWidth, options.PageWidth), (pageHeight, options.PageHeight), (margin, options.Margin), (gapX, options.GapX), (gapY, options.GapY), (padding, options.Padding),
                (offsetX, options.OffsetX), (offsetY, options.OffsetY), (fontSize, options.FontSize) })
                control.Value = Math.Clamp((decimal)value, control.Minimum, control.Maximum);
        }
        finally { loading = false; Changed(); }
    }

    /// <summary>
    /// Central reaction to any setting edit: series fields follow their checkboxes, roll mode
    /// disables the page-grid fields and forces Skip to 0, and the preview is rescheduled through
    /// the debounce timer.
    /// </summary>
    private void Changed()
    {
        if (loading) return;
        job = null;
        start.Enabled = end.Enabled = step.Enabled = series.Checked;
        start2.Enabled = end2.Enabled = step2.Enabled = series2.Checked;
        gapY.Enabled = skip.Enabled = !roll.Checked;
        gapX.Enabled = pageWidth.Enabled = pageHeight.Enabled = margin.Enabled = !roll.Checked;
        if (roll.Checked && skip.Value != 0) skip.Value = 0;
        debounce.Stop(); debounce.Start();
    }

    /// <summary>
    /// While work runs the button reads Cancel, so a click cancels instead of closing.
    /// </summary>
    private void CloseDialog()
    {
        if (busy)
        {
            workCancellation?.Cancel();
            status.Text = T("Canceling");
            return;
        }
        Close();
    }

    /// <summary>
    /// Non-blank Texto values of rows that are not deleted, in table order; blank or null rows are
    /// left out.
    /// </summary>
    private string[] FreeValues() => [..sourceTable.Rows.Cast<DataRow>()
        .Where(r => r.RowState != DataRowState.Deleted && !r.IsNull("Texto"))
        .Select(r => Convert.ToString(r["Texto"]) ?? "")
        .Where(v => !string.IsNullOrWhiteSpace(v))];

    /// <summary>
    /// Free mode only: the grid accepts new and deleted rows, paste comes from a button, Ctrl+V or
    /// the context menu, and the free box and table are kept in step.
    /// </summary>
    private void ConfigureFreeData(TabPage tab)
    {
        sources.AllowUserToAddRows = sources.AllowUserToDeleteRows = true;
        FlowLayoutPanel top = new() { Dock = DockStyle.Top, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowOnly, Padding = new(0, 0, 0, 8) };
        top.Controls.Add(Button("PasteData", (_, _) => PasteClipboard()));
        top.Controls.Add(new Label { Text = T("PasteHelp"), AutoSize = true, MaximumSize = new(440, 0), Margin = new(6, 6, 0, 4) });
        tab.Controls.Add(top);
        sources.KeyDown += PasteKey;
        // Removing before adding keeps a reused editing control from getting the handler twice.
        sources.EditingControlShowing += (_, e) => { e.Control.KeyDown -= PasteKey; e.Control.KeyDown += PasteKey; };
        ContextMenuStrip sourceMenu = new() { ShowImageMargin = false };
        sourceMenu.Items.Add(T("PasteData"), null, (_, _) => PasteClipboard());
        sources.ContextMenuStrip = sourceMenu;
        Disposed += (_, _) => sourceMenu.Dispose();
        // Typing in the free box replaces the table with the parsed lines; a parse error stops the
        // pending render and disables printing until the text parses again.
        free.TextChanged += (_, _) =>
        {
            if (synchronizingFree) return;
            try { ReplaceFreeData(LabelClipboard.Parse(free.Text), false); Changed(); }
            catch (Exception exception)
            {
                debounce.Stop(); job = null; print.Enabled = printPreview.Enabled = false;
                status.Text = T(exception.Message);
            }
        };
        // Grid edits flow back into the free box through FreeDataChanged.
        sourceTable.RowChanged += (_, _) => FreeDataChanged();
        sourceTable.RowDeleted += (_, _) => FreeDataChanged();
    }

    /// <summary>
    /// Only Muestra and Texto are editable; free mode shows just Texto, drill holes show Sondeo and
    /// Texto, and samples show every column, with doubles formatted to two decimals.
    /// </summary>
    private void OnSourceColumnsBound()
    {
        foreach (DataGridViewColumn column in sources.Columns)
        {
            column.ReadOnly = column.Name != "Muestra" && column.Name != "Texto";
            column.Visible = kind == LabelSourceKind.Free ? column.Name == "Texto" :
                kind == LabelSourceKind.Drillholes ? column.Name is "Sondeo" or "Texto" : true;
            column.HeaderText = T("Column." + column.Name);
            if (column.ValueType == typeof(double)) column.DefaultCellStyle.Format = "0.00";
        }
    }

    /// <summary>
    /// Ctrl+V is taken over so a multi-line paste fills many rows instead of one cell.
    /// </summary>
    private void PasteKey(object? sender, KeyEventArgs e)
    {
        if (e.Control && e.KeyCode == Keys.V) { e.Handled = true; e.SuppressKeyPress = true; PasteClipboard(); }
    }

    /// <summary>
    /// Rebuilds the table from values under synchronizingFree, so the row events do not rewrite the
    /// free box mid-load; with updateText the free box is then reformatted from the new table.
    /// </summary>
    private void ReplaceFreeData(IEnumerable<string> values, bool updateText = true)
    {
        synchronizingFree = true; sources.SuspendLayout(); sourceTable.BeginLoadData();
        try
        {
            sourceTable.Clear();
            foreach (string value in values) sourceTable.Rows.Add("", DBNull.Value, DBNull.Value, "", value);
            if (updateText) free.Text = LabelClipboard.Format(FreeValues());
        }
        finally
        {
            sourceTable.EndLoadData(); sources.ResumeLayout(); synchronizingFree = false;
        }
    }

    /// <summary>
    /// Mirrors grid edits into the free box; the flag stops the box's TextChanged handler from
    /// parsing the text straight back into the table.
    /// </summary>
    private void FreeDataChanged()
    {
        if (synchronizingFree) return;
        synchronizingFree = true;
        try { free.Text = LabelClipboard.Format(FreeValues()); }
        finally { synchronizingFree = false; }
        Changed();
    }

    /// <summary>
    /// Clipboard or parse errors are shown as status text rather than thrown.
    /// </summary>
    private void PasteClipboard()
    {
        try
        {
            if (!Clipboard.ContainsText()) { status.Text = T("ClipboardEmpty"); return; }
            PasteData(Clipboard.GetText());
        }
        catch (Exception exception) { status.Text = T("Failed", T(exception.Message)); }
    }

    /// <summary>
    /// Pastes parsed values starting at the current row, overwriting and then appending.
    /// </summary>
    private void PasteData(string text)
    {
        string[] values = LabelClipboard.Parse(text);
        if (values.Length == 0) { status.Text = T("ClipboardEmpty"); return; }
        // No current row starts at 0, the blank new-row line appends after the existing values,
        // and any other row starts at its index.
        int offset = sources.CurrentRow is null ? 0 : sources.CurrentRow.IsNewRow ? FreeValues().Length : sources.CurrentRow.Index;
        // Commits a pending cell edit first so FreeValues sees it.
        sources.EndEdit(); BindingContext[sourceTable].EndCurrentEdit();
        var combined = FreeValues().ToList();
        offset = Math.Clamp(offset, 0, combined.Count);
        // Caps the resulting list at one million values; the message is a text key that the
        // caller's catch passes through T.
        if (Math.Max(combined.Count, offset + values.Length) > 1_000_000) throw new ArgumentException("TooManyLabels");
        // E.g. 5 values, offset 3 and 4 pasted values: indexes 3 and 4 are overwritten and two are
        // appended, giving 7.
        for (int i = 0; i < values.Length; i++)
        {
            if (offset + i < combined.Count) combined[offset + i] = values[i];
            else combined.Add(values[i]);
        }
        ReplaceFreeData(combined);
        if (offset < sources.Rows.Count) sources.CurrentCell = sources.Rows[offset].Cells["Texto"];
        Changed();
        status.Text = T("Pasted", values.Length);
    }

    /// <summary>
    /// Commits pending grid edits, turns the table into label sources and pairs them with the
    /// current options.
    /// </summary>
    private LabelJob Build()
    {
        sources.EndEdit(); if (sources.DataSource is not null) BindingContext[sourceTable].EndCurrentEdit();
        LabelSource[] rows = kind == LabelSourceKind.Free ? FreeValues().Select(value => new LabelSource("", null, null, "", value)).ToArray() :
            sourceTable.Rows.Cast<DataRow>().Select(r => new LabelSource(Convert.ToString(r["Sondeo"]) ?? "",
                r.IsNull("Desde") ? null : Convert.ToDouble(r["Desde"]), r.IsNull("Hasta") ? null : Convert.ToDouble(r["Hasta"]),
                Convert.ToString(r["Muestra"]) ?? "", Convert.ToString(r["Texto"]) ?? "")).ToArray();
        // An empty free list still yields one blank label so the preview and pagination have
        // something to lay out.
        if (rows.Length == 0 && kind == LabelSourceKind.Free) rows = [new LabelSource("", null, null, "", "")];
        return new(rows, Read());
    }

    /// <summary>
    /// Skipped while controls are being set or while work owns the form.
    /// </summary>
    private void RenderPreview()
    {
        if (loading || busy) return;
        try
        {
            job = Build();
            LabelPagination pagination = new(job.Options, job.Count);
            // loading is raised around the page bound change so page.ValueChanged does not start a
            // nested render; a page past the new last page is pulled back to it.
            loading = true; page.Maximum = pagination.Pages; if (page.Value > page.Maximum) page.Value = page.Maximum; loading = false;
            // The preview resolution is clamped to 100–300 dpi; e.g. 203 is kept and 600 drawn at
            // 300, so high settings stay quick to preview.
            Bitmap view = LabelRenderer.Page(job, (int)page.Value - 1, Math.Clamp(job.Options.Dpi, 100, 300), default, true);
            // The new image is assigned before the old one is disposed, so the picture box never
            // paints a disposed bitmap.
            Image? old = picture.Image; picture.Image = view; old?.Dispose();
            summary.Text = T("PageCount", pagination.Pages, job.Count);
            status.Text = T("Summary", job.Count, pagination.Columns, pagination.Rows);
            print.Enabled = printPreview.Enabled = true;
        }
        catch (Exception exception)
        {
            // Any failure clears the cached job and image and disables printing; the exception
            // message is looked up as a text key.
            loading = false; job = null;
            Image? old = picture.Image; picture.Image = null; old?.Dispose();
            print.Enabled = printPreview.Enabled = false; status.Text = T(exception.Message);
        }
    }

    /// <summary>
    /// Controls that take input; Work disables only the outermost of these, since inner parts
    /// follow their parent's Enabled state.
    /// </summary>
    private static bool IsInput(Control c) => c is System.Windows.Forms.Button or TextBoxBase or ComboBox or NumericUpDown or CheckBox or DataGridView;
    private static IEnumerable<Control> Parents(Control c)
    {
        for (Control? parent = c.Parent; parent is not null; parent = parent.Parent) yield return parent;
    }

    /// <summary>
    /// Runs one long operation at a time: a second call while busy returns at once. Inputs are
    /// disabled with their earlier Enabled state recorded and restored in finally, the close button
    /// becomes Cancel, and cancellation and errors end up as status text.
    /// </summary>
    private async Task Work(Func<Task> action)
    {
        if (busy) return;
        debounce.Stop(); busy = true; UseWaitCursor = true; workCancellation = new CancellationTokenSource();
        // Recording each control's own Enabled value keeps fields that were already disabled, such
        // as inactive series fields, disabled after restoring.
        var controls = Descendants(this).Where(c => c != closeButton && IsInput(c) && !Parents(c).Any(IsInput)).ToDictionary(c => c, c => c.Enabled);
        foreach (Control control in controls.Keys) control.Enabled = false;
        closeButton.Text = T("Cancel");
        try { await action(); }
        catch (OperationCanceledException) { status.Text = T("Canceled"); }
        catch (Exception exception) { status.Text = T("Failed", T(exception.Message)); }
        finally
        {
            busy = false; workCancellation.Dispose(); workCancellation = null;
            // Restoring is skipped if the form was disposed during the await; a close requested
            // meanwhile is carried out now.
            if (!IsDisposed)
            {
                foreach (var pair in controls) if (!pair.Key.IsDisposed) pair.Key.Enabled = pair.Value;
                closeButton.Text = T("Close");
                UseWaitCursor = false;
                if (closeRequested) Close();
            }
        }
    }

    /// <summary>
    /// Validates the job on a worker thread before any dialog opens; the preview path checks only
    /// the first 10 labels.
    /// </summary>
    private async Task Print(bool preview)
    {
        await Work(async () =>
        {
            LabelJob printJob = Build();
            if (preview)
            {
                await Task.Run(() =>
                {
                    LabelJob first = printJob.Preview(10);
                    LabelRenderer.Validate(first, null, workCancellation!.Token);
                });
                using LabelPrintPreviewDialog dialog = new(printJob, dark); dialog.ShowDialog(this);
            }
            else
            {
                await Task.Run(() => LabelRenderer.Validate(printJob, null, workCancellation!.Token));
                using LabelPrintDocument document = new(printJob);
                LabelPagination initial = new(printJob.Options, printJob.Count);
                // Lets the printer dialog offer page ranges from 1 to the page count computed for
                // the current options.
                document.PrinterSettings.MinimumPage = 1; document.PrinterSettings.MaximumPage = initial.Pages;
                document.PrinterSettings.FromPage = 1; document.PrinterSettings.ToPage = initial.Pages;
                using PrintDialog dialog = new() { Document = document, UseEXDialog = true,
                    AllowSomePages = true, AllowPrintToFile = true };
                // Cancelling the printer dialog ends the work without a status message.
                if (dialog.ShowDialog(this) != DialogResult.OK) return;
                document.ApplyPaper();
                document.ValidatePrinter();
                int printerDpi = document.DefaultPageSettings.PrinterResolution.X;
                // Printers can report a resolution below 72, including negative values for preset
                // quality levels, so the job's own dpi is used then.
                if (printerDpi < 72) printerDpi = printJob.Options.Dpi;
                // Validates again at the chosen printer's resolution before sending.
                await Task.Run(() => LabelRenderer.Validate(printJob, printerDpi, workCancellation!.Token));
                document.Print();
                status.Text = document.WasCancelled ? T("PrintCanceled") : T("Sent", document.PreparedLabels);
            }
        });
    }

    /// <summary>
    /// Exports the page selected in the preview at the full job dpi, rendered on a worker thread
    /// that the Cancel button can stop.
    /// </summary>
    private async Task SavePng()
    {
        await Work(async () =>
        {
            LabelJob export = Build();
            using SaveFileDialog dialog = new() { Filter = "PNG (*.png)|*.png", FileName = "RecMin-etiquetas.png" };
            if (dialog.ShowDialog(this) != DialogResult.OK) return;
            using Bitmap image = await Task.Run(() => LabelRenderer.Page(export, (int)page.Value - 1, export.Options.Dpi, workCancellation!.Token, false));
            image.Save(dialog.FileName, System.Drawing.Imaging.ImageFormat.Png);
            status.Text = T("PngSaved");
        });
    }

    private void CopyImage()
    {
        try
        {
            LabelJob current = Build();
            LabelPagination pagination = new(current.Options, current.Count);
            // Copies only the first label in the current page's slots, rendered on its own at the
            // job dpi.
            int source = pagination.Slots((int)page.Value - 1, current.Count).First().Index;
            // The clipboard keeps the image itself (Mono hands it over only when it is pasted), so it is not disposed here.
            Bitmap image = LabelRenderer.Render(current[source], current.Options, current.Options.Dpi);
            Clipboard.SetImage(image); status.Text = T("Copied");
        }
        catch (Exception exception) { status.Text = T("Failed", T(exception.Message)); }
    }

    private void SaveProfile()
    {
        try
        {
            Form escape = new();
            escape.Text = T("SaveProfile");
            escape.ClientSize = new(430, 140);
            escape.StartPosition = FormStartPosition.CenterParent;
            escape.ShowInTaskbar = false;
            escape.Font = Font;
            escape.Padding = new(14);
            using Form dialog = escape;
            DialogLayout.Begin(dialog);
            TextBox name = new() { Dock = DockStyle.Top, PlaceholderText = T("ProfileName") };
            Button save = new() { Text = T("Save"), DialogResult = DialogResult.OK, Dock = DockStyle.Bottom, Height = 36 };
            dialog.Controls.Add(name); dialog.Controls.Add(save); dialog.AcceptButton = save;
            Theme(dialog);
            if (dialog.ShowDialog(this) != DialogResult.OK) return;
            string profile = name.Text.Trim();
            if (profile.Length == 0 || profile.StartsWith("@last-")) throw new ArgumentException("ProfileNameRequired");
            if (saved.Any(p => p.Name.Equals(profile, StringComparison.OrdinalIgnoreCase)) &&
                MessageBox.Show(this, T("ReplaceProfile"), T("SaveProfile"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) != DialogResult.Yes)
                return;
            // The pagination object is built and dropped here so any exception its constructor
            // throws for these options aborts the save through the catch.
            LabelOptions options = Read(); new LabelPagination(options, 1); options.Name = profile;
            List<LabelOptions> profileList = [..saved.Where(p => !p.Name.Equals(profile, StringComparison.OrdinalIgnoreCase)), options];
            // If the stored file could not be read at startup, a timestamped copy is kept before
            // it is overwritten.
            if (!profilesReadable && File.Exists(LabelProfiles.FilePath)) File.Copy(LabelProfiles.FilePath,
                LabelProfiles.FilePath + ".backup-" + DateTime.UtcNow.Ticks);
            LabelProfiles.Save(profileList); profilesReadable = true;
            saved.Clear(); saved.AddRange(profileList);
            // Picks the last entry with that caption, so a user profile wins over a built-in
            // preset that has the same name.
            LoadProfiles(); profiles.SelectedItem = profiles.Items.Cast<Profile>().LastOrDefault(p => p.Caption == profile);
            status.Text = T("ProfileSaved");
        }
        catch (Exception exception) { status.Text = T("Failed", T(exception.Message)); }
    }
    /// <summary>
    /// ComboBox entry; ToString supplies the text shown in the list.
    /// </summary>
    private sealed record Profile(string Caption, LabelOptions Options)
    {
        public override string ToString() => Caption;
    }
    /// <summary>
    /// Wraps a native handle so it can own the modal dialog in ShowFree.
    /// </summary>
    private sealed record WindowOwner(IntPtr Handle) : IWin32Window;
}
