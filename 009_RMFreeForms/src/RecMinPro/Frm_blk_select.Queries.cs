/*
 * Handles the query side of the block-selection form. A modal dialog confirms the weight and
 * lithology fields, with the option of deriving weight from a density field. In that case the
 * density model is read with each block's weight computed as density times block volume, and the
 * blocks are added to the project. Per-table SQL history feeds a button and a context menu.
 * Distinct-value loading and block counting run one at a time through the shared `_oleDbGate`. The
 * busy flags `_sqlWriting`, `_readingQueryValues` and `_countingQuery` drive `RefreshQueryMemory`,
 * which enables or disables the query controls.
 */
using QuavaRex.Display;
using MelviLor;
using GalvaRo.Blocks;
using RMFreeCore.Data;
using RMFreeCore.Data.Abstractions;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Localization;
using RMFreeCore.Models;
using RMFreeForms;
using GarmeRen;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
namespace RecMinPro
{
    public partial class Frm_blk_select : Form
    {
        /// <summary>
        /// Returns false, leaving metadata untouched, unless the dialog ends with OK. On OK, the
        /// density path sets `densityField` and calls `AddDensityWeightField` in place of writing
        /// `FieldWeight`. Otherwise the chosen weight field goes to `metadata.FieldWeight`. The
        /// lithology field is written in both cases. A non-empty `previousDensity` pre-checks the
        /// density option and preselects that field.
        /// </summary>
        private bool ConfirmModelFields(
            BlockInfo metadata,
            List<BlockFieldDef> fields,
            out string densityField,
            string previousDensity = "")
        {
            // An out parameter must be assigned before any return; it stays empty on cancel and on
            // the plain weight path.
            densityField = "";
            using var form = new Form
            {
                Text = UI("ConfirmFields"),
                Width = 620,
                Height = 380,
                StartPosition = FormStartPosition.CenterParent,
                FormBorderStyle = FormBorderStyle.FixedDialog,
                MinimizeBox = false,
                MaximizeBox = false
            };
            DialogLayout.Begin(form);
            var panel = new TableLayoutPanel
            {
                Dock = DockStyle.Fill,
                Padding = new Padding(14),
                ColumnCount = 1
            };
            var weight = new ComboBox { Dock = DockStyle.Fill, DropDownStyle = ComboBoxStyle.DropDownList };
            var lithology = new ComboBox { Dock = DockStyle.Fill, DropDownStyle = ComboBoxStyle.DropDownList };
            // Starts disabled; `update` enables it only while the density option is checked.
            var density = new ComboBox { Dock = DockStyle.Fill, DropDownStyle = ComboBoxStyle.DropDownList, Enabled = false };
            var fromDensity = new CheckBox { Text = UI("FromDensity"), AutoSize = true };
            // Fields named id or id1, in any case, appear in no list. Every other field can be
            // lithology, but only Integer, Single and Double fields can be weight or density.
            foreach (var f in fields.Where(f => !new[] { "id", "id1" }.Contains(f.Name.ToLowerInvariant())))
            {
                lithology.Items.Add(f.Name);
                if (f.DataType is BlockFieldType.Integer or BlockFieldType.Single or BlockFieldType.Double)
                {
                    weight.Items.Add(f.Name);
                    density.Items.Add(f.Name);
                }
            }
            // Preselects the field whose name equals `metadata.FieldWeight` ignoring case; when
            // none matches, `FirstOrDefault` gives null and nothing is selected.
            weight.SelectedItem = weight.Items.Cast<string>().FirstOrDefault(n => string.Equals(n, metadata.FieldWeight, StringComparison.OrdinalIgnoreCase) || string.Equals(n, metadata.FieldWeight, StringComparison.OrdinalIgnoreCase));
            lithology.SelectedItem = lithology.Items.Cast<string>().FirstOrDefault(n =>
                string.Equals(n, metadata.FieldLithology, StringComparison.OrdinalIgnoreCase));
            panel.Controls.Add(new Label { Text = UI("WeightField"), AutoSize = true });
            panel.Controls.Add(weight);
            panel.Controls.Add(new Label { Text = UI("LithologyField"), AutoSize = true });
            panel.Controls.Add(lithology);
            panel.Controls.Add(fromDensity);
            panel.Controls.Add(new Label { Text = UI("DensityField"), AutoSize = true });
            panel.Controls.Add(density);
            // Auto-picks the first numeric field whose `BlockImportMetadata.Key` is one of the
            // listed density names, so a field keyed as sg is picked.
            density.SelectedItem = density.Items.Cast<string>().FirstOrDefault(n => new[] { "density", "densidad", "densidade", "densite", "sg" }.Contains(BlockImportMetadata.Key(n)));
            // A given `previousDensity` overrides the auto-pick; if no field has that name, the
            // selection becomes null.
            if (previousDensity.Length > 0) density.SelectedItem = density.Items.Cast<string>().FirstOrDefault(n => string.Equals(n, previousDensity, StringComparison.OrdinalIgnoreCase));
            var accept = new Button
            {
                Text = LocalizationService.T("General", "OK"),
                DialogResult = DialogResult.OK,
                AutoSize = true
            };
            // Yields a suffix only when density and lithology are both selected and the density
            // name does not parse as an invariant-culture number. For density sg and lithology
            // ore, it returns " (" plus the localized `WeightFormula` text built with ore, plus
            // ")". A field named 2.7 yields "".
            string weightAuto() => density.SelectedItem == null || lithology.SelectedItem == null || double.TryParse(density.SelectedItem.ToString(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out _) ? "" : " (" + RMFreeCore.Localization.LocalizationService.T("BlockModelFields", "WeightFormula", lithology.SelectedItem) + ")";
            // Keeps the dialog consistent after every change. Only the combo for the active mode
            // is enabled. In density mode the weight box shows the density name plus the suffix;
            // leaving that mode keeps only the text before the first space, dropping the suffix.
            // OK needs a selection in the active combo only, and its caption becomes
            // `ConvertWeight` while a suffix applies.
            void update()
            { density.Enabled = fromDensity.Checked; weight.Enabled = !fromDensity.Checked; weight.Text = fromDensity.Checked ? density.Text + weightAuto() : weight.Text.Split(' ')[0]; accept.Enabled = fromDensity.Checked ? density.SelectedItem != null : weight.SelectedItem != null; accept.Text = fromDensity.Checked && weightAuto().Length > 0 ? RMFreeCore.Localization.LocalizationService.T("BlockModelFields", "ConvertWeight") : RMFreeCore.Localization.LocalizationService.T("General", "OK"); }
            weight.SelectedIndexChanged += (_, _) => update();
            lithology.SelectedIndexChanged += (_, _) => update();
            density.SelectedIndexChanged += (_, _) => update();
            fromDensity.CheckedChanged += (_, _) => update();
            // Setting Checked raises `CheckedChanged` only when the value changes, so the explicit
            // `update` call after it is needed to apply the initial state in every case.
            fromDensity.Checked = previousDensity.Length > 0;
            update();
            panel.Controls.Add(accept);
            form.Controls.Add(panel);
            form.AcceptButton = accept;
            WinFormsThemeHelper.ApplyTheme(form, _darkMode);
            // Closing the window or any result other than OK ends here with `densityField` still
            // empty.
            if (form.ShowDialog(this) != DialogResult.OK) return false;
            if (fromDensity.Checked)
            {
                densityField = (string)density.SelectedItem!;
                AddDensityWeightField(metadata, fields);
            }
            else metadata.FieldWeight = (string)weight.SelectedItem!;
            metadata.FieldLithology = (string)lithology.SelectedItem!;
            return true;
        }
        /// <summary>
        /// `Single` throws unless exactly one field has `IsPeso`, exactly one has `IsLito`, and
        /// exactly one matches `densityField` ignoring case. Each record becomes an active
        /// `BlockEntity` whose weight slot is computed. The centre is origin plus index times size:
        /// `OrigenX` 1000, idx 3 and `SizeX` 10 give 1030. A blank condition is passed as null.
        /// </summary>
        private static List<BlockEntity> ReadDensityBlocks(
            IBlockDataSource source,
            DbBlkInfo databaseInfo,
            BlockInfo metadata,
            List<BlockFieldDef> fields,
            string densityField,
            string condition)
        {
            var weight = fields.Single(field => field.IsPeso);
            var density = fields.Single(field => field.Name.Equals(densityField, StringComparison.OrdinalIgnoreCase));
            var rock = fields.Single(field => field.IsLito);
            // The weight field is left out of the columns read because its value is computed
            // below, not stored.
            string[] columns = new[] { "idx", "idy", "idz" }.Concat(fields.Where(field => field != weight).Select(field => field.Name)).ToArray();
            var blocks = new List<BlockEntity>();
            source.ReadBlocks(databaseInfo, columns, record =>
            {
                // Sized by field count, so every `field.Index` must lie between zero and `Count`
                // minus one.
                var values = new object[fields.Count];
                foreach (var field in fields.Where(field => field != weight)) values[field.Index] = record[field.Name];
                // A null, DBNull or blank rock value, or a null or DBNull density, throws from
                // inside the callback with the localized missing-value message.
                if (values[density.Index] == null || values[density.Index] is DBNull || values[rock.Index] == null || values[rock.Index] is DBNull || string.IsNullOrWhiteSpace(values[rock.Index].ToString()))
                    throw new ArgumentException(RMFreeCore.Localization.LocalizationService.T("BlockModelFields", "MissingModelValue"));
                // Density 2.7 with sizes 10, 10 and 5 gives 2.7 times 500, which is 1350.
                double weightValue = Convert.ToDouble(values[density.Index], System.Globalization.CultureInfo.InvariantCulture) * metadata.SizeX * metadata.SizeY * metadata.SizeZ;
                // A zero size makes the weight 0, which passes the finite and sign tests, so the
                // size tests are what reject it. A negative density or an overflow to infinity is
                // also rejected.
                if (!double.IsFinite(weightValue) || weightValue < 0 || metadata.SizeX <= 0 || metadata.SizeY <= 0 || metadata.SizeZ <= 0) throw new ArgumentException(RMFreeCore.Localization.LocalizationService.T("BlockModelFields", "InvalidWeight"));
                values[weight.Index] = weightValue;
                int idx = Convert.ToInt32(record["idx"]);
                int idy = Convert.ToInt32(record["idy"]);
                int idz = Convert.ToInt32(record["idz"]);
                blocks.Add(new BlockEntity
                {
                    Idx = idx,
                    Idy = idy,
                    Idz = idz,
                    SizeX = metadata.SizeX,
                    SizeY = metadata.SizeY,
                    SizeZ = metadata.SizeZ,
                    Center = new Point3D(
                        metadata.OrigenX + idx * (double)metadata.SizeX,
                        metadata.OrigenY + idy * (double)metadata.SizeY,
                        metadata.OrigenZ + idz * (double)metadata.SizeZ
                    ),
                    Values = values,
                    Active = true
                });
            }, string.IsNullOrWhiteSpace(condition) ? null : condition);
            return blocks;
        }
        /// <summary>
        /// Reads the density model off the UI thread, then adds it as a new group with the metadata
        /// attached as its data-source context. Deposit, table and SQL are remembered only after
        /// the add succeeds; any exception from reading propagates to the caller through the await.
        /// </summary>
        private async Task ImportDensityModel(
            ProyectoGeom project,
            DbBlkInfo databaseInfo,
            BlockInfo metadata,
            List<BlockFieldDef> fields,
            string densityField,
            DepositInfo deposit)
        {
            // The SQL is taken before the await, so later edits do not change the condition or
            // what gets remembered.
            string requestedSql = sqltxt.Text;
            string condition = BlockDatabaseUpdater.SelectionCondition(requestedSql);
            var source = BlockDataSourceFactory.Create(databaseInfo.TipoDb);
            var blocks = await Task.Run(() =>
                ReadDensityBlocks(
                    source,
                    databaseInfo,
                    metadata,
                    fields,
                    densityField,
                    condition
                )
            );
            var settings = new BlockImportSettings
            {
                Name = databaseInfo.NombreTablaBlks,
                Origin = [metadata.OrigenX, metadata.OrigenY, metadata.OrigenZ],
                Size = [metadata.SizeX, metadata.SizeY, metadata.SizeZ],
                WeightField = metadata.FieldWeight,
                LithologyField = metadata.FieldLithology,
                DensityField = densityField,
                RequireModelFields = true
            };
            var result = new BlockImportResult(blocks, fields, settings.Origin, settings.Size, 0, 0, []);
            var groupindex = BlockTableImportOperations.Add(
                project,
                result,
                settings,
                databaseInfo.NombreDbBlks,
                "",
                new BlockImportMetadata(),
                TranslateBlockForm("MessageBox.Title"),
                true
            );
            // `groupindex` is the index returned by `Add`, used to reach the group just created.
            project.Bloques.Groups[groupindex].DataSourceContext = new BlockDataSourceContext { BlockInformation = metadata };
            project.RememberDeposit(deposit);
            _selectionPreferences.RememberTable(deposit, databaseInfo);
            RememberBlockSql(databaseInfo, requestedSql);
            estado.Text = LocalizationService.T(
                "FrmBlockSelect",
                "Status.BlocksLoaded",
                blocks.Count
            );
        }
        /// <summary>
        /// The left button restores the newest history entry; with an empty history,
        /// `FirstOrDefault` gives null and `RestoreBlockSql` ignores it. The context menu is
        /// rebuilt on each opening from the current table's history.
        /// </summary>
        private void ConfigureQueryMemory()
        {
            _lastSqlButton.Click += (_, _) =>
            {
                if (CurrentDbBlkInfo != null)
                    RestoreBlockSql(_queryHistory.Get(CurrentDbBlkInfo).FirstOrDefault());
            };
            _lastSqlButton.ContextMenuStrip = _queryHistoryMenu;
            _queryHistoryMenu.Opening += (_, e) =>
            {
                _queryHistoryMenu.Items.Clear();
                // With no table selected the menu does not open.
                if (CurrentDbBlkInfo == null)
                { e.Cancel = true; return; }
                var history = _queryHistory.Get(CurrentDbBlkInfo);
                for (int i = 0; i < history.Length; i++)
                {
                    var sql = history[i];
                    // Line breaks become spaces, and text longer than 100 characters is cut to 100
                    // plus an ellipsis; the full query stays in the tooltip.
                    var collapsed = sql.Replace("\r", " ").Replace("\n", " ");
                    var item = new ToolStripMenuItem(
                        collapsed.Length > 100 ? collapsed[..100] + "…" : collapsed)
                    { ToolTipText = sql };
                    // `sql` is declared inside the loop, so each item restores its own query, not
                    // the last one.
                    item.Click += (_, _) => RestoreBlockSql(sql);
                    _queryHistoryMenu.Items.Add(item);
                }
                // An empty history cancels opening, leaving no blank menu.
                e.Cancel = _queryHistoryMenu.Items.Count == 0;
            };
            campossel.SelectedIndexChanged += (_, _) =>
            {
                // Values listed for the previous field no longer apply once the field changes.
                posibles.Items.Clear();
                RefreshQueryMemory();
            };
            // Ties the menu's disposal to the form's.
            Disposed += (_, _) => _queryHistoryMenu.Dispose();
            RefreshQueryMemory();
        }
        /// <summary>
        /// Called from async continuations, so it bails out once the button is disposed. Each busy
        /// flag disables the controls it would conflict with, and `_sqlWriting` disables all three.
        /// </summary>
        private void RefreshQueryMemory()
        {
            if (_lastSqlButton.IsDisposed) return;
            _lastSqlButton.Enabled = CurrentDbBlkInfo != null &&
                _queryHistory.Get(CurrentDbBlkInfo).Length > 0 && !_sqlWriting;
            campos_posibles.Enabled = CurrentDbBlkInfo != null &&
                campossel.SelectedItem is DbColumnInfo && !_readingQueryValues && !_sqlWriting;
            cuantos.Enabled = CurrentDbBlkInfo != null && !_countingQuery && !_sqlWriting;
        }
        private void RememberBlockSql(DbBlkInfo table, string sql)
        {
            _queryHistory.Remember(table, sql);
            RefreshQueryMemory();
        }
        private void RestoreBlockSql(string? sql)
        {
            // Ignores blank input and any restore while a SQL write is running.
            if (CurrentDbBlkInfo == null || string.IsNullOrWhiteSpace(sql) || _sqlWriting) return;
            todos.Checked = false;
            sqltxt.Text = sql;
            sqltxt.Focus();
            sqltxt.SelectionStart = sqltxt.TextLength;
        }
        /// <summary>
        /// Identifiers are quoted by the caller's function, which `ReadDistinctValues` supplies as
        /// the engine's `EscapeIdentifier`.
        /// </summary>
        private static string DistinctValuesSql(DbBlkInfo table, string field, Func<string, string> quote)
            => $"SELECT DISTINCT {quote(field)} FROM {quote(table.NombreTablaBlks)} " +
               $"ORDER BY {quote(field)}";
        /// <summary>
        /// Invariant culture makes 1.5 render as 1.5 whatever the locale; a null result becomes "".
        /// </summary>
        private static string PossibleValueText(object value)
            => Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) ?? "";
        private static List<string> ReadDistinctValues(DbBlkInfo table, string field)
        {
            using var engine = DatabaseEngineFactory.Create(table);
            using var reader = engine.ExecuteReader(
                DistinctValuesSql(table, field, engine.EscapeIdentifier));
            var values = new List<string>();
            // DBNull rows are skipped, so the list can be one shorter than the number of distinct
            // values.
            while (reader.Read())
                if (reader[0] is not DBNull) values.Add(PossibleValueText(reader[0]));
            return values;
        }
        private async Task LoadDistinctValuesAsync()
        {
            // Returns without any message while another read, a job or a SQL write is running, or
            // when no table or column is selected.
            if (_readingQueryValues || _trabajando || _sqlWriting ||
                CurrentDbBlkInfo == null ||
                campossel.SelectedItem is not DbColumnInfo selectedField) return;
            var table = CurrentDbBlkInfo;
            var field = selectedField.Name;
            _readingQueryValues = true;
            RefreshQueryMemory();
            estado.Text = TranslateBlockForm("Sql.ValuesReading");
            bool acquired = false;
            try
            {
                // The gate is shared with `CountQueryAsync`, so only one of these database reads
                // runs at a time.
                await _oleDbGate.WaitAsync();
                acquired = true;
                var values = await Task.Run(() => _distinctValuesReader(table, field));
                // Results are dropped if the form closed or the table or field changed during the
                // read. This return still runs the finally block.
                if (IsDisposed || Disposing || CurrentDbBlkInfo != table ||
                    campossel.SelectedItem is not DbColumnInfo currentField ||
                    currentField.Name != field) return;
                posibles.BeginUpdate();
                try
                { posibles.Items.Clear(); posibles.Items.AddRange([.. values.Cast<object>()]); }
                finally { posibles.EndUpdate(); }
                if (posibles.Items.Count > 0)
                {
                    posibles.SelectedIndex = 0;
                    posibles.Focus();
                    // Drops the list open only while the form is visible.
                    posibles.DroppedDown = Visible;
                }
                estado.Text = "";
            }
            catch (Exception ex)
            {
                if (!IsDisposed && !Disposing)
                    estado.Text = LocalizationService.T(
                        "FrmBlockSelect", "Sql.QueryFailed", ex.Message);
            }
            finally
            {
                // `acquired` keeps the gate from being released when `WaitAsync` never completed.
                if (acquired) _oleDbGate.Release();
                _readingQueryValues = false;
                if (!IsDisposed && !Disposing)
                {
                    // Clears only the reading message, so an error text set in catch stays
                    // visible.
                    if (estado.Text == TranslateBlockForm("Sql.ValuesReading"))
                        estado.Text = "";
                    RefreshQueryMemory();
                }
            }
        }
        /// <summary>
        /// Counts the blocks matching the condition in `sqltxt` and records the SQL in history once
        /// the count succeeds. It runs under the same gate and busy-flag rules as the
        /// distinct-value read.
        /// </summary>
        private async Task CountQueryAsync()
        {
            if (CurrentDbBlkInfo == null || _countingQuery || _sqlWriting || _trabajando) return;
            var table = CurrentDbBlkInfo;
            var sql = sqltxt.Text;
            bool acquired = false;
            _countingQuery = true;
            RefreshQueryMemory();
            estado.Text = TranslateBlockForm("Status.CountingBlocks");
            try
            {
                // Inside the try, so a failure while extracting the condition is also shown as a
                // query error.
                var condition = BlockDatabaseUpdater.SelectionCondition(sql);
                await _oleDbGate.WaitAsync();
                acquired = true;
                // An empty condition is passed as null.
                var total = await Task.Run(() => _queryCounter(
                    table,
                    condition.Length == 0 ? null : condition));
                if (IsDisposed || Disposing) return;
                // Remembered under the table captured at the start, even if the user has since
                // switched tables; the count is shown only if that table is still current.
                RememberBlockSql(table, sql);
                if (CurrentDbBlkInfo == table)
                    MostrarMensajeTemporal(
                        LocalizationService.T(
                            "FrmBlockSelect",
                            "Status.BlocksToRead",
                            total),
                        6);
            }
            catch (Exception ex)
            {
                if (!IsDisposed && !Disposing)
                    estado.Text = LocalizationService.T(
                        "FrmBlockSelect",
                        "Sql.QueryFailed",
                        ex.Message);
            }
            finally
            {
                if (acquired) _oleDbGate.Release();
                _countingQuery = false;
                if (!IsDisposed && !Disposing) RefreshQueryMemory();
            }
        }
        private string SqlT(string key, params object[] values)
            => LocalizationService.T("FrmBlockSelect", key, values);
        /// <summary>
        /// Shrinks the value box by 38 pixels to fit the 32-pixel formula button plus a 6-pixel
        /// gap. The button is right-anchored beside it in the same parent. Delete calls
        /// `RunSqlOperation` with false and update with true. The confirmation dialog defaults to
        /// No.
        /// </summary>
        private void ConfigureSqlEditing()
        {
            valuenew.Width -= 38;
            _formulaButton.SetBounds(valuenew.Right + 6, valuenew.Top, 32, valuenew.Height);
            _formulaButton.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            valuenew.Parent!.Controls.Add(_formulaButton);
            _formulaTips = new ToolTip(components);
            _formulaButton.Click += (_, _) => EditSqlFormula();
            camposcambio.SelectedIndexChanged += (_, _) => UpdateFormulaButton();
            UpdateFormulaButton();
            deleteinsql.Click += async (_, _) => await RunSqlOperation(false);
            fieldchangeinsql.Click += async (_, _) => await RunSqlOperation(true);
            _confirmSqlOperation = message =>
            { return MessageBox.Show(this, message, TranslateBlockForm("MessageBox.Title"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                MessageBoxDefaultButton.Button2) == DialogResult.Yes; };
            _showSqlMessage = (message, icon) => MessageBox.Show(this, message,
                TranslateBlockForm("MessageBox.Title"),
                MessageBoxButtons.OK, icon);
        }
        private void ApplySqlEditingLocalization()
        {
            deleteinsql.Text = SqlT("Edit.DeleteButton");
            fieldchangeinsql.Text = SqlT("Edit.UpdateButton");
            camposcambio.AccessibleName = SqlT("Edit.ChangeField");
            valuenew.AccessibleName = SqlT("Edit.NewValue");
            valuenew.PlaceholderText = SqlT("Edit.NewValueHint");
            valuenew.AccessibleDescription = SqlT("Edit.NewValueHint");
            sqltxt.AccessibleName = SqlT("Edit.Condition");
            // Sets the label between field and value to an equals sign.
            label5.Text = "=";
            _formulaButton.AccessibleName = RMFreeForms.DatabaseFormulaDialog.T("Open");
            _formulaTips?.SetToolTip(_formulaButton, _formulaButton.AccessibleName);
            UpdateFormulaButton();
        }
        /// <summary>
        /// The formula button is enabled only when no SQL write is running, a table is selected,
        /// and the chosen change field is numeric per `DatabaseNumericFormula.IsNumeric`.
        /// </summary>
        private void UpdateFormulaButton()
            => _formulaButton.Enabled = !_sqlWriting && CurrentDbBlkInfo != null &&
                camposcambio.SelectedItem is DbColumnInfo field &&
                DatabaseNumericFormula.IsNumeric(field);
        private void EditSqlFormula()
        {
            // Repeats the enable conditions, so the dialog never opens without a table.
            if (!_formulaButton.Enabled || CurrentDbBlkInfo == null) return;
            using var dialog = new RMFreeForms.DatabaseFormulaDialog(
                _currentSchema, CurrentDbBlkInfo.TipoDb, valuenew.Text, _darkMode,
                null);
            // The value box is seeded with its current text and replaced only on OK.
            if (dialog.ShowDialog(this) == DialogResult.OK)
            {
                valuenew.Text = dialog.Formula;
                valuenew.Focus();
            }
        }
        private void PopulateSqlChangeFields()
        {
            // Clearing `DataSource` first makes the combo rebind to the newly filtered schema
            // list.
            camposcambio.DataSource = null;
            camposcambio.DisplayMember = nameof(DbColumnInfo.Name);
            camposcambio.DataSource = _currentSchema
                .Where(BlockDatabaseUpdater.CanUpdateSqlField).ToList();
            // Leaves no field preselected and clears the old value.
            camposcambio.SelectedIndex = -1;
            valuenew.Clear();
        }
        /// <summary>
        /// Walks depth first and lazily, yielding each matching control before its descendants;
        /// children of matching containers are visited too.
        /// </summary>
        private static IEnumerable<Control> SqlInputControls(Control parent)
        {
            foreach (Control control in parent.Controls)
            {
                if (control is Button or TextBox or ComboBox or CheckBox or DataGridView)
                    yield return control;
                foreach (var child in SqlInputControls(control)) yield return child;
            }
        }
    }
}
