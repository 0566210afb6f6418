/*
 * Sets shared hole properties on a batch of holes, writing only the properties whose checkbox is
 * ticked. Each property row pairs a checkbox with an editor that stays disabled until the box is
 * checked. Loaded fills the dropdowns from the snapshot and disables rows whose choices or columns
 * are absent. On apply, the Integer, Key and Number helpers turn each row into a nullable value,
 * with null for unchecked rows, and SetProperties receives them in one call before Commit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using RMFreeCore.Data.Factory;
using RMFreeCore.Models;

namespace RMFreeForms;

/// <summary>
/// Common properties dialog.
/// It applies all selected attributes in one command and never modifies unchecked properties.
/// </summary>
public sealed class SondeoBatchPropertiesDialog : SondeoBatchForm
{
    /// <summary>
    /// Rows are keyed by property name; each row's grid index equals its insertion order.
    /// </summary>
    private readonly Dictionary<string, (CheckBox use, Control value)> fields = new();
    private readonly TableLayoutPanel form = new() { Dock = DockStyle.Top, ColumnCount = 2, AutoSize = true };

    public SondeoBatchPropertiesDialog(SondeoDataSourceContext context,
        IEnumerable<int> ids, bool dark)
        : base(context, ids, dark, "Properties", false)
    {
        ClientSize = new(980, 620);
        form.ColumnStyles.Add(
            new ColumnStyle(SizeType.Percent, 42));
        form.ColumnStyles.Add(
            new ColumnStyle(SizeType.Percent, 58));
        body.Controls.Add(form);
        foreach (var (key, label) in new[]
        {
            ("Category", "Category"), ("Planned", "Planned"),
            ("GradeControl", "GradeControl"), ("Sector", "Sector"),
            ("Group", "Group"), ("Zone", "Zone")
        })
        {
            // Category takes a number from 0 to 32767, the range of a 16-bit signed integer, while
            // the other properties are chosen from lists.
            Control value = label == "Category"
                ? new NumericUpDown { Minimum = 0, Maximum = 32767 }
                : new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
            var use = new CheckBox
            {
                Text = T(label),
                Dock = DockStyle.Fill,
                AutoSize = true
            };
            // The count is read before the entry is stored, so rows are numbered 0 to 5 in array
            // order.
            var row = fields.Count;
            form.RowCount = row + 1;
            form.RowStyles.Add(new RowStyle(SizeType.Absolute, 44));
            form.Controls.Add(use, 0, row);
            value.Dock = DockStyle.Fill;
            value.Margin = new(8, 7, 8, 7);
            form.Controls.Add(value, 1, row);
            fields[key] = (use, value);
            value.Enabled = false;
            use.CheckedChanged += (_, _) => value.Enabled = use.Checked;
        }
        var hint = Hint("PropertiesHint");
        hint.Dock = DockStyle.Fill;
        var content = new TableLayoutPanel
        {
            Dock = DockStyle.Top,
            AutoSize = true,
            AutoSizeMode = AutoSizeMode.GrowAndShrink,
            ColumnCount = 1
        };
        content.ColumnStyles.Add(
            new ColumnStyle(SizeType.Percent, 100));
        content.RowStyles.Add(new RowStyle(SizeType.AutoSize));
        content.RowStyles.Add(new RowStyle(SizeType.AutoSize));
        // Clearing body removes the form added earlier so it can sit inside content above the
        // hint.
        body.Controls.Clear();
        body.AutoScroll = true;
        content.Controls.Add(form, 0, 0);
        content.Controls.Add(hint, 0, 1);
        body.Controls.Add(content);
        Theme(body);
        void sync()
        {
            // The scroll area is content height plus vertical padding, for example 400 plus 10 and
            // 10 gives 420, and it is recomputed whenever either changes.
            body.AutoScrollMinSize = new(0, content.Height + body.Padding.Vertical);
        }
        content.SizeChanged += (_, _) => sync();
        body.PaddingChanged += (_, _) => sync();
        sync();
        apply.Click += async (_, _) => await Work(async () =>
        {
            if (snapshot == null) return;
            // With nothing checked an exception is thrown and no property is written.
            if (!fields.Values.Any(f => f.use.Checked))
                throw new ArgumentException("NoChanges");
            // Unchecked rows give null here, which is how the dialog leaves those properties
            // unchanged.
            SondeoBatchService.SetProperties(snapshot,
                new(Integer("Category"), Number("Planned"),
                    Number("GradeControl"), Key("Sector"),
                    Key("Group"), Key("Zone")));
            await Commit();
            DialogResult = DialogResult.OK;
            Close();
        });
        CompleteBatchLayout();
    }

    /// <summary>
    /// Populates controls/state after loaded.
    /// </summary>
    protected override void Loaded()
    {
        if (snapshot == null) return;
        ((ComboBox)fields["Planned"].value!).Items.AddRange(
            new object[] { T("Real"), T("PlannedValue") });
        ((ComboBox)fields["GradeControl"].value!).Items.AddRange(
            new object[] { T("Normal"), T("ControlValue") });
        // Index 0 means Real or Normal, so checking a box without choosing sends false.
        foreach (var key in new[] { "Planned", "GradeControl" })
            ((ComboBox)fields[key].value!).SelectedIndex = 0;
        foreach (var (key, table, id, nameKey) in new[] {
            ("Sector", "sectores", "idsector", "sector"),
            ("Group", "grupos", "idgrupo", "grupo"),
            ("Zone", "zonas", "idzona", "zona")
        })
        {
            var choices = SondeoBatchService.Choices(snapshot, table, id, nameKey);
            ((ComboBox)fields[key].value!).DataSource = choices;
            // A list with no choices cannot supply an id, so its checkbox is disabled.
            if (choices.Count == 0) fields[key].use.Enabled = false;
        }
        foreach (var (key, column) in new[] {
            ("Category", "cat"), ("Planned", "plan"),
            ("GradeControl", "control"), ("Sector", "idsector")
        })
            fields[key].use.Enabled = snapshot.Collar.Has(column);
        status.Text = T("Ready");
    }

    private async void ApplyClick(object? sender, EventArgs e)
    {
        await Work(async () =>
        {
            if (snapshot == null) return;
            if (!fields.Values.Any(f => f.use.Checked))
                throw new ArgumentException("NoChanges");
            SondeoBatchService.SetProperties(snapshot,
                new(Integer("Category"), Number("Planned"),
                    Number("GradeControl"), Key("Sector"),
                    Key("Group"), Key("Zone")));
            await Commit();
            DialogResult = DialogResult.OK;
            Close();
        });
    }

    /// <summary>
    /// The decimal editor value is within 0 to 32767, so the conversion fits an int.
    /// </summary>
    private int? Integer(string key) => fields[key].use.Checked
        ? Convert.ToInt32(((NumericUpDown)fields[key].value!).Value) : null;

    /// <summary>
    /// Gives the id of the selected choice, or null when the row is unchecked or nothing is
    /// selected.
    /// </summary>
    private int? Key(string key) => fields[key].use.Checked
        ? (((ComboBox)fields[key].value!).SelectedItem as SondeoBatchChoice)?.Id : null;

    /// <summary>
    /// True only for index 1, the Planned or Control option; index 0 gives false.
    /// </summary>
    private bool? Number(string key) => fields[key].use.Checked
        ? ((ComboBox)fields[key].value!).SelectedIndex == 1 : null;
}
