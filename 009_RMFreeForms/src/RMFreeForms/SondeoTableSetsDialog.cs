/*
 * A dialog that lists a deposit's drillhole table sets and creates a new set by copying a ready
 * one as a template. The deposit list is read from XML on the first line of the constructor's data
 * setup. Showing the form or picking a deposit runs LoadSets, which reads the sets on a worker
 * thread; a generation counter makes sure only the newest load fills the grid. Templates offers
 * the ready sets of the chosen kind and decides whether Create is enabled. Create runs the service
 * with a cancellation token, and a close request made while it runs is held back until it
 * finishes.
 */
using System.Runtime.InteropServices;

namespace RMFreeForms
{
    public sealed class SondeoTableSetsDialog : Form
    {
        /// <summary>
        /// Looks the key up in three scopes in order, and treats the service's "[scope.key]" reply
        /// as a miss. For example, if "Manage" is missing from SondeoSets but present in
        /// SondeoCatalog, the catalog text is used. Arguments are formatted with the current
        /// culture only when some are passed. When no scope has the key, the bare key comes back
        /// unformatted.
        /// </summary>
        public static string T(string key, params object?[] args)
        {
            foreach (var scope in new[] { "SondeoSets","SondeoCatalog","SondeoSurveyEdit" })
            { var value = RMFreeCore.Localization.LocalizationService.T(scope, key); if (value != $"[{scope}.{key}]") return args.Length == 0 ? value : string.Format(System.Globalization.CultureInfo.CurrentCulture, value, args); }
            return key;
        }
        /// <summary>
        /// ToString returns Text, so the combo box shows the localized label while Value keeps the
        /// kind.
        /// </summary>
        private sealed record Option(RMFreeCore.Data.Factory.SondeoTableSetKind Value, string Text) { public override string ToString() => Text; }

