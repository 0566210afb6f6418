/*
 * Loads the deposit list from a schema file and a data file in the given folder and returns
 * DepositInfo objects sorted by name. If either file is absent, the result is an empty list.
 * Optional columns fall back to zero or empty text when the table lacks them. ReadDatabaseType
 * maps the database type text to an enum, and Access deposits get a resolved file path.
 */
using RMFreeCore.Models;
using RMFreeCore.Services;
using System.Data;

namespace RMFreeCore.IO.Xml;

public static class DepositsXmlReader
{
    public static List<DepositInfo> LoadDeposits(string appDataPath)
    {
        string schemaPath = Path.Combine(appDataPath, "PROJECTS_schema.xml");
        string dataPath = Path.Combine(appDataPath, "PROJECTS_data.xml");
        if (!File.Exists(schemaPath) || !File.Exists(dataPath))
            return new List<DepositInfo>();

        DataTable table = new();
        // The schema is read first so that ReadXml has the column definitions to load the rows
        // into.
        table.ReadXmlSchema(schemaPath);
        table.ReadXml(dataPath);
        List<DepositInfo> deposits = new(table.Rows.Count);
        foreach (DataRow row in table.Rows)
        {
            DepositInfo p = new()
            {
                Nombre = row["NOMBRE"]?.ToString()?.Trim() ?? "",
                ZonaUtm = row.Table.Columns.Contains("USO") ? SafeInt(row["USO"]) : 0,
                Hemi = row.Table.Columns.Contains("HEMISFERIO") ? row["HEMISFERIO"]?.ToString()?.Trim() ?? "" : "",
                Codigo = row.Table.Columns.Contains("CODIGO") ? SafeInt(row["CODIGO"]) : 0,
                IdConnection = row.Table.Columns.Contains("ID_CONEXION") ? SafeInt(row["ID_CONEXION"]) : 0,
                TipoBd = ReadDatabaseType(row.Table.Columns.Contains("TIPO_DB")
                    ? row["TIPO_DB"]?.ToString()
                    : null),
                Directorio = row.Table.Columns.Contains("DIRECTORIO") ? row["DIRECTORIO"]?.ToString()?.Trim() ?? "" : "",
                BdGeodata = row.Table.Columns.Contains("BD_GEODATA") ? row["BD_GEODATA"]?.ToString()?.Trim() ?? "" : "",
                OrigenX = row.Table.Columns.Contains("ORIGEN_X") ? SafeFloat(row["ORIGEN_X"]) : 0.0,
                OrigenY = row.Table.Columns.Contains("ORIGEN_Y") ? SafeFloat(row["ORIGEN_Y"]) : 0.0,
                Descripcion = row.Table.Columns.Contains("DESCRIPCION") ? row["DESCRIPCION"]?.ToString() ?? "" : ""
            };
            if (p.IsAccess)
            {
                // A non-blank ARCHIVO_MDB wins; otherwise the path is built from the directory and
                // database name, e.g. Directorio C:\Geo and BdGeodata mina give
                // C:\Geo\geo_data\mina.mdb.
                p.FileAccess = row.Table.Columns.Contains("ARCHIVO_MDB") && !string.IsNullOrWhiteSpace(row["ARCHIVO_MDB"]?.ToString())
                    ? row["ARCHIVO_MDB"]!.ToString()!.Trim()
                    : Path.Combine(p.Directorio, "geo_data", p.BdGeodata + ".mdb");
            }
            deposits.Add(p);
        }
        return deposits
            .OrderBy(p => p.Nombre, StringComparer.CurrentCultureIgnoreCase)
            .ToList();
    }

    public static BlockDatabaseType ReadDatabaseType(string? text)
    {
        // IsDefined rejects numeric text such as "99", which TryParse accepts even when no member
        // has that value.
        if (Enum.TryParse(text?.Trim(), ignoreCase: true, out BlockDatabaseType modern) &&
            Enum.IsDefined(modern))
        {
            return modern;
        }

        // For other labels, non-alphanumerics are stripped, so "MySQL/MariaDB" becomes
        // MySQLMariaDB and maps to MariaDb; null, empty or any other text yields MDB.
        string compact = new((text ?? "").Where(char.IsLetterOrDigit).ToArray());
        if (compact.Equals("MySQLMariaDB", StringComparison.OrdinalIgnoreCase))
            return BlockDatabaseType.MariaDb;
        return BlockDatabaseType.MDB;
    }

    /// <summary>
    /// DBNull reads as zero; any other value goes through Convert, which throws when the text is
    /// not a number.
    /// </summary>
    private static int SafeInt(object v) => v == DBNull.Value ? 0 : Convert.ToInt32(v);
    private static double SafeFloat(object v) => v == DBNull.Value ? 0.0 : Convert.ToDouble(v);
    private static bool SafeBool(object v)
    {
        if (v == DBNull.Value) return false;
        if (v is bool b) return b;
        return Convert.ToInt32(v) != 0;
    }
}
