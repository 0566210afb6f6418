/*
 * Checks that the block-table editor drops a column after the user confirms. A one-row blk_model
 * is created and catalogued, and its field list is opened in the editor. The test ticks Delete on
 * the lito row and clicks Apply. It answers the confirmation on a later poll, waits for the editor
 * to close and checks that only the key columns and ley remain.
 */
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using RMFreeForms;

namespace RecMin.Tests;

[Trait("Process", "009Dialogs")] // run in a test process of their own (see .ci/run)
public class BlockTableDialogTests
{
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void TableEditorDropsAFieldAfterItsConfirmation(BlockDatabaseType type)
    {
        using var ui = ModalDriver.OnThisThread(); // before the dialog is made: its constructor may already await
        using var db = new CoreTestDatabases.Scratch(type);
        DbBlkInfo info = db.Info;
        // The editor works on this table name, so it is set before the table is read.
        info.NombreTablaBlks = "blk_model";
        using (IDatabaseEngine e = db.Open())
        {
            string q(string n) => e.EscapeIdentifier(n);
            e.ExecuteNonQuery($"CREATE TABLE {q("blk_model")} ({q("idx")} INTEGER NOT NULL, {q("idy")} INTEGER NOT NULL, {q("idz")} INTEGER NOT NULL, {q("ley")} DOUBLE PRECISION, {q("lito")} VARCHAR(20), PRIMARY KEY ({q("idx")}, {q("idy")}, {q("idz")}))");
            e.ExecuteNonQuery($"INSERT INTO {q("blk_model")} VALUES (1, 1, 1, 0.5, 'A')");
        }
        BlockConversionTests.Catalogue(info);
        var manager = new BlockTableManager();
        using var editor = new BlockTableEditorDialog(manager.Read(info), false, false, manager);
        int step = 0;
        // MaxValue means no click has been made yet. The poll sets the time of each click and of
        // each answered confirmation.
        var clicked = DateTime.MaxValue;
        ModalDriver.Run(() => editor.ShowDialog(), () =>
        {
            // A pending confirmation is answered first, before anything else in this poll.
            if (ModalDriver.Answer(DialogResult.Yes)) { clicked = DateTime.UtcNow; return false; }
            var grid = FormsDialogTests.All(editor).OfType<DataGridView>().First();
            // The button is found by its translated caption, so the lookup matches whatever
            // language T returns.
            var apply = FormsDialogTests.All(editor).OfType<Button>().First(b => b.Text == BlockTableEditorDialog.T("Apply"));
            // After the Delete click, Apply is clicked again if the first click seems to have been
            // lost while the editor stayed open.
            if (step > 0 && editor.Visible) ModalDriver.ClickAgainWhenLost(apply, ref clicked);
            if (step > 0) return !editor.Visible;
            // Waits until Apply is enabled and the grid lists the lito field.
            if (!apply.Enabled || grid.Rows.Cast<DataGridViewRow>().FirstOrDefault(r => Equals(r.Cells["Name"].Value, "lito")) is not { } row) return false;
            step = 1;
            grid.CurrentCell = row.Cells["Delete"];
            row.Cells["Delete"].Value = true;
            // EndEdit commits the ticked cell, so the dialog sees the Delete mark when Apply is
            // clicked.
            grid.EndEdit();
            clicked = DateTime.UtcNow;
            ModalDriver.Click(apply); // its confirmation is answered by a later step
            return false;
        }, state: () => $"step {step}, " + string.Join(" | ", FormsDialogTests.All(editor).Where(c => c is Button or Label).Select(c => c.Text + (c.Enabled ? "" : " (off)")))
            + "; forms " + string.Join(", ", Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name + (f.InvokeRequired ? " (other thread)" : ""))));
        Assert.Equal("blk_model", editor.Result?.NombreTablaBlks);
        using IDatabaseEngine engine = DatabaseEngineFactory.Create(info);
        // lito is gone, and the other columns keep their order.
        Assert.Equal(["idx", "idy", "idz", "ley"], engine.GetTableSchema(info.NombreTablaBlks).Select(c => c.Name));
    }
}
