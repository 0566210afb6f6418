/*
 * Reads block tables on each engine. It checks the engine's table list, schema and parameterised
 * queries, counts and reads blocks through a data source, and looks up a single block by its three
 * indices. It also lists a deposit's block models from the _blks_index catalogue and reads the
 * chosen model's geometry. Tables made by CoreTestDatabases.BlockTable are dropped in finally
 * blocks, which run even when an assertion fails.
 */
using System.Data;
using RMFreeCore.Data;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

public class BlockDataTests
{
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void EngineOpensTheBlockDatabaseAndQueriesIt(BlockDatabaseType type)
    {
        // Each tuple gives idx, idy, idz, ley and lito, in the column order the schema assertion
        // expects.
        DbBlkInfo info = CoreTestDatabases.BlockTable(type, (1, 1, 1, 0.5, "A"), (1, 1, 2, 2.5, "B"));
        try
        {
            using IDatabaseEngine engine = DatabaseEngineFactory.Create(info);
            Assert.True(engine.TableExists(info.NombreTablaBlks));
            Assert.Contains(info.NombreTablaBlks, engine.ListTableNames());
            Assert.Equal(new[] { "idx", "idy", "idz", "ley", "lito" }, engine.GetTableSchema(info.NombreTablaBlks).Select(c => c.Name));
            // With @min at 1.0 only the second block (ley 2.5) matches, so one row comes back
            // holding "B".
            DataTable rows = engine.ExecuteQuery($"SELECT {engine.EscapeIdentifier("lito")} FROM {engine.EscapeIdentifier(info.NombreTablaBlks)} WHERE {engine.EscapeIdentifier("ley")} > @min",
                engine.CreateParameter("@min", 1.0));
            Assert.Equal("B", Assert.Single(rows.Rows.Cast<DataRow>())[0]);
        }
        finally { CoreTestDatabases.Drop(type, info.NombreTablaBlks); }
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void BlocksAreCountedReadAndLookedUp(BlockDatabaseType type)
    {
        DbBlkInfo info = CoreTestDatabases.BlockTable(type, (1, 1, 1, 0.5, "A"), (1, 1, 2, 2.5, "B"), (2, 1, 1, 3.5, "B"));
        try
        {
            var source = BlockDataSourceFactory.Create(type);
            // ley > 1 matches 2.5 and 3.5, so the count is 2.
            Assert.Equal(2, source.CountBlocks(info, "ley > 1"));
            var read = new List<(int, string)>();
            // Asks for "LITO" in upper case while the filter uses lito. The filter matches two
            // blocks, so the final argument 1 is what leaves a single row in read.
            source.ReadBlocks(info, ["idx", "LITO"], r => read.Add((Convert.ToInt32(r[0]), (string)r[1])), "lito = 'B'", 1);
            Assert.Equal("B", Assert.Single(read).Item2);

            using var reader = new BlockRecordReader();
            // Looks up block (1, 1, 2), whose ley is 2.5.
            BlockRow? row = reader.Read(new BlockDataSourceContext { DatabaseInfo = info }, 1, 1, 2);
            Assert.Equal(2.5, Convert.ToDouble(row!.Values["ley"]));
            // A block absent from the table yields null rather than an exception.
            Assert.Null(reader.Read(new BlockDataSourceContext { DatabaseInfo = info }, 9, 9, 9));
        }
        finally { CoreTestDatabases.Drop(type, info.NombreTablaBlks); }
    }

    /// <summary>The block selection form lists a deposit's block models, then reads the geometry of the one chosen.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void DepositBlockModelsAreListedFromTheCatalogue(BlockDatabaseType type)
    {
        using var scratch = new CoreTestDatabases.Scratch(type);
        DepositInfo deposit = scratch.Deposit(out string appDataPath);
        using (IDatabaseEngine engine = scratch.Open())
        {
            string q(string n) => engine.EscapeIdentifier(n);
            // A minimal catalogue with only the name and size_x, which is enough for listing and
            // for the SizeX check.
            engine.ExecuteNonQuery($"CREATE TABLE {q("_blks_index")} ({q("name_table")} VARCHAR(63), {q("size_x")} REAL)");
            foreach (var (name, size) in new[] { ("blks_a", 5.0), ("blks_b", 10.0) })
                engine.ExecuteNonQuery($"INSERT INTO {q("_blks_index")} VALUES (@n, @s)", engine.CreateParameter("@n", name), engine.CreateParameter("@s", size));
        }
        List<DbBlkInfo> models = RMFreeCore.Data.Factory.BlkTablesService.GetBlockTables(deposit, appDataPath);
        Assert.Equal(new[] { "blks_a", "blks_b" }, models.Select(m => m.NombreTablaBlks).OrderBy(n => n));
        DbBlkInfo chosen = models.Single(m => m.NombreTablaBlks == "blks_b");
        // The chosen model takes its engine type, geodata database and project name "Mina" from
        // the deposit that Scratch built.
        Assert.Equal((type, deposit.BdGeodata, "Mina"), (chosen.TipoDb, chosen.GeodataDb, chosen.NombreProject));
        Assert.Equal(10f, RMFreeCore.Data.Factory.BlkTablesService.ReadBlockInformation(chosen, true).SizeX);
    }
}
