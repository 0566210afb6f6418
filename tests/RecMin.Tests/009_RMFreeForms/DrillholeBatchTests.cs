/*
 * Drives two hole dialogs against each database engine on the tables that Holes creates. In the
 * first, a formula fills the empty Au element from Cu. The test waits for the preview, saves,
 * answers any message and checks the stored values. In the second, a named selection of hole 1 is
 * saved, then renamed in a new dialog, and the test checks the single listed entry. Both tests
 * step through modal runs that poll the dialog's controls.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using RMFreeForms;

namespace RecMin.Tests;

[Trait("Process", "009Dialogs")] // run in a test process of their own (see .ci/run)
public class DrillholeBatchTests
{
    /// <summary>
    /// Lists a control's whole subtree, each parent before its own children.
    /// </summary>
    static IEnumerable<Control> All(Control root) => root.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));

    /// <summary>A hole with two samples: Cu 0.5 and 1.5, Au empty.</summary>
    static SondeoDataSourceContext Holes(CoreTestDatabases.Scratch db)
    {
        using IDatabaseEngine e = db.Open();
        string q(string n) => e.EscapeIdentifier(n);
        // The double type is named differently on PostgreSQL than on the other engines.
        string real = db.Type == BlockDatabaseType.PostgreSql ? "DOUBLE PRECISION" : "DOUBLE";
        e.ExecuteNonQuery($"CREATE TABLE {q("sondeos")} ({q("idsondeo")} INTEGER PRIMARY KEY, {q("sondeo")} VARCHAR(50))");
        // Element columns are named "elemento" plus the element number, so column 1 is Cu and
        // column 2 is Au in the elementos table.
        e.ExecuteNonQuery($"CREATE TABLE {q("muestras")} ({q("idmuestra")} INTEGER PRIMARY KEY, {q("idsondeo")} INTEGER, {q("desde")} {real}, {q("hasta")} {real}, {q("elemento 1")} {real}, {q("elemento 2")} {real})");
        e.ExecuteNonQuery($"CREATE TABLE {q("elementos")} ({q("elemento")} INTEGER PRIMARY KEY, {q("nombre")} VARCHAR(20), {q("unidad")} VARCHAR(10))");
        e.ExecuteNonQuery($"INSERT INTO {q("sondeos")} VALUES (1, 'S-1')");
        e.ExecuteNonQuery($"INSERT INTO {q("elementos")} VALUES (1, 'Cu', '%'), (2, 'Au', 'g/t')");
        e.ExecuteNonQuery($"INSERT INTO {q("muestras")} VALUES (1, 1, 0, 1, 0.5, NULL), (2, 1, 1, 2, 1.5, NULL)");
        return new SondeoDataSourceContext { Deposit = new DepositInfo { Nombre = "Mina", TipoBd = db.Type, BdGeodata = db.Connection.Database }, Connection = db.Connection };
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void BatchFormulaFillsAnElementAfterItsPreview(BlockDatabaseType type)
    {
        using var ui = ModalDriver.OnThisThread(); // before the dialog is made: its constructor may already await
        using var db = new CoreTestDatabases.Scratch(type);
        var source = Holes(db);
        // The dialog is opened for hole 1 only.
        using var dialog = new SondeoBatchFormulaDialog(source, [1], false);
        int step = 0;
        string seen = "";
        var clicked = DateTime.MaxValue;
        ModalDriver.Run(() => dialog.ShowDialog(), () =>
        {
            if (ModalDriver.Answer(DialogResult.Yes)) { clicked = DateTime.UtcNow; return false; }
            var controls = All(dialog).ToList();
            // Records the label texts of each poll, so a failed assert can report what was last
            // seen.
            seen = step + ": " + string.Join(" | ", controls.OfType<Label>().Select(l => l.Text));
            var grid = controls.OfType<DataGridView>().First();
            // Waits until the dialog holds a result snapshot and lists both elements.
            if (step == 0 && dialog.ResultSnapshot != null && controls.OfType<ComboBox>().First().Items.Count == 2)
            {
                controls.OfType<ComboBox>().First().SelectedIndex = 0; // Au, by name
                controls.OfType<TextBox>().First(t => t.Multiline).Text = "[Cu] * 2";
                clicked = DateTime.UtcNow;
                ModalDriver.Click(controls.OfType<Button>().First(b => b.Text == SondeoBatchForm.T("Preview"))); // a message it shows is answered by a later step
                step = 1;
            }
            else if (step == 1 && grid.Rows.Count == 2)
            {
                clicked = DateTime.UtcNow;
                ModalDriver.Click(controls.OfType<Button>().First(b => b.Text == SondeoBatchForm.T("Save"))); // its confirmation is answered by a later step
                step = 2;
            }
            else if (step == 2 && dialog.Saved) { dialog.Close(); return true; }
            else if (step > 0) ModalDriver.ClickAgainWhenLost(controls.OfType<Button>().First(b => b.Text == SondeoBatchForm.T(step == 1 ? "Preview" : "Save")), ref clicked);
            return false;
        }, state: () => seen + " / boxes answered " + ModalDriver.Answered + " / forms " + string.Join(", ", Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name + (f.InvokeRequired ? " (other thread)" : "") + (f.Visible ? "" : " (hidden)"))));

        Assert.True(dialog.Saved, seen);
        using IDatabaseEngine e = db.Open();
        var values = e.ExecuteQuery($"SELECT {e.EscapeIdentifier("elemento 2")} FROM {e.EscapeIdentifier("muestras")} ORDER BY {e.EscapeIdentifier("idmuestra")}");
        // Au becomes Cu times 2: 0.5 gives 1 and 1.5 gives 3.
        Assert.Equal(new[] { 1.0, 3.0 }, values.Rows.Cast<System.Data.DataRow>().Select(r => Convert.ToDouble(r[0])));
    }
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void NamedSelectionIsSavedThenRenamedThroughItsDialog(BlockDatabaseType type)
    {
        using var ui = ModalDriver.OnThisThread(); // before the dialog is made: its constructor may already await
        using var db = new CoreTestDatabases.Scratch(type);
        var source = Holes(db);
        using (IDatabaseEngine e = db.Open())
            e.ExecuteNonQuery($"CREATE TABLE {e.EscapeIdentifier("secciones")} ({e.EscapeIdentifier("seccion")} VARCHAR(20), {e.EscapeIdentifier("idsondeo")} INTEGER, {e.EscapeIdentifier("seleccion")} BOOLEAN)");
        // Runs a dialog for a single poll. The poll selects the first listed entry if any, types
        // the text, clicks the button with the translated caption and closes the dialog. The
        // result is Changed.
        bool Run(SondeoNamedSelectionsDialog dialog, string key, string text)
        {
            ModalDriver.Run(() => dialog.ShowDialog(), () =>
            {
                var controls = All(dialog).ToList();
                var list = controls.OfType<ListView>().First();
                if (list.Items.Count > 0) list.Items[0].Selected = true;
                controls.OfType<TextBox>().First().Text = text;
                controls.OfType<Button>().First(b => b.Text == SondeoNamedSelectionsDialog.T(key)).PerformClick();
                dialog.Close();
                return true;
            });
            return dialog.Changed;
        }
        // The dialog is given hole 1 and saves it under "Norte".
        using (var save = new SondeoNamedSelectionsDialog(source, false, [1]))
            Assert.True(Run(save, "Save", "Norte"));
        // Opened without holes, the dialog lists the saved selection, and the first entry is
        // renamed "Fase 1".
        using (var manage = new SondeoNamedSelectionsDialog(source, false))
            Assert.True(Run(manage, "Rename", "Fase 1"));
        var entry = Assert.Single(RMFreeCore.Data.Factory.SondeoNamedSelectionService.List(source));
        // One selection remains, under the new name, holding its one hole.
        Assert.Equal(("Fase 1", 1), (entry.Name, entry.Count));
    }
}
