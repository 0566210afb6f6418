using System.Data;
using System.Globalization;
using RMFreeCore.Common;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Blocks.Access;
using RMFreeCore.Data.Blocks.MySql;
using RMFreeCore.Data.Blocks.PostgreSql;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

/// <summary>
/// Reads a block model's geometry from its catalogue row: "indice" in an MDBFREE file,
/// "_blks_index" elsewhere (the columns BlockDatabaseConverter and BlockTableManager write).
/// </summary>
public static class BlkTablesService
{
    /// <summary>
    /// The block models of a deposit: for a server deposit the tables its database lists in
    /// _blks_index, for an Access deposit those of each .mdb file in its "blks" folder.
    /// </summary>
    public static List<DbBlkInfo> GetBlockTables(DepositInfo deposit, string? appDataPath = null)
    {
        ArgumentNullException.ThrowIfNull(deposit);
        if (deposit.IsAccess)
        {
            string folder = Path.Combine(deposit.Directorio, "blks");
            return Directory.Exists(folder)
                ? Directory.EnumerateFiles(folder, "*.mdb").OrderBy(f => f, StringComparer.OrdinalIgnoreCase)
                    .SelectMany(f => GetBlockTablesFromAccessFile(deposit, f)).ToList()
                : [];
        }
        ConnectionInfo connection = ConnectionsXmlReader.LoadConnectionByCodigo(appDataPath ?? RecMinPaths.AppDataPath, deposit.IdConnection)
            ?? throw new InvalidOperationException("The database connection is unavailable.");
        List<string> names = deposit.TipoBd == BlockDatabaseType.PostgreSql
            ? PostgreSqlBlocksData.ReadBlksIndexPostgres(connection, deposit.BdGeodata)
            : MySqlBlocksData.ReadBlksIndex(connection, deposit.BdGeodata);
        return names.Where(n => n.Length > 0).Select(n => new DbBlkInfo
        {
            TipoDb = deposit.TipoBd, Conexion = connection, GeodataDb = deposit.BdGeodata, NombreDbBlks = deposit.BdGeodata,
            NombreTablaBlks = n, NombreProject = deposit.Nombre, Editable = true
        }).ToList();
    }

    /// <summary>
    /// The block models of one Access file: every model of an MDBFREE file ("indice"), the one
    /// model of an MDB file (_blks_index).
    /// </summary>
    public static List<DbBlkInfo> GetBlockTablesFromAccessFile(DepositInfo deposit, string path)
    {
        ArgumentNullException.ThrowIfNull(deposit);
        string file = Path.GetFullPath(path);
        BlockDatabaseType type = AccessBlockSchemaReader.GetMdbBlockFormat(file) == "MDB" ? BlockDatabaseType.MDB : BlockDatabaseType.MDBFREE;
        List<string> names = type == BlockDatabaseType.MDBFREE
            ? AccessBlockSchemaReader.GetBlockTableNamesFromMdbFree(file)
            : [AccessBlockSchemaReader.GetBlockTableNameFromMdb(file)];
        return names.Where(n => n.Length > 0).Select(n => new DbBlkInfo
        {
            TipoDb = type, Directorio = Path.GetDirectoryName(file)!, NombreDbBlks = Path.GetFileName(file),
            NombreTablaBlks = n, NombreProject = deposit.Nombre, Editable = true
        }).ToList();
    }

    /// <summary>
    /// The catalogue row of the table. Without one row (none, or several), required throws and
    /// otherwise an empty BlockInfo comes back. The engine, when given, is used and left open.
    /// </summary>
    public static BlockInfo ReadBlockInformation(DbBlkInfo info, bool required = false, IDatabaseEngine? engine = null)
    {
        ArgumentNullException.ThrowIfNull(info);
        IDatabaseEngine open = engine ?? DatabaseEngineFactory.Create(info);
        try
        {
            string catalog = info.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index";
            DataTable rows = open.TableExists(catalog) ? BlockTableManager.MetadataRows(open, info) : new DataTable();
            if (rows.Rows.Count == 1) return ReadMetadataRow(rows.Rows[0], info.TipoDb == BlockDatabaseType.MDBFREE);
            if (required) throw new InvalidDataException("TableCatalogInvalid");
            return new BlockInfo();
        }
        finally
        {
            if (engine is null) open.Dispose();
        }
    }

    /// <summary>A catalogue row as BlockInfo; free selects the MDBFREE column names.</summary>
    public static BlockInfo ReadMetadataRow(DataRow row, bool free)
    {
        object? Value(params string[] names)
        {
            foreach (string name in names)
                if (row.Table.Columns.Contains(name) && row[name] is not DBNull) return row[name];
            return null;
        }
        float Single(string freeName, string name) => Convert.ToSingle(Value(free ? freeName : name) ?? 0f, CultureInfo.InvariantCulture);
        double Double(string freeName, string name) => Convert.ToDouble(Value(free ? freeName : name) ?? 0d, CultureInfo.InvariantCulture);
        string Text(params string[] names) => Convert.ToString(Value(names), CultureInfo.InvariantCulture) ?? "";
        return new BlockInfo
        {
            Type = Convert.ToInt16(Value("type") ?? (short)0, CultureInfo.InvariantCulture),
            OrigenX = Single("origenx", "origen_x"), OrigenY = Single("origeny", "origen_y"), OrigenZ = Single("origenz", "origen_z"),
            SizeX = Single("sizex", "size_x"), SizeY = Single("sizey", "size_y"), SizeZ = Single("sizez", "size_z"),
            RotationX = Single("rotation_x", "rotation_x"), RotationY = Single("rotation_y", "rotation_y"), RotationZ = Single("rotation_z", "rotation_z"),
            GiroZ = Single("giroz", "giroz"),
            IniX = Double("ini blkx", "inix"), IniY = Double("ini blky", "iniy"), IniZ = Double("ini blkz", "iniz"),
            FinX = Double("fin blkx", "finx"), FinY = Double("fin blky", "finy"), FinZ = Double("fin blkz", "finz"),
            ZonaUtm = Convert.ToInt32(Value("zonautm") ?? 0, CultureInfo.InvariantCulture),
            Hemi = Text("hemi"),
            FieldWeight = free ? Text("campo peso") : Text("campo_peso"),
            FieldFactorVolume = free ? Text("factor volumen") : Text("factor_volumen", "campo_factor_volumen", "factor volumen"),
            FieldLithology = free ? Text("campo lito") : Text("campo_lito", "campo_txt")
        };
    }
}
