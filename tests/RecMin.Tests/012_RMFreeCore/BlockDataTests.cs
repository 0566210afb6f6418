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
        DbBlkInfo info = CoreTestDatabases.BlockTable(type, (1, 1, 1, 0.5, "A"), (1, 1, 2, 2.5, "B"));
        try
        {
            using IDatabaseEngine engine = DatabaseEngineFactory.Create(info);
            Assert.True(engine.TableExists(info.NombreTablaBlks));
            Assert.Contains(info.NombreTablaBlks, engine.ListTableNames());
            Assert.Equal(new[] { "idx", "idy", "idz", "ley", "lito" }, engine.GetTableSchema(info.NombreTablaBlks).Select(c => c.Name));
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
            Assert.Equal(2, source.CountBlocks(info, "ley > 1"));
            var read = new List<(int, string)>();
            source.ReadBlocks(info, ["idx", "LITO"], r => read.Add((Convert.ToInt32(r[0]), (string)r[1])), "lito = 'B'", 1);
            Assert.Equal("B", Assert.Single(read).Item2);

            using var reader = new BlockRecordReader();
            BlockRow? row = reader.Read(new BlockDataSourceContext { DatabaseInfo = info }, 1, 1, 2);
            Assert.Equal(2.5, Convert.ToDouble(row!.Values["ley"]));
            Assert.Null(reader.Read(new BlockDataSourceContext { DatabaseInfo = info }, 9, 9, 9));
        }
        finally { CoreTestDatabases.Drop(type, info.NombreTablaBlks); }
    }
}