        private readonly ComboBox deposits = new() { DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly ComboBox kind = new() { DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly ComboBox template = new() { DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly TextBox name = new();
        private readonly CheckBox copy = new() { AutoSize = true, Checked = true };
        private readonly DataGridView grid = new() { Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false, RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, SelectionMode = DataGridViewSelectionMode.FullRowSelect };
        private readonly Label status = new() { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft };
        private readonly Button create = new() { AutoSize = true };
        /// <summary>
        /// One token serves the whole dialog. It is cancelled when the user closes during a create
        /// and disposed on FormClosed.
        /// </summary>
        private readonly CancellationTokenSource cancel = new();
        /// <summary>
        /// Each LoadSets call increments this. A load whose captured number no longer matches drops
        /// its result.
        /// </summary>
        private int generation;
        /// <summary>
        /// busy covers a running Create. closeRequested remembers a close attempt made while busy,
        /// so the finally block in Create can close the form later.
        /// </summary>
        private bool busy, closeRequested;
        private readonly bool dark;
        /// <summary>
        /// The last loaded list. Both the grid and the template choices are built from it.
        /// </summary>
        private List<RMFreeCore.Data.Factory.SondeoTableSet> sets = new();
        public bool Changed { get; private set; }
        public RMFreeCore.Data.Factory.SondeoTableSet? CreatedSet { get; private set; }
        public RMFreeCore.Models.SondeoDataSourceContext? SelectedSource { get; private set; }

        public SondeoTableSetsDialog(RMFreeCore.Models.SondeoDataSourceContext? initial = null, bool darkMode = false)
        {
            AutoScaleMode = AutoScaleMode.None;
            dark = darkMode; Text = T("Manage"); Font = new("Segoe UI", 10F); ClientSize = new(1040,700); MinimumSize = new(840,600); StartPosition = FormStartPosition.CenterParent; ShowInTaskbar = false; Padding = new(20);
            var root = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 1, RowCount = 6 };
            root.ColumnStyles.Add(new(SizeType.Percent, 100));
            // Six rows: title, deposit picker, a grid taking the spare height, a 180 px form, the
            // status line and auto-sized buttons.
            foreach (RowStyle style in new RowStyle[] {
                new(SizeType.Absolute, 58), new(SizeType.Absolute, 50), new(SizeType.Percent, 100),
                new(SizeType.Absolute, 180), new(SizeType.Absolute, 54), new()
            }) root.RowStyles.Add(style);
            Controls.Add(root);
            root.Controls.Add(new Label { Text = T("Manage"), Dock = DockStyle.Fill, Font = new("Segoe UI", 20F, FontStyle.Bold) }, 0, 0);
            deposits.Dock = DockStyle.Fill; deposits.Margin = new(0, 4, 0, 12); root.Controls.Add(deposits, 0, 1);
            root.Controls.Add(grid, 0, 2);
            // Two label and input pairs per row. Label columns are fixed at 130 px and the inputs
            // share the rest equally.
            var form = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 4, RowCount = 3, Padding = new(0, 14, 0, 0) };
            var controls = new GridControls { form = form };
            form.ColumnStyles.Add(new(SizeType.Absolute, 130)); form.ColumnStyles.Add(new(SizeType.Percent, 50));
            form.ColumnStyles.Add(new(SizeType.Absolute, 130)); form.ColumnStyles.Add(new(SizeType.Percent, 50));
            foreach (var row in new[] { 0, 1, 2 }) form.RowStyles.Add(new(SizeType.Absolute, 45));
            root.Controls.Add(form, 0, 3);
            Field("Kind", kind, 0, 0, ref controls); Field("SetName", name, 2, 0, ref controls);
            Field("Template", template, 0, 1, ref controls); copy.Text = T("CopyCatalog"); form.Controls.Add(copy, 2, 1); form.SetColumnSpan(copy, 2); copy.Dock = DockStyle.Fill;
            var help = new Label { Text = T("CreateHelp"), Dock = DockStyle.Fill, AutoSize = true }; form.Controls.Add(help, 0, 2); form.SetColumnSpan(help, 4);
            root.Controls.Add(status, 0, 4);
            // Making the third row a percent row gives the help label whatever height the two 45
            // px rows leave.
            form.RowStyles[2].SizeType = SizeType.Percent; form.RowStyles[2].Height = 100; copy.AutoSize = false;
            DrillholeDialogLayout.Status(root, status, 4); var actions = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoSize = true, FlowDirection = FlowDirection.RightToLeft };
            var close = new Button { Text = T("Close"), AutoSize = true, Padding = new(12, 5, 12, 5), MinimumSize = new(100, 38) }; create.Text = T("Create"); create.Padding = close.Padding; create.MinimumSize = new(170, 38);
            actions.Controls.Add(close); actions.Controls.Add(create); root.Controls.Add(actions, 0, 5);
            close.Click += delegate { Close(); };

            kind.Items.AddRange(new object[] { new Option(RMFreeCore.Data.Factory.SondeoTableSetKind.Samples, T("Samples")), new Option(RMFreeCore.Data.Factory.SondeoTableSetKind.Lithology, T("Lithology")) });
            kind.SelectedIndex = 0; kind.SelectedIndexChanged += delegate { Templates(); };
            // Only deposits backed by Access or a server are offered.
            deposits.DisplayMember = nameof(RMFreeCore.Models.DepositInfo.Nombre); var loaded = RMFreeCore.IO.Xml.DepositsXmlReader.LoadDeposits(RMFreeCore.Common.RecMinPaths.AppDataPath).Where(d => d.IsAccess || d.IsServer).ToList();
            // Any entry matching the caller's deposit by code and name is removed and the caller's
            // object is put at index 0 instead, so it appears first and only once.
            if (initial?.Deposit is { } current) { loaded.RemoveAll(d => d.Codigo == current.Codigo && d.Nombre == current.Nombre); loaded.Insert(0, current); }
            // The handler is attached after DataSource is set, so binding does not start a load.
            // The first load comes from Shown.
            deposits.DataSource = loaded; deposits.SelectedIndexChanged += async delegate { await LoadSets(); };
            Shown += async delegate { await LoadSets(); };
            create.Click += async delegate { await Create(); };
            // While busy, closing is cancelled and the running create is asked to stop. Create
            // closes the form itself once it unwinds.
            FormClosing += delegate(object? _, FormClosingEventArgs e)
            { if (!busy) return; closeRequested = true; e.Cancel = true; cancel.Cancel(); status.Text = T("Canceling"); };
            FormClosed += delegate { cancel.Dispose(); };
            // Theme runs before the accent colours are set, so the blue Create button is not
            // overwritten.
            Theme(this); create.BackColor = Color.FromArgb(37, 99, 235); create.ForeColor = Color.White;
            DrillholeDialogLayout.Complete(this, new(1040, 700), new(840, 600));
            DrillholeDialogLayout.GridHeaders(grid);
        }

