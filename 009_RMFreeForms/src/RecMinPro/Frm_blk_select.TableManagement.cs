/*
 * Runs SQL update and delete operations on block data, and adds edit, delete and clone commands
 * for block tables to the grid's context menu. RunSqlOperation and ManageTable both lock the form
 * while their work runs as a background task, then reload table info and SQL lists through
 * leer_blktabla_info and LeerSqls. The flags _sqlWriting, managingTable and _trabajando are shared
 * state: they stop a second operation from starting, keep the form from closing, and disable the
 * table menu through UpdateTableManagementMenu. ConfigureTableManagement inserts the menu items
 * and wires their handlers, so it has to run before those commands do anything.
 */
using System.Data;
using System.Data.Common;
using System.Runtime.InteropServices;
using GalvaRo;
using RecMinPro;
using RMFreeCore.Configuration;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Localization;
using RMFreeCore.Models;
using RMFreeCore.Services;
using RMFreeForms;
using GarmeRen;
using MelviLor;

namespace RecMinPro
{
    public partial class Frm_blk_select : Form
    {
        async Task RunSqlOperation(bool updating)
        {
            // A call that arrives while an earlier SQL write is still running does nothing, so two
            // writes cannot overlap.
            if (_sqlWriting)
            {
                return;
            }

            // Without a factory the context stays null.
            var context = _sqlContextFactory?.Invoke();
            // In dark mode with a context, the work goes to DarkSqlResultDialog once the travel
            // step is done, and the method returns before the count, validation and confirmation
            // steps below.
            if (_darkMode && context != null)
            {
                var style = bar1.Style;
                // Each sibling control's enabled state is recorded so the finally block can put
                // back exactly what was enabled before, instead of turning everything on.
                var previousControls = Parent?.Controls.Cast<Control>().ToDictionary(control => control, control => control.Enabled)
                    ?? new Dictionary<Control, bool>();
                // The travel directory is the deposit directory plus "blks", so "dep" gives
                // "dep\blks"; it is null when there is no deposit or its directory is empty.
                var travelDirectory = CurrentDepositInfo?.Directorio is { Length: > 0 } directory
                    ? Path.Combine(directory, "blks")
                    : null;
                _sqlWriting = true;
                bar1.Style = ProgressBarStyle.Marquee;
                Enabled = false;
                foreach (var control in previousControls.Keys)
                {
                    control.Enabled = false;
                }

                try
                {
                    // _blockTravel.Run runs on a worker thread before the dialog opens, and the
                    // lists are reloaded only when the dialog closes with OK.
                    await Task.Run(() => _blockTravel.Run(travelDirectory));
                    using var dialog = new DarkSqlResultDialog(updating, _sqlUpdater, context);
                    if (dialog.ShowDialog(this) == DialogResult.OK)
                    {
                        leer_blktabla_info();
                        LeerSqls();
                    }
                }
                finally
                {
                    // The flag, the bar style and every recorded enabled state come back even if
                    // Run or the dialog throws.
                    _sqlWriting = false;
                    bar1.Style = style;
                    Enabled = true;
                    foreach (var control in previousControls)
                    {
                        control.Key.Enabled = control.Value;
                    }
                }
                return;
            }

            var sql = sqltxt.Text;
            // The current SQL text's matches are counted on a worker thread; with zero matches the
            // user sees an information box and nothing is changed.
            if (await Task.Run(() => _sqlUpdater.CountSqlMatches(context!, sql)) == 0)
            {
                MessageBox.Show(this, RMFreeForms.TxtIO.Text("BlockSqlNoMatches"), Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            var expression = valuenew.Text.Trim();
            // An update with no expression and no chosen field only shows a prompt on the status
            // line.
            if (updating && string.IsNullOrWhiteSpace(expression) && camposcambio.SelectedItem is not DbColumnInfo)
            {
                estado.Text = RMFreeForms.TxtIO.Text("BlockSqlSelectModelField");
                return;
            }

            if (updating && camposcambio.SelectedItem is DbColumnInfo fieldForValidation)
            {
                // With a blank expression, the untrimmed text is checked as a literal value for
                // the field; otherwise the trimmed text is checked as an expression. Any non-blank
                // message stops the operation.
                string? validationMessage = string.IsNullOrWhiteSpace(expression)
                    ? _sqlUpdater.ValidateValue(fieldForValidation, valuenew.Text)
                    : _sqlUpdater.ValidateExpression(fieldForValidation, expression);
                if (!string.IsNullOrWhiteSpace(validationMessage))
                {
                    estado.Text = validationMessage;
                    return;
                }
            }

            var operationLabel = updating ? RMFreeForms.TxtIO.Text("BlockSqlUpdateOperation") : RMFreeForms.TxtIO.Text("BlockSqlDeleteOperation");
            // Button2 is No, so pressing Enter declines the destructive operation.
            if (MessageBox.Show(this, RMFreeForms.TxtIO.Format("BlockSqlConfirmMessage", operationLabel), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) != DialogResult.Yes)
            {
                return;
            }

            string? travelDir = CurrentDepositInfo?.Directorio is { Length: > 0 } dir
                ? Path.Combine(dir, "blks")
                : null;

            // Each prior state is saved, so the finally block restores those values rather than
            // forcing the controls on.
            var oldEnabled = Enabled;
            var oldTableEnabled = DGW1.Enabled;
            var oldReadEnabled = leer_bloques.Enabled;
            var oldStyle = bar1.Style;
            _sqlWriting = true;
            Enabled = false;
            DGW1.Enabled = false;
            leer_bloques.Enabled = false;
            bar1.Style = ProgressBarStyle.Marquee;
            estado.Text = RMFreeForms.TxtIO.Text("BlockSqlAutotravelMessage");
            estado.Text = RMFreeForms.TxtIO.Text("BlockSqlAutotravelMessage");
            // DoEvents handles pending messages so the status text and the marquee are drawn
            // before the awaited work starts.
            Application.DoEvents();

            BlockDatabaseSqlResult result;
            try
            {
                await Task.Run(() => _blockTravel.Run(travelDir));
                estado.Text = RMFreeForms.TxtIO.Text("BlockSqlMessage");
                estado.Text = operationLabel;
                Application.DoEvents();

                // The selected item is cast only for updates; a delete passes no field.
                DbColumnInfo? field = updating ? (DbColumnInfo)camposcambio.SelectedItem! : null;
                object value = valuenew.Text;
                // A blank expression leads to an update with the literal text, a non-blank one to
                // an update with the expression, and a delete call when not updating.
                result = await Task.Run(() => updating
                    ? string.IsNullOrWhiteSpace(expression)
                        ? _sqlUpdater.UpdateSqlField(context, sql, field!, value)
                        : _sqlUpdater.UpdateSqlFieldExpression(context, sql, field!, expression)
                    : _sqlUpdater.DeleteSql(context, sql));
            }
            finally
            {
                // The UI is restored even if a step throws; the exception then propagates, and the
                // reporting below does not run.
                _sqlWriting = false;
                bar1.Style = oldStyle;
                Enabled = oldEnabled;
                DGW1.Enabled = oldTableEnabled;
                leer_bloques.Enabled = oldReadEnabled;
            }

            // When ErrorCount is above zero, each error is added on its own line after the
            // summary; with zero the suffix is empty.
            var errorSuffix = result.ErrorCount == 0
                ? string.Empty
                : "\r\n" + string.Join("\r\n", result.Errors);
            var sqlMessage = $"{RMFreeForms.TxtIO.Text("BlockSqlMessage")}\r\n{RMFreeForms.TxtIO.Format("BlockSqlExecutedMessage", operationLabel)}"
                + $" ({RMFreeForms.TxtIO.Format("BlockSqlRowsMessage", result.Message)}).{errorSuffix}";
            // On failure the status shows the label, a dash and result.Message.
            var resultMessage = result.Success ? operationLabel : $"{operationLabel} - {result.Message}";
            estado.Text = sqlMessage;
            estado.Text = resultMessage;
            Invalidate();
            // Table info and SQL lists are reloaded before the results form opens, so the grid
            // already reflects the write.
            leer_blktabla_info();
            LeerSqls();
            var form = new Frm_SQLResultados(updating, sqlMessage, resultMessage);
            form.ShowDialog(this);
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Closing is refused while a SQL write runs, so the form cannot close under the
            // background task.
            if (_sqlWriting)
            {
                e.Cancel = true;
            }
            base.OnFormClosing(e);
        }

        void ConfigureTableManagement()
        {
            editTable.Text = BlockTableEditorDialog.T("EditTitle");
            deleteTable.Text = BlockTableEditorDialog.T("DeleteTable");
            cloneTable.Text = BlockTableEditorDialog.T("CloneTitle");
            // Each item goes in at index 0 in turn, which puts delete, edit, clone and then the
            // separator at the top of the existing menu.
            ContextMenuStrip2.Items.Insert(0, new ToolStripSeparator());
            ContextMenuStrip2.Items.Insert(0, cloneTable);
            ContextMenuStrip2.Items.Insert(0, editTable);
            ContextMenuStrip2.Items.Insert(0, deleteTable);
            // ManageTable checks only for "delete" and "clone"; any other string takes the edit
            // path.
            editTable.Click += async (_, _) => await ManageTable("edit");
            deleteTable.Click += async (_, _) => await ManageTable("delete");
            cloneTable.Click += async (_, _) => await ManageTable("clone");
            DGW1.CellMouseDown += (_, e) =>
            {
                // A right-click on a data row selects that row first, so the menu acts on it; a
                // click on the row header (column -1) selects the row's first cell. Nothing
                // changes while a table operation runs.
                if (e.Button == MouseButtons.Right && e.RowIndex >= 0 && !managingTable)
                {
                    DGW1.ClearSelection();
                    DGW1.CurrentCell = DGW1.Rows[e.RowIndex].Cells[e.ColumnIndex < 0 ? 0 : e.ColumnIndex];
                    DGW1.Rows[e.RowIndex].Selected = true;
                }
            };
            FormClosing += (_, e) =>
            {
                // Closing is also refused while a table operation is in progress.
                if (managingTable)
                {
                    e.Cancel = true;
                }
            };
        }

        void UpdateTableManagementMenu()
        {
            // All three items share one state: they are enabled only when no table operation, grid
            // work or SQL write is running and exactly one row is selected whose current row
            // carries a DbBlkInfo tag.
            deleteTable.Enabled = cloneTable.Enabled = editTable.Enabled = !managingTable && !_trabajando && !_sqlWriting
                && DGW1.SelectedRows.Count == 1 && DGW1.CurrentRow?.Tag is DbBlkInfo;
        }

        async Task ManageTable(string operation)
        {
            // The menu state is worked out again here so that a stale enabled item cannot start an
            // operation; editTable.Enabled stands for all three items.
            UpdateTableManagementMenu();
            if (!editTable.Enabled || DGW1.CurrentRow?.Tag is not DbBlkInfo info)
            {
                return;
            }

            // The form and grid are locked before the background read; the finally block unlocks
            // them on every exit, including the early returns.
            managingTable = true;
            Enabled = false;
            DGW1.Enabled = false;
            leer_bloques.Enabled = false;
            UseWaitCursor = true;
            try
            {
                var manager = new BlockTableManager();
                // The table is read into a snapshot on a worker thread; the row count shown and
                // the later delete or edit use this snapshot.
                BlockTableSnapshot snapshot = await Task.Run(() => manager.Read(info));
                UseWaitCursor = false;

                if (operation == "delete")
                {
                    // For MDB and Esri the confirmation shows the database file path; for any
                    // other type, MDBFREE included, it shows the host and the geodata database.
                    var location = info.TipoDb is BlockDatabaseType.MDB or BlockDatabaseType.Esri
                        ? Path.Combine(info.Directorio, info.NombreDbBlks)
                        : info.Conexion.Host + " / " + info.GeodataDb;
                    if (MessageBox.Show(this, BlockTableEditorDialog.T("ConfirmDeleteTable", info.NombreTablaBlks, snapshot.Rows, location),
                        deleteTable.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) != DialogResult.Yes)
                    {
                        return;
                    }

                    UseWaitCursor = true;
                    // The table is deleted before the in-memory lists change, so if Delete throws,
                    // the catch reports the error and the grid keeps its rows.
                    await Task.Run(() => manager.Delete(snapshot));
                    // _trabajando stays set while rows are removed, which also keeps the table
                    // menu disabled.
                    _trabajando = true;
                    try
                    {
                        DGW1.ClearSelection();
                        // Every matching entry is removed, not just the first, first from the
                        // backing list and then from the grid.
                        list_DB_BLKs.RemoveAll(db => SonMismaTablaDeBloques(db, info));

                        // The loop runs backwards so that RemoveAt does not shift the indices of
                        // rows still to be checked.
                        for (int rowIndex = DGW1.Rows.Count - 1; rowIndex >= 0; rowIndex--)
                        {
                            if (DGW1.Rows[rowIndex].Tag is DbBlkInfo row && SonMismaTablaDeBloques(row, info))
                            {
                                DGW1.Rows.RemoveAt(rowIndex);
                            }
                        }
                    }
                    finally
                    {
                        _trabajando = false;
                    }

                    // The current table, the schema and the field lists are cleared so that
                    // nothing refers to the deleted table.
                    ClearDeletedTableSelection();
                    return;
                }

                // The form is enabled again before the editor opens with it as owner; the grid and
                // the read button stay disabled until the finally block.
                Enabled = true;
                // The editor receives the clone flag and the blks subfolder of the current
                // deposit, or null when there is no deposit.
                using var editor = new BlockTableEditorDialog(snapshot, operation == "clone", _darkMode, manager,
                    CurrentDepositInfo is null
                        ? null
                        : Path.Combine(CurrentDepositInfo.Directorio, "blks"));
                // Cancel, or OK with no result, ends the operation without a refresh.
                if (editor.ShowDialog(this) != DialogResult.OK || editor.Result is not { } result)
                {
                    return;
                }

                if (operation == "clone")
                {
                    // Only a clone is added to the list.
                    AñadirDbBlkALaLista(result);
                }

                DGW1.ClearSelection();
                // The first grid row naming the resulting table becomes current, so the reload
                // below starts from the edited or cloned table.
                foreach (DataGridViewRow row in DGW1.Rows)
                {
                    if (row.Tag is DbBlkInfo item && SonMismaTablaDeBloques(item, result))
                    {
                        DGW1.CurrentCell = row.Cells[0];
                        row.Selected = true;
                        break;
                    }
                }

                leer_blktabla_info();
                LeerSqls();
                if (operation == "clone")
                {
                    // This is called only after a clone.
                    GuardarOtrasBasesAccess();
                }
            }
            catch (Exception ex)
            {
                // A failure in the read, delete, editing or reload is shown as an error box and
                // does not reach the click handler.
                MessageBox.Show(this, BlockTableEditorDialog.Error(ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // This runs on every exit, cancelled confirmations included, and then works out
                // the menu state again.
                managingTable = false;
                Enabled = true;
                DGW1.Enabled = true;
                leer_bloques.Enabled = true;
                UseWaitCursor = false;
                UpdateTableManagementMenu();
            }
        }

        void ClearDeletedTableSelection()
        {
            // The grid selection and the current table state are reset, then the field summary and
            // the SQL change fields are rebuilt from that empty state.
            DGW1.CurrentCell = null;
            DGW1.ClearSelection();
            CurrentDbBlkInfo = null;
            CurrentBlkInfo = null;
            _currentSchema.Clear();
            ClearModelFieldsSummary();
            PopulateSqlChangeFields();
        }

        /// <summary>
        /// Looks up the key in the "BlockModelFields" localization section.
        /// </summary>
        internal static string UI(string key) => LocalizationService.T("BlockModelFields", key);
    }
}
