/*
 * Audits a batch snapshot of drillholes, shows the findings in a grid, and lets the user repair
 * them, merge lithology, save the edits and print a report. The base form loads the snapshot and
 * calls Loaded, which runs RefreshAudit. RefreshAudit runs the verifier with the two threshold
 * values and rebuilds the grid. Repair maps the selected grid row back to its finding and writes
 * any edits into the snapshot's table drafts. Saving verifies again, commits, reloads the snapshot
 * and audits it once more. The history list and the first audit's text feed the printed report.
 */
using RMFreeCore;

using RMFreeCore.Data;
using RMFreeCore.Data.Factory;
using RMFreeCore.Models;
using System.Data;
using System.Drawing.Printing;

namespace RMFreeForms;

public sealed class SondeoBatchAuditDialog : SondeoBatchForm
{
    /// <summary>
    /// Set only by the first successful RefreshAudit, because of the ??= there, so the report can
    /// set the starting state against the current one.
    /// </summary>
    private string? initialReport;
    private readonly DataGridView issues = Grid(true);
    private readonly NumericUpDown min = new() { DecimalPlaces = 3, Minimum = 0, Maximum = 1000, Value = .1m, Width = 85 };
    private readonly NumericUpDown max = new() { DecimalPlaces = 2, Minimum = .001m, Maximum = 1000000, Value = 5, Width = 85 };
    private readonly CheckBox merge = new() { Text = T("SuggestMerge"), AutoSize = true, Checked = true };
    private readonly List<string> history = [];
    /// <summary>
    /// A finding's position in this list is stored in each grid row's hidden __index column. The
    /// list is replaced on every refresh, together with the grid rows.
    /// </summary>
    private List<SondeoAuditFinding> findings = [];
    public SondeoBatchAuditDialog(SondeoDataSourceContext source, IEnumerable<int> ids,bool dark) : base(source, ids, dark, "Audit",false)
    {
        body.Controls.Add(issues);
        tools.Controls.Add(new Label { Text = T("ShortThreshold"), AutoSize = true, Padding = new Padding(0, 8, 0, 0) });
        tools.Controls.Add(min);
        tools.Controls.Add(new Label { Text = T("LongThreshold"), AutoSize = true, Padding = new Padding(0, 8, 0, 0) });
        tools.Controls.Add(max);
        tools.Controls.Add(merge);
        tools.Controls.Add(Tool("Verify", (_, _) => RefreshAudit()));
        tools.Controls.Add(Tool("Repair", (_, _) => Repair()));
        tools.Controls.Add(Tool("Merge", (_, _) =>
        {
            if (snapshot is null) return;
            try
            {
                // With the merge checkbox cleared, the button only shows the suggestion text and
                // changes nothing.
                if (!merge.Checked) { status.Text = T("SuggestMerge"); return; }
                var n = SondeoBatchAudit.MergeLithology(snapshot);
                history.Add(T("Merged", n));
                RefreshAudit();
            }
            catch (Exception ex) { status.Text = T("Failed", T(ex.Message)); }
        }));
        tools.Controls.Add(Tool("PrintAudit", (_, _) => PrintAudit()));
        body.Controls.Add(tools);
        Theme(body);
        issues.CellDoubleClick += (_, e) => { if (e.RowIndex >= 0) Repair(); };
        apply.Text = T("SaveRepairs");
        apply.Click += async (_, _) => await Work(async () =>
        {
            if (snapshot is null) return;
            // Verification runs again with the current thresholds before committing, so a save is
            // refused while any finding still has Error severity.
            if (SondeoBatchAudit.Verify(snapshot, (double)min.Value, (double)max.Value, merge.Checked).Any(f => f.Severity == "Error")) throw new ArgumentException("RepairErrorsFirst");
            if (snapshot.ChangedRows == 0) throw new ArgumentException("NoChanges");
            await Commit();
            committedDraft = false;
            history.Add(T("Saved"));
            // The snapshot is reloaded from the source after the commit, so ChangedRows and the
            // findings reflect the saved data.
            snapshot = await Task.Run(() => SondeoBatchService.Load(source, ids, false, cancellation.Token));
            RefreshAudit();
        });
        CompleteBatchLayout();
    }
    protected override void Loaded() => RefreshAudit();
    private void RefreshAudit()
    {
        if (snapshot is null) return;
        try
        {
            findings = SondeoBatchAudit.Verify(snapshot, (double)min.Value, (double)max.Value, merge.Checked);
            // ??= keeps the audit from the dialog's first refresh; later refreshes only change the
            // current findings.
            initialReport ??= FindingText();
            var rows = new DataTable();
            foreach (var c in new[] { "Severity", "Hole", "Issue", "Table", "From", "To" }) rows.Columns.Add(T(c), typeof(string));
            // The hidden index survives grid sorting, because the sort reorders the bound view and
            // not the finding positions.
            rows.Columns.Add("__index", typeof(int));
            for (var i = 0; i < findings.Count; i++)
            {
                var f = findings[i];
                // From and To are shown with two decimals, and a null depth leaves the cell empty
                // through the ?. operator.
                rows.Rows.Add(T(f.Severity), f.Hole, T("Audit." + f.Code), f.Table, f.From?.ToString("0.00"), f.To?.ToString("0.00"), i);
            }
            issues.DataSource = rows;
            issues.Columns["__index"].Visible = false;
            DrillholeDialogLayout.GridHeaders(issues);
            status.Text = T("AuditSummary", findings.Count(f => f.Severity == "Error"), findings.Count(f => f.Severity == "Warning"), snapshot.ChangedRows);
        }
        catch (Exception ex) { status.Text = T("Failed", T(ex.Message)); }
    }
    private void Repair()
    {
        // Nothing happens when there is no current row or the row is not bound to a DataRowView.
        if (snapshot is null || issues.CurrentRow?.DataBoundItem is not DataRowView view) return;
        var f = findings[(int)view.Row["__index"]];
        try
        {
            if (f.Code == "MergeLithology")
            {
                if (!merge.Checked) return;
                var m = SondeoBatchAudit.MergeLithology(snapshot);
                history.Add(T("Merged", m)); RefreshAudit(); return;
            }
            // Survey-end findings are repaired directly on the snapshot without opening the row
            // editor.
            if (f.Code is "NoZeroStation" or "ExtendSurvey")
            {
                SondeoBatchAudit.RepairSurveyEnd(snapshot, f);
                history.Add(T("Repaired", f.Hole, T("Audit." + f.Code)));
                RefreshAudit();
                return;
            }
            // The finding's table must exist in the snapshot. Findings marked not repairable go to
            // manual repair, except MissingSurvey, which still opens the editor.
            if (!snapshot.Tables.TryGetValue(f.Table, out var table)
                || (!f.Repairable && f.Code != "MissingSurvey")) { status.Text = T("ManualRepair"); return; }
            // Gathers the finding's row and its related row and drops negative indexes and
            // unresolved rows. For example, Row 4 with Related null gives [4, -1], then [4].
            var rowsToEdit = new[] { f.Row, f.Related ?? -1 }.Where(i => i >= 0).Select(i => table.Row(i)).Where(r => r is not null).Cast<DataRow>().ToArray();
            using var dialog = new SondeoAuditRowsDialog(
                table,
                rowsToEdit,
                f.HoleId, f.Hole, dark,
                f.Code == "Overlap",
                f.Code == "MissingSurvey");
            if (dialog.ShowDialog(this) != DialogResult.OK) return;
            // Values are copied by the draft's column names, so each result row must carry every
            // draft column.
            foreach (DataRow e in dialog.Result.Rows)
            {
                // A result row without __recmin_row is new and is appended to the draft. Other
                // result rows overwrite the existing row at that index.
                if (e.IsNull("__recmin_row"))
                {
                    var r = table.Draft.NewRow();
                    foreach (DataColumn c in table.Draft.Columns) r[c.ColumnName] = e[c.ColumnName];
                    table.Draft.Rows.Add(r);
                    continue;
                }
                // An index that no longer resolves throws "Changed", which the catch below shows
                // in the status text.
                var row = table.Row(Convert.ToInt32(e["__recmin_row"]))
                    ?? throw new ArgumentException("Changed");
                foreach (DataColumn c in table.Draft.Columns) row[c.ColumnName] = e[c.ColumnName];
            }
            history.Add(T("Repaired", f.Hole, T("Audit." + f.Code)));
            RefreshAudit();
        }
        catch (Exception ex) { status.Text = T("Failed", T(ex.Message)); }
    }
    private string FindingText() => T("Thresholds", min.Value, max.Value) + Environment.NewLine + string.Join(Environment.NewLine, findings.Select(f => $"{T(f.Severity)} | {f.Hole} | {f.Table} | {f.From?.ToString("0.00")}–{f.To?.ToString("0.00")} | " + T("Audit." + f.Code)));
    /// <summary>
    /// The report holds a scope header, the time, the first and current audits, the repair history,
    /// and a note on whether unsaved changes remain.
    /// </summary>
    public string ReportText() => T("Audit") + Environment.NewLine + T("Scope",ids.Length,source.Deposit?.Nombre??"") + Environment.NewLine + DateTime.Now.ToString("g") + Environment.NewLine + T("InitialAudit") + Environment.NewLine + initialReport + Environment.NewLine + T("CurrentAudit") + Environment.NewLine + FindingText() + Environment.NewLine + T("RepairHistory") + Environment.NewLine + string.Join(Environment.NewLine, history) + Environment.NewLine + (snapshot?.ChangedRows > 0 ? T("Pending") : T("NoPending"));
    private void PrintAudit()
    {
        try
        {
            var report = ReportText();
            var offset = 0;
            using var document = new PrintDocument { DocumentName = T("Audit") };
            using var font = new Font("Segoe UI", 10);
            // Resetting offset at BeginPrint makes every rendering, whether preview or real print,
            // start again from the first character.
            document.BeginPrint += (_, _) => offset = 0;
            document.PrintPage += (_, e) =>
            {
                // Measures how many characters fit in the margin box. For example, if 2100 of 5000
                // fit, page one draws characters 0 to 2099, offset becomes 2100, and another page
                // follows.
                e.Graphics.MeasureString(report[offset..], font, e.MarginBounds.Size, StringFormat.GenericTypographic, out int charsPrinted, out int _);
                e.Graphics.DrawString(report.Substring(offset, charsPrinted), font, Brushes.Black, e.MarginBounds, StringFormat.GenericTypographic);
                offset += charsPrinted;
                e.HasMorePages = offset < report.Length;
            };
            using var preview = new PrintPreviewDialog { Document = document, Width = 1050, Height = 760 };
            preview.ShowDialog(this);
        }
        catch (Exception ex) { status.Text = T("Failed", ex.Message); }
    }
}
