using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using RMFreeForms;

namespace RecMin.Tests;

public class BlockTableDialogTests
{
    [Theory(Skip = "Opens a dialog driven by timers: passes alone, can hang in the whole suite under Mono (to be looked at)")]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void TableEditorDropsAFieldAfterItsConfirmation(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        DbBlkInfo info = db.Info;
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
        using var timer = new System.Windows.Forms.Timer { Interval = 200 };
        timer.Tick += (_, _) =>
        {
            var box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name.Contains("MessageBox"));
            if (box != null) { box.DialogResult = DialogResult.Yes; return; }
            if (step++ > 0) { if (step > 150) editor.Close(); return; }
            var grid = FormsDialogTests.All(editor).OfType<DataGridView>().First();
            var row = grid.Rows.Cast<DataGridViewRow>().First(r => Equals(r.Cells["Name"].Value, "lito"));
            grid.CurrentCell = row.Cells["Delete"];
            row.Cells["Delete"].Value = true;
            grid.EndEdit();
            var save = FormsDialogTests.All(editor).OfType<Button>().First(b => b.Text == BlockTableEditorDialog.T("Apply"));
            editor.BeginInvoke(new Action(save.PerformClick)); // its confirmation is answered by a later tick
        };
        timer.Start();
        editor.ShowDialog();
        Assert.Equal("blk_model", editor.Result?.NombreTablaBlks);
        using IDatabaseEngine engine = DatabaseEngineFactory.Create(info);
        Assert.Equal(["idx", "idy", "idz", "ley"], engine.GetTableSchema(info.NombreTablaBlks).Select(c => c.Name));
    }
}
