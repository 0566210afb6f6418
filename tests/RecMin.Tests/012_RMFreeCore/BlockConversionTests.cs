/*
 * Copies and reshapes block-model tables in scratch databases. Each test creates a block table
 * keyed by idx, idy and idz, then registers it with Catalogue in _blks_index, because the
 * converter and the table manager read the model's geometry and metadata from that row. The tests
 * copy a filtered model from one engine to the other, change a table's design and then delete the
 * table, and build an empty copy whose plan swaps a deleted field for a new one of the same name.
 */
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

public class BlockConversionTests
{
    /// <summary>Writes the source model's catalogue row (_blks_index) with its geometry.</summary>
    internal static void Catalogue(DbBlkInfo info)
    {
        using IDatabaseEngine e = DatabaseEngineFactory.Create(info);
        // Quotes each identifier with the engine's own escaping, so one DDL string serves every
        // engine.
        string q(string n) => e.EscapeIdentifier(n);
        // PostgreSQL gets REAL for the geometry columns; every other engine gets FLOAT.
        string real = info.TipoDb == BlockDatabaseType.PostgreSql ? "REAL" : "FLOAT";
        // name_table is the primary key, so a database can register each block table only once.
        // The other columns hold the origin, the block sizes, the UTM zone, the hemisphere and the
        // weight field.
        e.ExecuteNonQuery($"CREATE TABLE {q("_blks_index")} ({q("name_table")} VARCHAR(63) PRIMARY KEY, {q("type")} SMALLINT, {q("origen_x")} {real}, {q("origen_y")} {real}, {q("origen_z")} {real}, {q("size_x")} {real}, {q("size_y")} {real}, {q("size_z")} {real}, {q("zonautm")} SMALLINT, {q("hemi")} VARCHAR(1), {q("campo_peso")} VARCHAR(100))");
        // Writes the fixed geometry that the conversion test reads back: origin (1000, 2000, 300),
        // blocks 5 by 5 by 10, zone 30, hemisphere N and an empty weight field. Only the table
        // name is passed as a parameter.
        e.ExecuteNonQuery($"INSERT INTO {q("_blks_index")} VALUES (@t, 1, 1000, 2000, 300, 5, 5, 10, 30, 'N', '')", e.CreateParameter("@t", info.NombreTablaBlks));
    }

