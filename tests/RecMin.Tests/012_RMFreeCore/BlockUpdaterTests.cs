/*
 * Exercises the block updater on each engine. It sets a field on listed blocks, sets it through a
 * SQL filter and through a formula, inserts with overwrite, and deletes. It also writes 300 blocks
 * at once, both plainly and against the expected values of a guarded field. Each test creates a
 * block table, passes the updater a context that points at it, and compares the updater's counts
 * with the values Ley reads back. The table is dropped in finally.
 */
using System.Data;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

public class BlockUpdaterTests
{
    /// <summary>
    /// Reads one block's ley by its three indices. The integers are written straight into the SQL
    /// text instead of being passed as parameters.
    /// </summary>
    static double Ley(DbBlkInfo info, int x, int y, int z)
    {
        using IDatabaseEngine e = DatabaseEngineFactory.Create(info);
        return Convert.ToDouble(e.ExecuteScalar($"SELECT {e.EscapeIdentifier("ley")} FROM {e.EscapeIdentifier(info.NombreTablaBlks)} WHERE {e.EscapeIdentifier("idx")} = {x} AND {e.EscapeIdentifier("idy")} = {y} AND {e.EscapeIdentifier("idz")} = {z}"));
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void BlockValuesAreUpdatedInsertedAndDeleted(BlockDatabaseType type)
    {
        DbBlkInfo info = CoreTestDatabases.BlockTable(type, (1, 1, 1, 0.5, "A"), (1, 1, 2, 2.5, "B"), (2, 1, 1, 3.5, "B"));
        try
        {
            var context = new BlockDataSourceContext { DatabaseInfo = info };
            var updater = new BlockDatabaseUpdater();
            // The column description comes from ReadFields, and every write below takes it from
            // there.
            DbColumnInfo ley = updater.ReadFields(context).Single(c => c.Name == "ley");

            // Key (9, 9, 9) is not in the table, so the request for 3 blocks gives 2 updated and 1
            // not found.
            var updated = updater.UpdateField(context, [new(1, 1, 1), new(1, 1, 2), new(9, 9, 9)], ley, 7.0);
            Assert.Equal((3, 2, 1), (updated.Requested, updated.Updated, updated.NotFound));
            Assert.Equal(7.0, Ley(info, 1, 1, 2));

            // lito = 'B' matches (1, 1, 2) and (2, 1, 1), so Affected is 2 and both blocks now
            // hold 1.25.
            var sql = updater.UpdateSqlField(context, "lito = 'B'", ley, 1.25);
            Assert.Equal(2, sql.Affected);
            Assert.Equal(1.25, Ley(info, 2, 1, 1));

            // The list of fields limits the write to ley and lito. (3, 1, 1) is new and is
            // inserted; (1, 1, 1) exists and is overwritten because overwrite is true.
            var inserted = updater.Insert(context,
                [new(new(3, 1, 1), new Dictionary<string, object?> { ["ley"] = 4.0, ["lito"] = "C" }),
                 new(new(1, 1, 1), new Dictionary<string, object?> { ["ley"] = 8.0, ["lito"] = "A" })],
                updater.ReadFields(context).Where(c => c.Name is "ley" or "lito").ToList(), overwrite: true);
            Assert.Equal((1, 1), (inserted.Inserted, inserted.Updated));
            Assert.Equal(8.0, Ley(info, 1, 1, 1));

            // Deleting the block inserted above brings the table back to its three original
            // blocks.
            Assert.Equal(1, updater.Delete(context, [new(3, 1, 1)]).Deleted);
            Assert.Equal(3, RMFreeCore.Data.BlockDataSourceFactory.Create(type).CountBlocks(info));
        }
        finally { CoreTestDatabases.Drop(type, info.NombreTablaBlks); }
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void FormulaIsWrittenToTheChosenBlocks(BlockDatabaseType type)
    {
        DbBlkInfo info = CoreTestDatabases.BlockTable(type, (1, 1, 1, 0.5, "A"), (1, 1, 2, 2.5, "B"));
        try
        {
            var context = new BlockDataSourceContext { DatabaseInfo = info };
            var updater = new BlockDatabaseUpdater();
            DbColumnInfo ley = updater.ReadFields(context).Single(c => c.Name == "ley");
            // The formula runs only on (1, 1, 2): 2.5 * 2 = 5.0, while (1, 1, 1) keeps 0.5.
            var result = updater.UpdateFieldsFormula(context, [new(1, 1, 2)], [ley], "ley * 2");
            Assert.Equal(5.0, Ley(info, 1, 1, 2));
            Assert.Equal(0.5, Ley(info, 1, 1, 1));
        }
        finally { CoreTestDatabases.Drop(type, info.NombreTablaBlks); }
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ManyBlocksGoThroughTheServerStage(BlockDatabaseType type)
    {
        DbBlkInfo info = CoreTestDatabases.BlockTable(type, (1, 1, 1, 0.5, "A"));
        try
        {
            var context = new BlockDataSourceContext { DatabaseInfo = info };
            var updater = new BlockDatabaseUpdater();
            var fields = updater.ReadFields(context).Where(c => c.Name is "ley" or "lito").ToList();
            // 300 blocks along x with ley x * 0.5, so block 300 gets 150.0.
            var rows = Enumerable.Range(1, 300).Select(x => new BlockDatabaseInsertRow(new(x, 1, 1),
                new Dictionary<string, object?> { ["ley"] = x * 0.5, ["lito"] = "S" })).ToList();
            var inserted = updater.Insert(context, rows, fields, overwrite: true);
            // (1, 1, 1) already exists, so 299 are inserted and 1 is updated. It is not counted as
            // already equal: its ley 0.5 matches, but its lito changes from A to S.
            Assert.Equal((299, 1, 0), (inserted.Inserted, inserted.Updated, inserted.AlreadyEqual));
            Assert.Equal(150.0, Ley(info, 300, 1, 1));

            DbColumnInfo ley = fields.Single(c => c.Name == "ley");
            var updated = updater.UpdateField(context, rows.Select(r => r.Key).ToList(), ley, 2.0);
            // Block 4 was inserted with 4 * 0.5 = 2.0, so it is counted as already equal and the
            // other 299 are updated.
            Assert.Equal((299, 1), (updated.Updated, updated.AlreadyEqual)); // block 4 already held 2.0
            Assert.Equal(2.0, Ley(info, 300, 1, 1));
        }
        finally { CoreTestDatabases.Drop(type, info.NombreTablaBlks); }
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ManyBlocksAreWrittenAgainstTheGuardedField(BlockDatabaseType type)
    {
        DbBlkInfo info = CoreTestDatabases.BlockTable(type, (1, 1, 1, 0.5, "A"));
        try
        {
            var context = new BlockDataSourceContext { DatabaseInfo = info };
            var updater = new BlockDatabaseUpdater();
            var keys = Enumerable.Range(1, 300).Select(x => new BlockDatabaseKey(x, 1, 1)).ToList();
            // Inserts ley alone for every key and leaves lito unset.
            updater.Insert(context, keys.Select(k => new BlockDatabaseInsertRow(k, new Dictionary<string, object?> { ["ley"] = k.X * 0.5 })).ToList(),
                updater.ReadFields(context).Where(c => c.Name == "ley").ToList(), overwrite: true);
            // Adds a new numeric column au to the table, which is then written against the guarded
            // ley values.
            DbColumnInfo au = updater.CreateNumericField(context, "au");
            // Each expected row carries the ley that was just inserted, k.X * 0.5, so all 300
            // blocks match and all are updated.
            var result = updater.UpdateFieldValuesRequired(context, keys.Select(k => new BlockDatabaseFieldRow(k, 2.0)).ToList(), au,
                expectedRows: keys.Select(k => new BlockDatabaseExpectedRow(k, new Dictionary<string, object> { ["ley"] = k.X * 0.5 })).ToList());
            Assert.Equal(300, result.Updated);
        }
        finally { CoreTestDatabases.Drop(type, info.NombreTablaBlks); }
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void MixedCaseFieldIsUpdatedBlockByBlock(BlockDatabaseType type)
    {
        DbBlkInfo info = CoreTestDatabases.BlockTable(type, (1, 1, 1, 0.5, "A"));
        try
        {
            // The escaped name keeps the capital A, and ReadFields must then report the column as
            // "Au" exactly.
            using (IDatabaseEngine e = DatabaseEngineFactory.Create(info))
                e.ExecuteNonQuery($"ALTER TABLE {e.EscapeIdentifier(info.NombreTablaBlks)} ADD COLUMN {e.EscapeIdentifier("Au")} DOUBLE PRECISION");
            var context = new BlockDataSourceContext { DatabaseInfo = info };
            var updater = new BlockDatabaseUpdater();
            DbColumnInfo au = updater.ReadFields(context).Single(c => c.Name == "Au");
            // One key paired with one field-value pair updates exactly one block.
            Assert.Equal(1, updater.UpdateFields(context, [new(1, 1, 1)], [new(au, 3.0)]).Updated);
        }
        finally { CoreTestDatabases.Drop(type, info.NombreTablaBlks); }
    }
}
