/*
 * Lets the user edit a block table's field layout, grid geometry and role fields in place, or
 * clone the table's empty structure to a new Access file or server database, and then runs the
 * chosen operation. The constructor builds the layout and wires events, and every input change
 * flows into ValidatePlan. ValidatePlan builds a plan from the grid rows, geometry boxes and role
 * combos plus a destination, and checks both. RefreshRows and RefreshRoles rebuild per-row
 * editability and the role choices, using the shared changing flag to block reentry. ApplyAsync
 * confirms a summary, runs the manager call off the UI thread and exposes the outcome through
 * Result.
 */
namespace RMFreeForms;

using System.ComponentModel;
using MelviLor;
using RMFreeCore.Common;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Localization;
using RMFreeCore.Models;
using RMFreeCore.IO.Xml;
using System.Globalization;
using System.Text.RegularExpressions;

public sealed class BlockTableEditorDialog : Form
{
    /// <summary>
    /// Looks up localized text in the "BlockTableEditor" section; Error relies on it to turn
    /// exception message keys into user text.
    /// </summary>
    public static string T(string key, params object[] args) => LocalizationService.T("BlockTableEditor", key, args);
    private readonly BlockTableSnapshot snapshot;
    /// <summary>
    /// True when the dialog clones the table's empty structure to a new destination, false when it
    /// alters the source table in place; it drives which controls are editable throughout.
    /// </summary>
    private readonly bool cloning;
    private readonly BlockTableManager manager;
    /// <summary>
    /// Editable field rows bound to the grid; new rows have a null OriginalName, which RefreshRows
    /// and ApplyAsync use to tell added fields from existing ones.
    /// </summary>
    private readonly BindingList<BlockTableField> fields;
    private readonly DataGridView grid = new() { Dock = DockStyle.Fill, AutoGenerateColumns = false, AllowUserToAddRows = false, AllowUserToDeleteRows = false, RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill };
    private readonly ComboBox format = new() { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill }, connections = new() { DropDownStyle = ComboBoxStyle.DropDownList, DisplayMember = nameof(ConnectionInfo.Nombre), Dock = DockStyle.Fill };
    private readonly TextBox table = new() { Dock = DockStyle.Fill }, database = new() { Dock = DockStyle.Fill }, file = new() { Dock = DockStyle.Fill };
    /// <summary>
    /// Six geometry boxes in the order OriginX, OriginY, OriginZ, SizeX, SizeY, SizeZ; Plan reads
    /// them back by the same indexes.
    /// </summary>
    private readonly TextBox[] geometry = Enumerable.Range(0, 6).Select(_ => new TextBox { Dock = DockStyle.Fill }).ToArray();
    private readonly ComboBox weight = new() { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill }, lithology = new() { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill }, factor = new() { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill };
    private readonly CheckBox complex = new() { Checked = true, AutoSize = true };
    private readonly Label status = new() { Dock = DockStyle.Fill, AutoEllipsis = true };
    private readonly Button save = new() { AutoSize = true }, close = new() { AutoSize = true };
    private readonly TableLayoutPanel content = new() { Dock = DockStyle.Fill, ColumnCount = 1, RowCount = 5 };
    private readonly Panel serverPanel = new() { Dock = DockStyle.Fill }, filePanel = new() { Dock = DockStyle.Fill };
    /// <summary>
    /// changing suppresses event handlers while rows or combos are being updated in code; busy is
    /// true while an apply runs and blocks validation and closing.
    /// </summary>
    private bool changing, busy;
    private string directory;
    /// <summary>
    /// Last path generated by UpdateFile, used to tell an auto-filled file path from one the user
    /// typed or browsed.
    /// </summary>
    private string autoFile = "";
    /// <summary>
    /// Saved connections, possibly extended with the source table's own connection, filtered by
    /// format in FormatChanged.
    /// </summary>
    private readonly List<ConnectionInfo> saved;
    /// <summary>
    /// Set only after a successful apply: the cloned destination, or the unchanged source when
    /// editing in place.
    /// </summary>
    public DbBlkInfo? Result { get; private set; }
    public BlockTableEditorDialog(BlockTableSnapshot source, bool clone, bool dark, BlockTableManager? manager = null, string? defaultDirectory = null)
    {
        snapshot = source;
        cloning = clone;
        this.manager = manager ?? new();
        fields = new(BlockTableDefinition.Fields(source));
        // Prefers the source's own directory, then the caller's default, then the user's Documents
        // folder; only the first one that exists is used.
        directory = Directory.Exists(source.Source.Directorio) ? source.Source.Directorio : Directory.Exists(defaultDirectory) ? defaultDirectory! : Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
        saved = ConnectionsXmlReader.LoadConnections(RecMinPaths.AppDataPath);
        AutoScaleMode = AutoScaleMode.None;
        Font = new("Segoe UI", 9.5F);
        Text = T(clone ? "CloneTitle" : "EditTitle");
        Size = new(1100, 780);
        MinimumSize = new(900, 650);
        StartPosition = FormStartPosition.CenterParent;
        ShowInTaskbar = false;
        MaximizeBox = false;
        TableLayoutPanel root = new() { Dock = DockStyle.Fill, Padding = new(12), ColumnCount = 1, RowCount = 2 };
        root.RowStyles.Add(new(SizeType.Percent, 100));
        root.RowStyles.Add(new(SizeType.Absolute, 44));
        root.Controls.Add(content, 0, 0);
        // Content rows: connection area 150, geometry 84, roles 56, grid taking the remaining
        // space, action bar 38; a 0 entry marks the percent row.
        foreach (int height in new[] { 150, 84, 56, 0, 38 })
            content.RowStyles.Add(new(height == 0 ? SizeType.Percent : SizeType.Absolute, height == 0 ? 100 : height));
        TableLayoutPanel conn = new() { Dock = DockStyle.Fill, ColumnCount = 4, RowCount = 3 };
        conn.ColumnStyles.Add(new(SizeType.Absolute, 100));
        conn.ColumnStyles.Add(new(SizeType.Percent, 50));
        conn.ColumnStyles.Add(new(SizeType.Absolute, 100));
        conn.ColumnStyles.Add(new(SizeType.Percent, 50));
        conn.RowStyles.Add(new(SizeType.Absolute, 32));
        conn.RowStyles.Add(new(SizeType.Absolute, 36));
        conn.RowStyles.Add(new(SizeType.Percent, 100));
        Add(conn, 0, 0, "Format", format);
        Add(conn, 2, 0, "Table", table);
        foreach (FormatChoice item in new FormatChoice[] { new(BlockDatabaseType.MDB, "Access MDB"), new(BlockDatabaseType.MDBFREE, "Access MDBFREE"), new(BlockDatabaseType.PostgreSql, "PostgreSQL"), new(BlockDatabaseType.MariaDb, "MariaDB"), new(BlockDatabaseType.MySql, "MySQL") }) format.Items.Add(item);
        TableLayoutPanel sv = new() { Dock = DockStyle.Fill, ColumnCount = 4 };
        sv.ColumnStyles.Add(new(SizeType.Absolute, 100));
        sv.ColumnStyles.Add(new(SizeType.Percent, 50));
        sv.ColumnStyles.Add(new(SizeType.Absolute, 100));
        sv.ColumnStyles.Add(new(SizeType.Percent, 50));
        Add(sv, 0, 0, "Connection", connections); Add(sv, 2, 0, "Database", database);
        serverPanel.Controls.Add(sv);
        TableLayoutPanel file = new() { Dock = DockStyle.Fill, ColumnCount = 3 };
        file.ColumnStyles.Add(new(SizeType.Absolute, 100));
        file.ColumnStyles.Add(new(SizeType.Percent, 100));
        file.ColumnStyles.Add(new(SizeType.Absolute, 90));
        Add(file, 0, 0, "File", this.file);
        // Browsing is enabled only when cloning, because an in-place edit keeps the source file.
        Button browse = new() { Text = T("Browse"), Dock = DockStyle.Fill, Enabled = clone };
        file.Controls.Add(browse, 2, 0);
        browse.Click += (_, _) => Browse();
        filePanel.Controls.Add(file);
        Panel storage = new() { Dock = DockStyle.Fill }; storage.Controls.Add(serverPanel); storage.Controls.Add(filePanel);
        conn.Controls.Add(storage, 0, 1); conn.SetColumnSpan(storage, 4);
        Label hint = new() { Text = T(clone ? "CloneHint" : "EditHint", source.Rows), Dock = DockStyle.Fill, Padding = new(0, 6, 0, 0) };
        conn.Controls.Add(hint, 0, 2); conn.SetColumnSpan(hint, 4);
        content.Controls.Add(conn, 0, 0);
        TableLayoutPanel geo = new() { Dock = DockStyle.Fill, ColumnCount = 6, RowCount = 2 };
        for (int i = 0; i < 6; i++) geo.ColumnStyles.Add(new(SizeType.Percent, 16.666666F));
        float[] values = [source.Metadata.OrigenX, source.Metadata.OrigenY, source.Metadata.OrigenZ, source.Metadata.SizeX, source.Metadata.SizeY, source.Metadata.SizeZ];
        string[] names = ["OriginX", "OriginY", "OriginZ", "SizeX", "SizeY", "SizeZ"];
        // Geometry can be changed when cloning, or when editing a table with no rows; with
        // existing rows it is read-only since the blocks already sit on that grid.
        for (int i = 0; i < 6; i++) { geo.Controls.Add(new Label { Text = T(names[i]), Dock = DockStyle.Fill }, i, 0); geometry[i].Text = values[i].ToString("G9", CultureInfo.CurrentCulture); geometry[i].ReadOnly = !clone && source.Rows > 0; geo.Controls.Add(geometry[i], i, 1); geometry[i].TextChanged += (_, _) => ValidatePlan(); }
        content.Controls.Add(geo, 0, 1);
        TableLayoutPanel roles = new() { Dock = DockStyle.Fill, ColumnCount = 6, RowCount = 1 };
        for (int i = 0; i < 3; i++) { roles.ColumnStyles.Add(new(SizeType.Absolute, 90)); roles.ColumnStyles.Add(new(SizeType.Percent, 33.333332F)); }
        Add(roles, 0, 0, "Weight", weight); Add(roles, 2, 0, "Lithology", lithology); Add(roles, 4, 0, "Factor", factor);
        content.Controls.Add(roles, 0, 2);
        grid.Columns.Add(new DataGridViewTextBoxColumn { Name = "Name", DataPropertyName = "Name", HeaderText = T("Field"), FillWeight = 135 });
        grid.Columns.Add(new DataGridViewTextBoxColumn { Name = "Current", HeaderText = T("CurrentType"), ReadOnly = true, FillWeight = 115 });
        DataGridViewComboBoxColumn type = new() { Name = "Type", DataPropertyName = "Type", HeaderText = T("NewType"), DisplayMember = nameof(Choice.Name), ValueMember = nameof(Choice.Key), DataSource = new[] { "Keep", "Int16", "Int32", "Int64", "Single", "Double", "Decimal", "Text", "Boolean", "DateTime", "Guid", "Binary" }.Select(k => new Choice(k, T("Type" + k))).ToArray(), FillWeight = 120 };
        grid.Columns.Add(type);
        foreach (string n in new[] { "Length", "Precision", "Scale" }) grid.Columns.Add(new DataGridViewTextBoxColumn { Name = n, DataPropertyName = n, HeaderText = T(n), FillWeight = 60 });
        grid.Columns.Add(new DataGridViewCheckBoxColumn { Name = "Indexed", DataPropertyName = "Indexed", HeaderText = T("Index"), FillWeight = 55 });
        grid.Columns.Add(new DataGridViewCheckBoxColumn { Name = "Delete", DataPropertyName = "Delete", HeaderText = T("DeleteField"), FillWeight = 55 });
        grid.Columns.Add(new DataGridViewTextBoxColumn { Name = "Info", HeaderText = T("Info"), ReadOnly = true, FillWeight = 190 });
        grid.DataSource = fields;
        content.Controls.Add(grid, 0, 3);
        FlowLayoutPanel actions = new() { Dock = DockStyle.Fill };
        // Picks the first unused name of the form field1, field2, …; with field1 and field2
        // already present the new row is field3 with type Double, and it becomes the current cell.
        Button add = new() { Text = T("AddField"), AutoSize = true }; add.Click += (_, _) => { string name = "field"; int n = 1; while (fields.Any(f => f.Name == name + n)) n++; fields.Add(new() { Name = name + n, Type = "Double" }); grid.CurrentCell = grid.Rows[^1].Cells["Name"]; RefreshRows(); };
        actions.Controls.Add(add);
        // KeepIndexes is shown only when cloning; its state is passed into the plan, and toggling
        // it refreshes rows and revalidates.
        complex.Text = T("KeepIndexes"); complex.Visible = clone; complex.CheckedChanged += (_, _) => { RefreshRows(); ValidatePlan(); };
        actions.Controls.Add(complex);
        content.Controls.Add(actions, 0, 4);
        TableLayoutPanel bottom = new() { Dock = DockStyle.Fill, ColumnCount = 3 };
        bottom.ColumnStyles.Add(new(SizeType.Percent, 100)); bottom.ColumnStyles.Add(new(SizeType.AutoSize)); bottom.ColumnStyles.Add(new(SizeType.AutoSize));
        bottom.Controls.Add(status, 0, 0); save.Text = T(clone ? "Clone" : "Apply"); close.Text = T("Cancel");
        bottom.Controls.Add(save, 1, 0); bottom.Controls.Add(close, 2, 0);
        root.Controls.Add(bottom, 0, 1); Controls.Add(root);
        // Single requires exactly one format choice matching the source type, so a source type
        // outside the five listed kinds throws here.
        format.SelectedItem = format.Items.Cast<FormatChoice>().Single(c => c.Kind == source.Source.TipoDb); format.Enabled = clone;
        // A clone gets a suggested new name and an editable box; an in-place edit keeps the source
        // table name read-only.
        table.Text = clone ? SuggestName(source.Source.NombreTablaBlks) : source.Source.NombreTablaBlks; table.ReadOnly = !clone;
        database.Text = source.Source.GeodataDb;
        // Adds the source connection when no saved entry matches its host, port, user and type, so
        // FormatChanged can preselect it.
        if (saved.All(c => c.Host != source.Source.Conexion?.Host || c.Port != source.Source.Conexion?.Port || c.User != source.Source.Conexion?.User || c.Tipo != source.Source.Conexion?.Tipo) && source.Source.Conexion is not null) saved.Add(source.Source.Conexion);
        // changing is held true so that setting the role combos raises no validation before the
        // layout is complete.
        changing = true; RefreshRoles(source.Metadata.FieldWeight, source.Metadata.FieldLithology, source.Metadata.FieldFactorVolume); changing = false;
        format.SelectedIndexChanged += (_, _) => FormatChanged(); table.TextChanged += (_, _) => { UpdateFile(); ValidatePlan(); }; database.TextChanged += (_, _) => ValidatePlan(); this.file.TextChanged += (_, _) => ValidatePlan(); connections.SelectedIndexChanged += (_, _) => ValidatePlan();
        foreach (ComboBox combo in new[] { weight, lithology, factor }) combo.SelectedIndexChanged += (_, _) => ValidatePlan();
        // Commits each cell edit at once so checkbox and combo changes raise CellValueChanged
        // right away instead of waiting for the cell to lose focus.
        grid.CurrentCellDirtyStateChanged += (_, _) => { if (grid.IsCurrentCellDirty) grid.CommitEdit(DataGridViewDataErrorContexts.Commit); };
        // Edits in the grid can change which fields are numeric or deleted, so roles are rebuilt
        // while keeping the current selections where still valid.
        grid.CellValueChanged += (_, _) => { if (!changing) { RefreshRows(); RefreshRoles(Selected(weight), Selected(lithology), Selected(factor)); ValidatePlan(); } };
        // Swallows the grid's binding error, such as text typed into a numeric cell, and disables
        // saving until a later validation succeeds.
        grid.DataError += (_, e) => { e.ThrowException = false; status.Text = T("InvalidInput"); save.Enabled = false; };
        grid.DataBindingComplete += (_, _) => RefreshRows();
        save.Click += async (_, _) => await ApplyAsync();
        close.Click += (_, _) => Close();
        // Closing is refused while an operation is running.
        FormClosing += (_, e) => { if (busy) e.Cancel = true; };
        FormatChanged(); RefreshRows(); WinFormsThemeHelper.ApplyTheme(this, dark); ValidatePlan(); RecMinDpiLayout.Complete(this);
        var available = Screen.FromControl(this).WorkingArea;
        grid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True;
        foreach (DataGridViewColumn grc in grid.Columns)
        {
            // Headers wrap, so each column must be at least as wide as its longest single header
            // word plus padding, and never narrower than 55 scaled pixels.
            grc.MinimumWidth = Math.Max(RecMinDpiLayout.Pixels(this, 55), grc.HeaderText.Split(' ', StringSplitOptions.RemoveEmptyEntries).Max(word => TextRenderer.MeasureText(word, grid.Font).Width) + RecMinDpiLayout.Pixels(this, 12));
        }
        // Minimum and initial size are scaled for DPI but clamped to the screen's working area
        // less 24 pixels, so the dialog fits small screens.
        MinimumSize = new(Math.Min(RecMinDpiLayout.Pixels(this, 900), available.Width - 24), Math.Min(RecMinDpiLayout.Pixels(this, 650), available.Height - 24));
        Size = new(Math.Min(RecMinDpiLayout.Pixels(this, 1100), available.Width - 24), Math.Min(RecMinDpiLayout.Pixels(this, 780), available.Height - 24));
    }
    private static string SuggestName(string name)
    {
        // Lowercases the name, turns each character outside a–z, 0–9 and underscore into an
        // underscore, and trims underscores from both ends.
        string value = Regex.Replace(name.ToLowerInvariant(), "[^a-z0-9_]", "_").Trim('_');
        // Adds the blks_ prefix when the result does not start with a letter, cuts to 50
        // characters, then appends _copy; "Blocks Model-1" gives "blocks_model_1_copy", and "2024"
        // gives "blks_2024_copy".
        return ((char.IsLetter(value.FirstOrDefault()) ? value : "blks_" + value)[..Math.Min(50, (char.IsLetter(value.FirstOrDefault()) ? value : "blks_" + value).Length)] + "_copy");
    }
    /// <summary>
    /// Places a localized label at the given column and the control in the next column of the same
    /// row.
    /// </summary>
    private static void Add(TableLayoutPanel panel, int col, int row, string key, Control control) { panel.Controls.Add(new Label { Text = T(key), Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft }, col, row); panel.Controls.Add(control, col + 1, row); }
    /// <summary>
    /// Returns an empty string when nothing is selected, which stands for "no field assigned" to
    /// that role.
    /// </summary>
    private static string Selected(ComboBox c) => c.SelectedItem as string ?? "";
    /// <summary>
    /// Assumes a format is selected; callers check SelectedItem first or run after the constructor
    /// has set it.
    /// </summary>
    private BlockDatabaseType Kind() => ((FormatChoice)format.SelectedItem!).Kind;
    /// <summary>
    /// Overwrites the file box only while it is empty or still holds the previous generated path,
    /// so a user-chosen path survives table name edits; with table "x" the path becomes
    /// directory\BLK_x.mdb.
    /// </summary>
    private void UpdateFile() { string path = Path.Combine(directory, $"BLK_{table.Text}.mdb"); if (file.Text.Length == 0 || file.Text == autoFile) file.Text = path; autoFile = path; }
    private void FormatChanged()
    {
        if (format.SelectedItem is null) return;
        // Access formats show the file panel, while server formats show the connection and
        // database panel instead.
        var kind = Kind(); bool access = kind is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE; serverPanel.Visible = !access; filePanel.Visible = access;
        // When cloning to MDBFREE, a table name not starting with "blk" (case-insensitive) gets a
        // blks_ prefix.
        if (kind == BlockDatabaseType.MDBFREE && !table.Text.StartsWith("blk", StringComparison.OrdinalIgnoreCase) && cloning) table.Text = "blks_" + table.Text;
        string type = kind switch { BlockDatabaseType.MariaDb => "MARIADB", BlockDatabaseType.PostgreSql => "POSTGRESQL", _ => "MYSQL" };
        // MariaDB and MySQL share connections, so either kind lists entries typed MYSQL, MARIADB
        // or "MYSQL (MARIADB)"; PostgreSQL lists only its own type.
        connections.DataSource = saved.Where(c => c.Tipo.Equals(type, StringComparison.OrdinalIgnoreCase) || ((kind == BlockDatabaseType.MariaDb || kind == BlockDatabaseType.MySql) && (c.Tipo.Equals("MYSQL", StringComparison.OrdinalIgnoreCase) || c.Tipo.Equals("MARIADB", StringComparison.OrdinalIgnoreCase) || c.Tipo.Replace(" ", "").Equals("MYSQL(MARIADB)", StringComparison.OrdinalIgnoreCase)))).ToArray();
        // Preselects the saved connection matching the source on host, port and user; type is not
        // compared here.
        ConnectionInfo? current = connections.Items.Cast<ConnectionInfo>().FirstOrDefault(c => c.Host == snapshot.Source.Conexion?.Host && c.Port == snapshot.Source.Conexion?.Port && c.User == snapshot.Source.Conexion?.User);
        if (current is not null) connections.SelectedItem = current;
        // An in-place edit keeps the source storage, so connection, database and file are locked
        // and the file box shows the source file.
        database.Enabled = connections.Enabled = cloning; file.ReadOnly = !cloning;
        if (cloning) UpdateFile(); else file.Text = Path.Combine(snapshot.Source.Directorio, snapshot.Source.NombreDbBlks);
        ValidatePlan();
    }
    /// <summary>
    /// The dialog starts from the current file name and does not prompt about overwriting an
    /// existing file.
    /// </summary>
    private void Browse() { using SaveFileDialog dialog = new() { Filter = "Access (*.mdb)|*.mdb", FileName = Path.GetFileName(file.Text), OverwritePrompt = false }; if (dialog.ShowDialog(this) == DialogResult.OK) file.Text = dialog.FileName; }
    private void RefreshRows()
    {
        // Setting cell values below raises CellValueChanged; the flag makes those nested calls
        // return at once.
        if (changing) return;
        changing = true;
        foreach (DataGridViewRow row in grid.Rows)
        {
            if (row.DataBoundItem is not BlockTableField field) continue;
            // Matches the row to its source column by original name; new fields find none and are
            // never protected.
            DbColumnInfo? original = snapshot.Columns.FirstOrDefault(c => c.Name == field.OriginalName);
            // An existing field is protected when the definition marks its name protected or the
            // column is auto-increment or read-only; protected rows cannot change type, length,
            // precision, scale, index or be deleted.
            bool protectedField = original is not null && (BlockTableDefinition.Protected(field.Name) || original.IsAutoIncrement || original.IsReadOnly);
            // Only new fields can be renamed; existing fields keep their original name.
            row.Cells["Name"].ReadOnly = field.OriginalName is not null; row.Cells["Delete"].ReadOnly = row.Cells["Type"].ReadOnly = protectedField;
            row.Cells["Current"].Value = original?.DataType.Name ?? T("NewField");
            // Length is editable only for Text, while Precision and Scale are editable only for
            // Decimal; for example a Decimal row allows Precision and Scale but not Length.
            foreach (string numeric in new[] { "Length", "Precision", "Scale" }) row.Cells[numeric].ReadOnly = protectedField || (numeric == "Length" ? field.Type != "Text" : field.Type != "Decimal");
            // When editing in place, a field with a single-column index that is not Simple cannot
            // have its Indexed box changed.
            row.Cells["Indexed"].ReadOnly = protectedField || (!cloning && snapshot.Indexes.Any(i => i.Columns.Length == 1 && i.Columns[0] == field.Name && !i.Simple));
            // Info shows either the protected label or a comma-separated list of every index that
            // includes the field.
            row.Cells["Info"].Value = protectedField ? T("Protected") : string.Join(", ", snapshot.Indexes.Where(i => i.Columns.Contains(field.Name)).Select(i => i.Name));
        }
        changing = false;
    }
    private void RefreshRoles(string w, string l, string f)
    {
        // Restores the caller's flag value afterwards rather than clearing it, since the
        // constructor calls this while changing is already true.
        bool old = changing; changing = true;
        // Fields marked for deletion are excluded, and a field whose column definition throws is
        // dropped instead of failing the refresh.
        DbColumnInfo?[] columns = fields.Where(x => !x.Delete).Select(x => { try { return BlockTableDefinition.Column(x, snapshot); } catch { return null; } }).Where(c => c is not null).ToArray();
        // Weight and factor accept only numeric columns; lithology accepts any column.
        foreach (var item in new[] { (weight, w, true), (lithology, l, false), (factor, f, true) })
        {
            ComboBox combo = item.Item1;
            string previous = item.Item2;
            bool numeric = item.Item3;
            // A leading empty entry lets a role be left unassigned.
            combo.DataSource = new[] { "" }.Concat(columns.Where(c => !numeric || BlockDatabaseConverter.IsNumericModelField(c)).Select(c => c!.Name)).ToArray();
            // Keeps the previous choice if that column is still offered, otherwise falls back to
            // the empty entry.
            combo.SelectedItem = combo.Items.Cast<string>().FirstOrDefault(n => n == previous) ?? "";
        }
        changing = old;
    }
    private BlockTablePlan Plan()
    {
        // Works on a copy of the metadata so that an unapplied edit leaves the snapshot untouched.
        BlockInfo metadata = BlockTableDefinition.Copy(snapshot.Metadata);
        // Parses with the current culture, matching how the constructor formatted the values; a
        // non-numeric entry throws FormatException, which ValidatePlan turns into a status
        // message.
        float[] v = geometry.Select(t => float.Parse(t.Text, NumberStyles.Float, CultureInfo.CurrentCulture)).ToArray();
        metadata.OrigenX = v[0]; metadata.OrigenY = v[1]; metadata.OrigenZ = v[2]; metadata.SizeX = v[3]; metadata.SizeY = v[4]; metadata.SizeZ = v[5];
        metadata.FieldWeight = Selected(weight); metadata.FieldLithology = Selected(lithology); metadata.FieldFactorVolume = Selected(factor);
        return new(snapshot, metadata, fields.ToArray(), complex.Checked);
    }
    private DbBlkInfo Destination()
    {
        // An in-place edit writes back to the source location itself.
        if (!cloning) return snapshot.Source;
        DbBlkInfo target = BlockTableDefinition.Copy(snapshot.Source);
        target.TipoDb = Kind(); target.NombreTablaBlks = table.Text.Trim();
        if (target.TipoDb is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE)
        {
            // Access targets are split into directory and file name from the full path in the file
            // box.
            target.Directorio = Path.GetDirectoryName(Path.GetFullPath(file.Text))!;
            target.NombreDbBlks = Path.GetFileName(file.Text);
        }
        else
        {
            // A server target without a chosen connection throws with a message key that Error
            // translates.
            target.Conexion = connections.SelectedItem as ConnectionInfo ?? throw new ArgumentException("TableConnectionRequired");
            // For server targets the database name also fills NombreDbBlks.
            target.GeodataDb = database.Text.Trim(); target.NombreDbBlks = target.GeodataDb;
        }
        return target;
    }
    private void ValidatePlan()
    {
        // Skips validation during programmatic updates, while running, after disposal, or before a
        // format exists.
        if (changing || busy || save.IsDisposed || format.SelectedItem is null) return;
        try
        {
            var plan = Plan(); DbBlkInfo target = Destination();
            BlockTableDefinition.Validate(plan, target.TipoDb, cloning);
            // A clone must pass the converter's destination checks and must use a table name
            // differing from the source's, compared case-insensitively.
            if (cloning) { BlockDatabaseConverter.ValidateDestination(target); if (target.NombreTablaBlks.Equals(snapshot.Source.NombreTablaBlks, StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("TableDifferentName"); }
            status.Text = ""; save.Enabled = true;
        }
        catch (Exception exception) when (exception is ArgumentException or FormatException or OverflowException or IOException or NotSupportedException)
        {
            status.Text = Error(exception); save.Enabled = false;
        }
    }
    public static string Error(Exception e)
    {
        // Treats the text before the first colon as a localization key; "TableDifferentName" maps
        // to its translation, and "Key:detail" yields the translation followed by ":detail".
        string key = e.Message.Split(':')[0], translated = T(key);
        // When the lookup returns the key unchanged, the raw message is shown as is.
        return translated != key ? translated + (e.Message.Contains(':') ? e.Message[e.Message.IndexOf(':')..] : "") : e.Message;
    }
    private async Task ApplyAsync()
    {
        // EndEdit flushes a pending cell edit so that validation and the plan see the last typed
        // value.
        grid.EndEdit(); ValidatePlan(); if (!save.Enabled) return;
        var plan = Plan(); DbBlkInfo target = Destination();
        // Lists every deleted, added or retyped field; a retyped existing field reads like
        // "NewType: cu → Double" using the localized labels.
        string details = string.Join(Environment.NewLine, fields.Where(f => f.Delete || f.OriginalName is null || f.Type != "Keep").Select(f => $"{(f.Delete ? T("DeleteField") : f.OriginalName is null ? T("AddField") : T("NewType"))}: {f.Name}{(f.Type == "Keep" ? "" : " → " + T("Type" + f.Type))}"));
        // Index changes are detected by comparing Indexed with whether any single-column index on
        // the field exists, whether Simple or not.
        foreach (var item in fields.Where(f => !f.Delete && f.Indexed != snapshot.Indexes.Any(i => i.Columns.Length == 1 && i.Columns[0] == f.Name))) details += $"{Environment.NewLine}{T("Index")}: {item.Name} → {(item.Indexed ? "✓" : "−")}";
        if (BlockTableDefinition.GeometryChanged(snapshot.Metadata, plan.Metadata)) details += $"{Environment.NewLine}{T("OriginX")} / Y / Z: {plan.Metadata.OrigenX} / {plan.Metadata.OrigenY} / {plan.Metadata.OrigenZ}{Environment.NewLine}{T("SizeX")} / Y / Z: {plan.Metadata.SizeX} / {plan.Metadata.SizeY} / {plan.Metadata.SizeZ}";
        details += $"{Environment.NewLine}{T("Weight")}: {plan.Metadata.FieldWeight}; {T("Lithology")}: {plan.Metadata.FieldLithology}; {T("Factor")}: {plan.Metadata.FieldFactorVolume}";
        if (cloning) details += Environment.NewLine + (target.TipoDb is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE ? Path.Combine(target.Directorio, target.NombreDbBlks) : target.Conexion!.Host + " / " + target.GeodataDb);
        // The confirmation defaults to No, so pressing Enter does not start the change.
        if (MessageBox.Show(this, T(cloning ? "ConfirmClone" : "ConfirmEdit", snapshot.Source.NombreTablaBlks, target.NombreTablaBlks, snapshot.Rows) + Environment.NewLine + details, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) != DialogResult.Yes) return;
        // Disables the inputs and buttons and shows the wait cursor for the duration of the run.
        busy = true; content.Enabled = close.Enabled = save.Enabled = false; UseWaitCursor = true; status.Text = T("Working");
        try
        {
            if (cloning)
            {
                // Runs on a worker thread to keep the UI responsive; the operation cannot be
                // cancelled from the dialog.
                BlockDatabaseConversionResult empty = await Task.Run(() => manager.CloneEmpty(plan, target, CancellationToken.None));
                Result = empty.Destination;
            }
            else { await Task.Run(() => manager.Apply(plan, CancellationToken.None)); Result = snapshot.Source; }
            // busy is cleared before Close because the FormClosing handler would otherwise cancel
            // the close.
            DialogResult = DialogResult.OK; busy = false; Close();
        }
        catch (Exception exception) { status.Text = Error(exception); MessageBox.Show(this, status.Text + Environment.NewLine + exception.InnerException?.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error); }
        finally
        {
            busy = false;
            // Controls are only touched again if the form still exists; ValidatePlan re-enables
            // Save when the inputs are still valid.
            if (!IsDisposed)
            {
                content.Enabled = close.Enabled = true;
                UseWaitCursor = false;
                ValidatePlan();
            }
        }
    }
    /// <summary>
    /// ToString returns the display name so the object shows correctly in a combo box.
    /// </summary>
    private sealed record Choice(string Key, string Name) { public override string ToString() => Name; }
    private sealed record FormatChoice(BlockDatabaseType Kind, string Name) { public override string ToString() => Name; }
}