    /// <summary>
    /// Runs once in each direction, so each engine serves as both source and target.
    /// </summary>
    [Theory]
    [InlineData(BlockDatabaseType.PostgreSql, BlockDatabaseType.MariaDb)]
    [InlineData(BlockDatabaseType.MariaDb, BlockDatabaseType.PostgreSql)]
    public void BlockModelIsCopiedToTheOtherEngine(BlockDatabaseType from, BlockDatabaseType to)
    {
        using var source = new CoreTestDatabases.Scratch(from);
        using var target = new CoreTestDatabases.Scratch(to);
        DbBlkInfo info = source.Info;
        // The name must be set before Catalogue runs, so that the catalogue row points at
        // blk_source.
        info.NombreTablaBlks = "blk_source";
        using (IDatabaseEngine e = source.Open())
        {
            string q(string n) => e.EscapeIdentifier(n);
            e.ExecuteNonQuery($"CREATE TABLE {q("blk_source")} ({q("idx")} INTEGER NOT NULL, {q("idy")} INTEGER NOT NULL, {q("idz")} INTEGER NOT NULL, {q("ley")} DOUBLE PRECISION, {q("lito")} VARCHAR(20), PRIMARY KEY ({q("idx")}, {q("idy")}, {q("idz")}))");
            // Three blocks; only blocks 2 and 3 have lito 'B'.
            e.ExecuteNonQuery($"INSERT INTO {q("blk_source")} VALUES (1, 1, 1, 0.5, 'A'), (2, 1, 1, 1.5, 'B'), (3, 1, 1, 2.5, 'B')");
        }
        Catalogue(info);

        DbBlkInfo destination = target.Info;
        destination.NombreTablaBlks = "blk_copy";
        // With applyFilter true, the clause lito = 'B' keeps blocks 2 and 3, so Copied is 2. The
        // read-back below expects FieldWeight "ley" even though the source row's campo_peso is
        // empty, so it comes from weightField.
        var result = new BlockDatabaseConverter().Convert(new BlockDataSourceContext { DatabaseInfo = info, WhereClause = "lito = 'B'" }, destination, applyFilter: true, weightField: "ley", lithologyField: "lito");
        Assert.Equal(2, result.Copied);

        // Counts the rows through the target engine's own data source rather than the converter's
        // result.
        Assert.Equal(2, RMFreeCore.Data.BlockDataSourceFactory.Create(to).CountBlocks(result.Destination));
        BlockInfo copied = BlkTablesService.ReadBlockInformation(result.Destination, true);
        // Origin x 1000, size x 5, size z 10, zone 30 and hemisphere N match the source's
        // catalogue row.
        Assert.Equal((1000f, 5f, 10f, 30, "N", "ley"), (copied.OrigenX, copied.SizeX, copied.SizeZ, copied.ZonaUtm, copied.Hemi, copied.FieldWeight));
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void BlockTableDesignIsChangedThenDeleted(BlockDatabaseType type)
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
        Catalogue(info);
        var manager = new BlockTableManager();
        BlockTableSnapshot before = manager.Read(info);
        Assert.Equal(1, before.Rows);
        // Fields gives an editable field list built from the snapshot. The plan pairs this list
        // with the original snapshot and metadata.
        var fields = BlockTableDefinition.Fields(before);
        fields.Single(f => f.Name == "lito").Indexed = true;
        fields.Add(new BlockTableField { Name = "densidad", Type = "Double" });
        // Applies two changes: an index on lito and a new double column densidad.
        manager.Apply(new BlockTablePlan(before, before.Metadata, fields));

        BlockTableSnapshot after = manager.Read(info);
        Assert.Contains(after.Columns, c => c.Name == "densidad" && c.DataType == typeof(double));
        Assert.Contains(after.Indexes, i => i.Columns.SequenceEqual(["lito"]));
        // The single row survives the design change.
        Assert.Equal(1, after.Rows);

        manager.Delete(after);
        using IDatabaseEngine check = db.Open();
        Assert.False(check.TableExists("blk_model"));
        // Delete removes the catalogue row as well as the table, so _blks_index ends up empty.
        Assert.Equal(0L, Convert.ToInt64(check.ExecuteScalar("SELECT COUNT(*) FROM " + check.EscapeIdentifier("_blks_index"))));
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void DeletedFieldIsReplacedByANewOneOfTheSameNameInACopy(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        DbBlkInfo info = db.Info;
        info.NombreTablaBlks = "blk_model";
        using (IDatabaseEngine e = db.Open())
        {
            string q(string n) => e.EscapeIdentifier(n);
            // This table has no ley column; lito is its only non-key field.
            e.ExecuteNonQuery($"CREATE TABLE {q("blk_model")} ({q("idx")} INTEGER NOT NULL, {q("idy")} INTEGER NOT NULL, {q("idz")} INTEGER NOT NULL, {q("lito")} VARCHAR(20), PRIMARY KEY ({q("idx")}, {q("idy")}, {q("idz")}))");
        }
        Catalogue(info);
        var manager = new BlockTableManager();
        BlockTableSnapshot before = manager.Read(info);
        var fields = BlockTableDefinition.Fields(before);
        fields.Single(f => f.Name == "lito").Delete = true;
        // Re-adding lito as a Double while the old lito is marked Delete gives the plan two fields
        // with one name.
        fields.Add(new BlockTableField { Name = "lito", Type = "Double" });
        DbBlkInfo copy = BlockTableDefinition.Copy(info);
        copy.NombreTablaBlks = "blk_copy";
        // CloneEmpty builds a new table under the copy's name from the plan. The check below
        // expects the added Double lito to replace the deleted text column.
        manager.CloneEmpty(new BlockTablePlan(before, before.Metadata, fields), copy);

        Assert.Contains(manager.Read(copy).Columns, c => c.Name == "lito" && c.DataType == typeof(double));
    }
}
