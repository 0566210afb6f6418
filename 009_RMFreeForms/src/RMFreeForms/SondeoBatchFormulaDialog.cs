/*
 * Runs a user-written formula over the intervals of the chosen holes and saves the result into an
 * existing element column or a newly created one. Loaded fills both element lists and seeds the
 * formula; picking from the element list inserts a bracketed reference at the caret. Preview
 * evaluates the formula on a worker thread and records the exact text and missing-as-zero setting
 * it used. Editing either input clears that record, and apply refuses to run until a fresh preview
 * matches. Apply validates, asks for confirmation, then ApplyFormula optionally creates the
 * element, reloads and checks the rows, writes the column and commits.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using RMFreeCore.Data.Factory;
using RMFreeCore.Models;

namespace RMFreeForms;

/// <summary>
/// Formula dialog.
/// </summary>
public sealed partial class SondeoBatchFormulaDialog : SondeoBatchForm
{
    /// <summary>
    /// The target list picks the column that is written, while the element list only inserts
    /// references into the formula text.
    /// </summary>
    private readonly ComboBox target;
    private readonly ComboBox element;
    private readonly TextBox formula;
    private readonly TextBox name;
    private readonly TextBox unit;
    private readonly CheckBox create;
    private readonly CheckBox zero;
    private readonly DataGridView preview;
    /// <summary>
    /// These hold the inputs of the last successful preview; a null expression means there is no
    /// valid preview, so apply asks for one.
    /// </summary>
    private string? previewExpression;
    private bool previewZero;

    public SondeoBatchFormulaDialog(SondeoDataSourceContext source, IEnumerable<int> ids, bool dark) : base(source, ids, dark, "Formula", false)
    {
        target = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
        element = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
        formula = new TextBox { Multiline = true, Height = 64, ScrollBars = ScrollBars.Vertical };
        name = new TextBox { Enabled = false };
        unit = new TextBox { Enabled = false };
        create = new CheckBox { Text = T("NewElement"), AutoSize = true };
        zero = new CheckBox { Text = T("MissingZero"), AutoSize = true };
        preview = Grid();
        var form = new TableLayoutPanel { Dock = DockStyle.Top, ColumnCount = 2, AutoSize = true };
        form.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 30));
        form.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 70));
        Field(form, 0, T("Target"), target);
        Field(form, 1, "", create);
        Field(form, 2, T("Name"), name);
        Field(form, 3, T("Unit"), unit);
        Field(form, 4, T("Element"), element);
        // Rows 0 to 4 are filled by Field, so the count is raised to 6 before the formula label
        // and box are placed by hand in row 5.
        form.RowCount = 6;
        form.RowStyles.Add(new RowStyle(SizeType.AutoSize));
        form.Controls.Add(new Label { Text = T("Formula"), Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft }, 0, 5);
        formula.Dock = DockStyle.Fill;
        form.Controls.Add(formula, 1, 5);
        tools.Controls.Add(zero);
        tools.Controls.Add(Tool("Preview", PreviewClick));
        body.Controls.Add(preview);
        body.Controls.Add(tools);
        body.Controls.Add(form);
        // SelectionChangeCommitted fires only on a user choice, so binding the list in Loaded does
        // not insert any text.
        element.SelectionChangeCommitted += ElementCommitted;
        create.CheckedChanged += CreateCheckedChanged;
        formula.TextChanged += FormulaTextChanged;
        zero.CheckedChanged += ZeroCheckedChanged;
        apply.Click += ApplyClick;
        Theme(body);
        CompleteBatchLayout();
    }

    /// <summary>
    /// A new element is added to the catalogue first and the holes are read again, which must
    /// give the same rows with the new column empty; then the formula fills the column and is saved.
    /// </summary>
    private async Task ApplyFormula(SondeoBatchElement? selected, string expression, string newName, string newUnit, bool newField, bool missingZero)
    {
        // When a new element is requested, selected can be null and column is replaced by the
        // created element's column below.
        var column = selected?.Column;
        if (newField)
        {
            var added = await Task.Run(() => SondeoAnalysisFormula.CreateElement(source, newName, newUnit));
            var reloaded = await Task.Run(() => SondeoBatchService.Load(source, ids, false, cancellation.Token));
            // The old snapshot is compared with the reloaded one before it is replaced, so the
            // formula lands on the same rows the preview showed.
            SondeoBatchService.AssertSameRowsAfterAddingElement(snapshot, reloaded, added.Column);
            snapshot = reloaded;
            column = added.Column;
        }
        // The column is non-null here because ApplyClick requires a target unless a new element is
        // created, and that branch sets it.
        SondeoAnalysisFormula.Apply(snapshot, column!, expression, missingZero);
        await Commit();
        DialogResult = DialogResult.OK;
        Close();
    }

    protected override void Loaded()
    {
        var values = SondeoBatchService.Elements(snapshot);
        // Each list gets its own copy so the two combo boxes do not share one binding position and
        // can select independently.
        target.DataSource = values.ToList();
        element.DataSource = values.ToList();
        // The formula starts as a reference to the first element, or empty when the snapshot has
        // no elements.
        formula.Text = values.Count > 0 ? $"[{values[0].Name}]" : "";
        status.Text = T("PreviewRequired");
    }

    private void ElementCommitted(object? sender, EventArgs e)
    {
        if (element.SelectedItem is SondeoBatchElement selected)
            formula.SelectedText = $"[{selected.Name}]";
    }

    private async void PreviewClick(object? sender, EventArgs e)
    {
        await Work(async () =>
        {
            if (snapshot == null) return;
            // Control values are read on the UI thread before Task.Run, because the worker must
            // not touch the controls.
            var expression = formula.Text;
            var missing = zero.Checked;

            var result = await Task.Run(() =>
                SondeoAnalysisFormula.Preview(snapshot!, expression, missing));
            preview.DataSource = result;
            // The Preview table uses fixed column names; only their visible headers are
            // translated.
            foreach (var (name, key) in new[] {
                ("Sondeo", "Hole"),
                ("Desde", "From"),
                ("Hasta", "To"),
                ("Resultado", "Result")
            })
                preview.Columns[name].HeaderText = T(key);
            // These are set only after Preview returns, so a failed preview leaves apply blocked.
            previewExpression = expression;
            previewZero = missing;

            // Reports the total row count and how many rows got a null result, for example 120
            // rows of which 5 are null.
            status.Text = T("FormulaRows",
                result.Rows.Count,
                result.Rows.Cast<DataRow>().Count(row =>
                    row.IsNull("Resultado")));
        });
    }

    private void CreateCheckedChanged(object? sender, EventArgs e)
    {
        target.Enabled = create.Checked ? false : true;
        name.Enabled = create.Checked ? true : false;
        unit.Enabled = create.Checked ? true : false;
    }

    /// <summary>
    /// Clearing the expression alone is enough, since ApplyClick compares it against the current
    /// text.
    /// </summary>
    private void FormulaTextChanged(object? sender, EventArgs e) => previewExpression = null;

    private void ZeroCheckedChanged(object? sender, EventArgs e) => previewExpression = null;

    private async void ApplyClick(object? sender, EventArgs e)
    {
        if (snapshot == null) return;
        // For example, previewing "[A]*2" and then typing "[A]*3" makes the texts differ, so only
        // the status changes.
        if (previewExpression != formula.Text ||
            previewZero != zero.Checked)
        {
            status.Text = T("PreviewRequired");
            return;
        }
        if (create.Checked &&
            (string.IsNullOrWhiteSpace(name.Text) ||
             string.IsNullOrWhiteSpace(unit.Text)))
        {
            status.Text = T("ElementRequired");
            return;
        }
        var selected = target.SelectedItem as SondeoBatchElement;
        if (!create.Checked && selected == null)
        {
            status.Text = T("ElementRequired");
            return;
        }
        // The second button is the default, so pressing Enter answers No; the message states the
        // number of holes and the element name.
        if (MessageBox.Show(this, T(create.Checked ? "ConfirmNewFormula" : "ConfirmFormula", ids.Length, create.Checked ? name.Text : selected!.Name), T("Formula"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                MessageBoxDefaultButton.Button2) != DialogResult.Yes)
            return;

        // Inputs are copied before the await so the background work uses the values that were
        // confirmed.
        var expression = formula.Text;
        var newName = name.Text;
        var newUnit = unit.Text;
        var newField = create.Checked;
        var missingZero = zero.Checked;
        await Work(() => ApplyFormula(selected, expression, newName,
            newUnit, newField, missingZero));
    }
}
