/*
 * Drives the block-selection form through full dialog runs against each database engine. Model
 * creates a three-block table, its catalogue rows and a "Leyes" legend. Catalogue registers the
 * scratch database as the only deposit of the program's catalogue. Open builds the form on a
 * project that remembers that deposit. Each test runs the dialog modally and polls the form until
 * its own steps are done. The tests cover reading a filtered block set into the project, a SQL
 * update of a field and a SQL delete in the dark dialog. Each test then checks the project or the
 * database.
 */
using System.Data;
using MelviLor;
using RecMinPro;
using RMFreeCore.Common;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;
using RMFreeForms;

namespace RecMin.Tests;

/// <summary>Frm_blk_select as 015 opens it: a project, the deposits of the program's catalogue, a block table of the deposit's database.</summary>
[Trait("Process", "009Dialogs")] // run in a test process of their own (see .ci/run)
public class BlockSelectTests
{
    /// <summary>The scratch database as the one deposit of the program's own catalogue, where the forms read deposits.</summary>
    internal static DepositInfo Catalogue(CoreTestDatabases.Scratch db)
    {
        // Points the test data root at a fresh folder under the temp directory, but only if none
        // is set yet. Later calls in the same process keep that first folder.
        if (string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("RECMINX_TEST_DATA_ROOT")))
            Environment.SetEnvironmentVariable("RECMINX_TEST_DATA_ROOT", Path.Combine(Path.GetTempPath(), "recmin-tests-" + Guid.NewGuid().ToString("N")));
        var catalog = new DatabaseConnectionsCatalog(RecMinUserStorage.Default);
        // The connection row copies the scratch database's host, port, user, type and password, so
        // the deposit added below can be opened.
        DataRow row = catalog.Add();
        row["NOMBRE"] = "test " + db.Connection.Database; row["HOST"] = db.Connection.Host; row["PORT"] = db.Connection.Port; row["USER"] = db.Connection.User;
        row["TIPO"] = db.Connection.Tipo; row[DatabaseConnectionsCatalog.PasswordColumn] = db.Connection.Password;
        catalog.Save();
        string directory = RecMinPaths.AppDataPath;
        var projects = new DataTable();
        projects.ReadXmlSchema(Path.Combine(directory, "PROJECTS_schema.xml"));
        // The assignment yields the empty array, so Rows.Add gets no values and appends a row with
        // its defaults.
        DataRow deposit = projects.Rows.Add(projects.NewRow().ItemArray = []);
        // ID_CONEXION ties the deposit to the connection row through that row's CODIGO.
        deposit["NOMBRE"] = "Mina"; deposit["CODIGO"] = "1"; deposit["ID_CONEXION"] = row["CODIGO"].ToString();
        deposit["TIPO_DB"] = db.Type.ToString(); deposit["BD_GEODATA"] = db.Connection.Database;
        // Writing PROJECTS_data.xml replaces the file, so the reader below finds exactly this one
        // deposit. Single would throw on any other count.
        projects.WriteXml(Path.Combine(directory, "PROJECTS_data.xml"));
        return DepositsXmlReader.LoadDeposits(directory).Single();
    }

    /// <summary>Blocks ley/lito (0.5 A, 1.5 B, 2.5 B) in table blk_model, catalogued with ley as weight and lito as lithology; legend "Leyes".</summary>
    static DepositInfo Model(CoreTestDatabases.Scratch db)
    {
        using (IDatabaseEngine e = db.Open())
        {
            string q(string n) => e.EscapeIdentifier(n);
            // The coordinate and size columns of the catalogue take a different floating type on
            // each engine.
            string real = db.Type == BlockDatabaseType.PostgreSql ? "REAL" : "FLOAT";
            e.ExecuteNonQuery($"CREATE TABLE {q("blk_model")} ({q("idx")} INTEGER NOT NULL, {q("idy")} INTEGER NOT NULL, {q("idz")} INTEGER NOT NULL, {q("ley")} DOUBLE PRECISION, {q("lito")} VARCHAR(20), PRIMARY KEY ({q("idx")}, {q("idy")}, {q("idz")}))");
            // Three blocks along x with grades 0.5, 1.5 and 2.5. Only the first has lithology A.
            e.ExecuteNonQuery($"INSERT INTO {q("blk_model")} VALUES (1, 1, 1, 0.5, 'A'), (2, 1, 1, 1.5, 'B'), (3, 1, 1, 2.5, 'B')");
            e.ExecuteNonQuery($"CREATE TABLE {q("_blks_index")} ({q("name_table")} VARCHAR(63) PRIMARY KEY, {q("type")} SMALLINT, {q("origen_x")} {real}, {q("origen_y")} {real}, {q("origen_z")} {real}, {q("size_x")} {real}, {q("size_y")} {real}, {q("size_z")} {real}, {q("zonautm")} SMALLINT, {q("hemi")} VARCHAR(1), {q("campo_peso")} VARCHAR(100), {q("campo_lito")} VARCHAR(100))");
            e.ExecuteNonQuery($"CREATE TABLE {q("_blks_sqls")} ({q("id")} INTEGER, {q("name_table")} VARCHAR(100), {q("name_sql")} VARCHAR(100), {q("sql_text")} TEXT)");
            // Catalogues blk_model with origin (1000, 2000, 300), block sizes 5, 5 and 10, ley as
            // its weight field and lito as its lithology field.
            e.ExecuteNonQuery($"INSERT INTO {q("_blks_index")} VALUES ('blk_model', 1, 1000, 2000, 300, 5, 5, 10, 30, 'N', 'ley', 'lito')");
        }
        // The draw folder is shared across tests, so the legend is saved only when no "Leyes"
        // exists yet.
        if (LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, "Leyes") == null)
        {
            var legend = new LegendDefinition { Name = "Leyes", IsNumeric = true, IsInterval = true, NullColor = unchecked((int)0xFF808080) };
            legend.Items.AddRange(LegendLibrary.GenerateIntervals(0m, 1m, 3));
            LegendLibrary.Save(RecMinPaths.AppDrawPath, null, legend, LegendLibrary.Fingerprint(RecMinPaths.AppDrawPath));
        }
        return Catalogue(db);
    }

    /// <summary>
    /// Searches the whole control tree. First throws when no control of that type has the name.
    /// </summary>
    static T Find<T>(Control root, string name) where T : Control => FormsDialogTests.All(root).OfType<T>().First(c => c.Name == name);

    /// <summary>The form as 015 opens it, on a project that remembers the deposit of the scratch database.</summary>
    static Frm_blk_select Open(CoreTestDatabases.Scratch db, bool dark, out ProyectoGeom project)
    {
        project = new ProyectoGeom();
        // Model runs before the form is made, so the tables and catalogue already exist when its
        // constructor reads them.
        project.RememberDeposit(Model(db));
        return new Frm_blk_select(project, dark);
    }

    /// <summary>Picks the catalogued table once the form has listed it; true when done.</summary>
    static bool SelectTable(Frm_blk_select form)
    {
        var grid = Find<DataGridView>(form, "DGW1");
        // The form fills its controls asynchronously. Until the grid has a row and the legend list
        // has items, the poll just returns false and retries.
        if (grid.Rows.Count == 0 || Find<ComboBox>(form, "leyennum").Items.Count == 0) return false;
        // WinForms refuses an invisible cell as the current cell, so the first visible one is
        // taken.
        grid.CurrentCell = grid.Rows[0].Cells.Cast<DataGridViewCell>().First(c => c.Visible);
        grid.Rows[0].Selected = true;
        // Done only once selecting the table has filled the field list.
        return Find<ComboBox>(form, "camposcol").Items.Count > 0;
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void BlocksOfAnSqlFilterAreOpenedIntoTheProjectAndTheFilterRemembered(BlockDatabaseType type)
    {
        using var ui = ModalDriver.OnThisThread(); // before the dialog is made: its constructor may already await
        using var db = new CoreTestDatabases.Scratch(type);
        using var form = Open(db, false, out var project);
        int step = 0;
        // The poll runs repeatedly while the dialog is open. It returns true to stop, here once
        // the read has run and the form is hidden.
        ModalDriver.Run(() => form.ShowDialog(), () =>
        {
            if (step == 0 && SelectTable(form))
            {
                // Grade field ley, legend "Leyes" and the filter ley > 1 are set before the read
                // is clicked.
                Find<ComboBox>(form, "camposcol").SelectedItem = "ley";
                Find<ComboBox>(form, "leyennum").SelectedItem = "Leyes";
                Find<TextBox>(form, "sqltxt").Text = "ley > 1";
                ModalDriver.Click(Find<Button>(form, "leer_bloques"));
                step = 1;
            }
            return step == 1 && !form.Visible;
        });

        Assert.Equal(DialogResult.OK, form.DialogResult);
        var group = project.Bloques.Groups.Single(g => g.Name == "blk_model");
        // Only the blocks with 1.5 and 2.5 pass ley > 1.
        Assert.Equal(2, group.Count);
        var source = Assert.IsType<BlockDataSourceContext>(group.DataSourceContext);
        // The filter is stored in parentheses.
        Assert.Equal("(ley > 1)", source.WhereClause);
        // The typed filter becomes the newest entry of the SQL history of that database.
        Assert.Equal("ley > 1", new BlockSqlHistory().Get(source.DatabaseInfo).First());
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void SqlUpdateWritesTheExpressionToMatchingBlocksAndShowsItsResult(BlockDatabaseType type)
    {
        using var ui = ModalDriver.OnThisThread(); // before the dialog is made: its constructor may already await
        using var db = new CoreTestDatabases.Scratch(type);
        using var form = Open(db, false, out var project);
        int step = 0;
        bool confirmed = false, shown = false;
        ModalDriver.Run(() => form.ShowDialog(), () =>
        {
            if (step == 0 && SelectTable(form))
            {
                Find<TextBox>(form, "sqltxt").Text = "lito = 'B'";
                var field = Find<ComboBox>(form, "camposcambio");
                // The field list holds DbColumnInfo items, so the one named ley is looked up
                // rather than set as a string.
                field.SelectedItem = field.Items.Cast<DbColumnInfo>().Single(c => c.Name == "ley");
                Find<TextBox>(form, "valuenew").Text = "ley * 2";
                ModalDriver.Click(Find<Button>(form, "fieldchangeinsql"));
                step = 1;
            }
            else if (step == 1 && ModalDriver.Answer(DialogResult.Yes)) confirmed = true;
            else if (step == 1 && ModalDriver.Open(nameof(Frm_SQLResultados)) is { } result)
            {
                shown = true;
                result.Close();
                form.Close();
                step = 2;
            }
            return step == 2 && !form.Visible;
        }, state: () => $"step {step}, confirmed {confirmed}, field {(Find<ComboBox>(form, "camposcambio").SelectedItem as DbColumnInfo)?.Name}, value {Find<TextBox>(form, "valuenew").Text}, status {Find<Label>(form, "estado").Text}");

        Assert.True(confirmed && shown);
        using IDatabaseEngine e = db.Open();
        var rows = e.ExecuteQuery($"SELECT {e.EscapeIdentifier("ley")} FROM {e.EscapeIdentifier("blk_model")} ORDER BY {e.EscapeIdentifier("idx")}");
        // Only the two B blocks double: 1.5 becomes 3 and 2.5 becomes 5. Block A keeps 0.5.
        Assert.Equal(new[] { 0.5, 3.0, 5.0 }, rows.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[0])));
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void DarkSqlDeleteRunsInItsDialogAndRemovesTheMatchingBlocks(BlockDatabaseType type)
    {
        using var ui = ModalDriver.OnThisThread(); // before the dialog is made: its constructor may already await
        using var db = new CoreTestDatabases.Scratch(type);
        using var form = Open(db, true, out var project);
        int step = 0;
        bool ran = false;
        string result = "";
        ModalDriver.Run(() => form.ShowDialog(), () =>
        {
            if (step == 0 && SelectTable(form))
            {
                Find<TextBox>(form, "sqltxt").Text = "lito = 'A'";
                ModalDriver.Click(FormsDialogTests.All(form).OfType<Button>().First(b => b.Name == "deleteinsql"));
                step = 1;
            }
            else if (step == 1 && ModalDriver.Open(nameof(DarkSqlResultDialog)) is { } dialog)
            {
                // The dark result dialog has one label and one button. The label stays empty until
                // the statement has run.
                var label = FormsDialogTests.All(dialog).OfType<Label>().Single();
                if (label.Text.Length > 0) { result = label.Text; dialog.Close(); step = 2; }
                else if (!ran) { ran = true; ModalDriver.Click(FormsDialogTests.All(dialog).OfType<Button>().Single()); }
            }
            else if (step == 2 && ModalDriver.Open(nameof(DarkSqlResultDialog)) == null) { form.Close(); step = 3; }
            return step == 3 && !form.Visible;
        });

        Assert.Contains("BlockSqlExecutedMessage", result);
        using IDatabaseEngine e = db.Open();
        // Only the first of the three blocks has lithology A, so two rows remain.
        Assert.Equal(2L, Convert.ToInt64(e.ExecuteScalar($"SELECT COUNT(*) FROM {e.EscapeIdentifier("blk_model")}")));
    }
}