        private async Task LoadSets()
        {
            if (deposits.SelectedItem is not RMFreeCore.Models.DepositInfo deposit) return;
            // Clearing SelectedSource and disabling Create stops a create from using the previous
            // deposit's context while this load runs.
            int current = ++generation; SelectedSource = null; create.Enabled = false; status.Text = T("Reading");
            try
            {
                var source = RMFreeCore.Data.Factory.SondeoTableSetService.Context(deposit);
                var loaded = await Task.Run(() => RMFreeCore.Data.Factory.SondeoTableSetService.List(source));
                // A newer load or a disposed form makes this result stale, so it is ignored.
                if (IsDisposed || current != generation) return;
                SelectedSource = source; sets = loaded;
                // Anonymous rows fix the column names to these property names, which the header
                // loop below looks up.
                grid.DataSource = sets.Select(s => new { Kind = T(s.Kind == RMFreeCore.Data.Factory.SondeoTableSetKind.Samples ? "Samples" : "Lithology"), Name = s.Name, DataTable = s.DataTable, CatalogTable = s.CatalogTable, State = T(s.Ready ? "Ready" : "IncompleteSet") }).ToList();
                foreach (var pair in new[] { ("Kind", "Kind"), ("Name", "SetName"), ("DataTable", "DataTable"), ("CatalogTable", "CatalogTable"), ("State", "State") }) grid.Columns[pair.Item1].HeaderText = T(pair.Item2);
                DrillholeDialogLayout.GridHeaders(grid);
                // Templates is re-run against the new list. The status line shows the deposit name
                // and the set count.
                Templates(); status.Text = T("Scope", deposit.Nombre, sets.Count);
            }
            catch (Exception ex)
            { if (!IsDisposed && current == generation) { SelectedSource = null; status.Text = T("Failed", T(ex.Message)); } }
        }
        /// <summary>
        /// Called on kind changes, after loads and after creates, so the template list and the
        /// button always reflect the current state.
        /// </summary>
        private void Templates()
        {
            if (kind.SelectedItem is not Option selected) return;
            // Only ready sets of the selected kind can serve as templates.
            template.DataSource = sets.Where(s => s.Ready && s.Kind == selected.Value).ToList();
            // Create needs an idle dialog, a loaded source and at least one template.
            create.Enabled = !busy && SelectedSource is not null && template.Items.Count > 0;
        }
        private async Task Create()
        {
            if (SelectedSource is null || template.SelectedItem is not RMFreeCore.Data.Factory.SondeoTableSet model) return;
            // All inputs are locked so the values captured below cannot change mid-run.
            busy = true; deposits.Enabled = kind.Enabled = template.Enabled = name.Enabled = create.Enabled = copy.Enabled = false; status.Text = T("Creating");
            try
            {
                // The source is cloned and the inputs read on the UI thread. This keeps the worker
                // away from controls and unaffected if a reload replaces SelectedSource.
                var source = SelectedSource.Clone(); var title = name.Text; var definitions = copy.Checked;
                // The template supplies both the kind and the data table to copy.
                CreatedSet = await Task.Run(() => RMFreeCore.Data.Factory.SondeoTableSetService.Create(source, model.Kind, title, model.DataTable, definitions, cancel.Token));
                // Reloading shows the new set. Because busy is still true, the Templates call
                // inside LoadSets keeps Create disabled until the finally block.
                Changed = true; status.Text = T("Created", CreatedSet.Name); await LoadSets();
            }
            catch (Exception ex) { status.Text = T("Failed", T(ex.Message)); }
            finally
            { busy = false; if (!IsDisposed) { deposits.Enabled = kind.Enabled = template.Enabled = name.Enabled = copy.Enabled = true; Templates(); if (closeRequested) Close(); } }
        }
        /// <summary>
        /// Places a localized label in the given column and the input in the next one, on the same
        /// row.
        /// </summary>
        private static void Field(string text, Control input, int column, int row, ref GridControls controls)
        {
            controls.form.Controls.Add(new Label { Text = T(text), Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft }, column, row);
            input.Dock = DockStyle.Fill; input.Margin = new(6, 7, 6, 7); controls.form.Controls.Add(input, column + 1, row);
        }

        /// <summary>
        /// Carries the inner form panel into Field.
        /// </summary>
        [StructLayout(LayoutKind.Auto)] private struct GridControls { public TableLayoutPanel form; }
        /// <summary>
        /// Text boxes, combo boxes and the grid get the panel colour, and every other control gets
        /// the field colour. The method then recurses into each child, so the whole control tree is
        /// themed.
        /// </summary>
        private void Theme(Control control)
        {
            var field = dark ? Color.FromArgb(23, 30, 40) : Color.FromArgb(242, 245, 250);
            var panel = dark ? Color.FromArgb(34, 45, 59) : Color.White;
            var ink = dark ? Color.WhiteSmoke : Color.FromArgb(30, 41, 59);
            control.BackColor = control is TextBoxBase or ComboBox or DataGridView ? panel : field; control.ForeColor = ink;
            if (control is Button button) { button.FlatStyle = FlatStyle.Flat; button.FlatAppearance.BorderColor = dark ? Color.FromArgb(66, 82, 105) : Color.FromArgb(211, 221, 234); }
            if (control is DataGridView grid)
            {
                grid.BackgroundColor = panel; grid.BorderStyle = BorderStyle.None; grid.EnableHeadersVisualStyles = false;
                grid.ColumnHeadersDefaultCellStyle.BackColor = field; grid.ColumnHeadersDefaultCellStyle.ForeColor = ink;
                grid.DefaultCellStyle.BackColor = panel; grid.DefaultCellStyle.ForeColor = ink;
                grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(37, 99, 235); grid.DefaultCellStyle.SelectionForeColor = Color.White; grid.RowTemplate.Height = 30;
            }
            foreach (Control child in control.Controls) Theme(child);
        }
    }
}
