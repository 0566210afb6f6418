using System.Data;
using System.Globalization;
using RMFreeCore.Common;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;

namespace RMFreeCore.Services;

/// <summary>The deposit catalogue (PROJECTS_{schema,data}.xml) of a user storage.</summary>
public sealed class DepositsCatalog
{
    public DepositsCatalog(RecMinUserStorage storage)
    {
        Storage = storage ?? throw new ArgumentNullException(nameof(storage));
        DirectoryPath = Path.GetFullPath(storage.CatalogDirectory);
        Table = RecMinProCatalog.ReadTable(DirectoryPath, "PROJECTS", true);
    }

    public RecMinUserStorage Storage { get; }

    public string DirectoryPath { get; }

    public DataTable Table { get; }

    /// <summary>The cell as text; a missing column or a null cell gives "".</summary>
    public static string Text(DataRow row, string column) =>
        row.Table.Columns.Contains(column) && row[column] is not DBNull
            ? Convert.ToString(row[column], CultureInfo.InvariantCulture) ?? ""
            : "";

    public static string DatabaseTypeLabel(BlockDatabaseType type) => type switch
    {
        BlockDatabaseType.PostgreSql => "PostgreSQL",
        BlockDatabaseType.MySql => "MySQL",
        BlockDatabaseType.MariaDb => "MariaDB",
        _ => type.ToString()
    };

    /// <summary>A catalogue row as a deposit, read as DepositsXmlReader reads it.</summary>
    public static DepositInfo Deposit(DataRow row)
    {
        static int Number(string text) => int.TryParse(text.Trim(), out int value) ? value : 0;
        static double Real(string text) => double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ? value : 0;
        DepositInfo deposit = new()
        {
            Nombre = Text(row, "NOMBRE").Trim(),
            ZonaUtm = Number(Text(row, "USO")),
            Hemi = Text(row, "HEMISFERIO").Trim(),
            Codigo = Number(Text(row, "CODIGO")),
            IdConnection = Number(Text(row, "ID_CONEXION")),
            TipoBd = DepositsXmlReader.ReadDatabaseType(Text(row, "TIPO_DB")),
            Directorio = Text(row, "DIRECTORIO").Trim(),
            BdGeodata = Text(row, "BD_GEODATA").Trim(),
            OrigenX = Real(Text(row, "ORIGEN_X")),
            OrigenY = Real(Text(row, "ORIGEN_Y")),
            Descripcion = Text(row, "DESCRIPCION")
        };
        if (deposit.IsAccess)
        {
            string file = Text(row, "ARCHIVO_MDB").Trim();
            deposit.FileAccess = file.Length > 0 ? file : Path.Combine(deposit.Directorio, "geo_data", deposit.BdGeodata + ".mdb");
        }
        return deposit;
    }

    /// <summary>The targets (file or server database) of the deposits already catalogued.</summary>
    internal HashSet<string> ProKnownTargets()
    {
        using DataTable servers = RecMinProCatalog.ReadTable(DirectoryPath, "CONNECTIONS_SERVER", true);
        HashSet<string> known = new(StringComparer.OrdinalIgnoreCase);
        foreach (DataRow row in Table.Rows)
        {
            DepositInfo deposit;
            try { deposit = RecMinProCatalog.SourceDeposit(row, DirectoryPath); }
            catch (Exception ex) when (ex is ArgumentException or NotSupportedException or PathTooLongException) { continue; }
            known.Add(RecMinProCatalog.TargetKey(deposit, deposit.IsServer ? RecMinProCatalog.ConnectionById(servers, deposit.IdConnection) : null));
        }
        return known;
    }

    /// <summary>Whether an Access deposit of the catalogue already uses this file.</summary>
    public bool IsKnownFreeSource(string path)
    {
        string full = Path.GetFullPath(path);
        return Table.Rows.Cast<DataRow>().Select(row => RecMinProCatalog.SourceDeposit(row, DirectoryPath))
            .Any(deposit => deposit.IsAccess && string.Equals(deposit.FileAccess, full, StringComparison.OrdinalIgnoreCase));
    }
}
