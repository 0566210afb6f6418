/*
 * Reads saved server connections from two XML files in the application data folder: a schema file
 * that defines the table's columns and a data file with one row per connection. Both methods load
 * the same table and map a row to a ConnectionInfo in the same way, decrypting the stored password
 * through AesLegacy. LoadConnections returns every row, and LoadConnectionByCodigo returns only
 * the first row whose CODIGO matches.
 */
using System.Data;
using RMFreeCore.Models;
using RMFreeCore.Security;

namespace RMFreeCore.IO.Xml
{
    public static class ConnectionsXmlReader
    {
        /// <summary>Carga todas las conexiones guardadas.</summary>
        public static List<ConnectionInfo> LoadConnections(string appDataPath)
        {
            var schemaFile = Path.Combine(appDataPath, "CONNECTIONS_SERVER_schema.xml");
            var dataFile = Path.Combine(appDataPath, "CONNECTIONS_SERVER_data.xml");
            // If either file is missing there are no saved connections, so the method returns an
            // empty list instead of throwing.
            if (!File.Exists(schemaFile) || !File.Exists(dataFile))
                return [];
            var ds = new DataTable();
            // The schema is read before the data so that ReadXml fills the declared columns.
            ds.ReadXmlSchema(schemaFile);
            ds.ReadXml(dataFile);
            var result = new List<ConnectionInfo>(ds.Rows.Count);
            foreach (DataRow row in ds.Rows)
            {
                // NOMBRE, HOST, PORT and TIPO are read without a Contains check, so the schema
                // must declare them or the indexer throws. A DBNull in any of them becomes an
                // empty string through ToString.
                var ci = new ConnectionInfo
                {
                    Nombre = row["NOMBRE"]?.ToString() ?? "",
                    Host = row["HOST"]?.ToString() ?? "",
                    Port = row["PORT"]?.ToString() ?? "",
                    User = (row.Table.Columns.Contains("USER") && row["USER"] != DBNull.Value) ? (row["USER"]?.ToString() ?? "") : "",
                    Tipo = row["TIPO"]?.ToString() ?? "",
                    Database = (row.Table.Columns.Contains("DATABASE") && row["DATABASE"] != DBNull.Value) ? (row["DATABASE"]?.ToString() ?? "") : "",
                };
                // The password is set only when the column exists and holds a value. A blank value
                // stays empty and is not passed to the decryptor, and decryption errors are not
                // caught here.
                if (row.Table.Columns.Contains("PASSWORDCRP") && row["PASSWORDCRP"] != DBNull.Value)
                {
                    var crp = row["PASSWORDCRP"]?.ToString() ?? "";
                    ci.Password = string.IsNullOrWhiteSpace(crp) ? "" : AesLegacy.DecryptPasswordCrp(crp);
                }
                result.Add(ci);
            }
            return result;
        }

        /// <summary>Busca y devuelve la conexión con el Codigo indicado.</summary>
        public static ConnectionInfo? LoadConnectionByCodigo(string appDataPath, int codigo)
        {
            var schemaFile = Path.Combine(appDataPath, "CONNECTIONS_SERVER_schema.xml");
            var dataFile = Path.Combine(appDataPath, "CONNECTIONS_SERVER_data.xml");
            if (!File.Exists(schemaFile) || !File.Exists(dataFile))
                return null;
            var ds = new DataTable();
            ds.ReadXmlSchema(schemaFile);
            ds.ReadXml(dataFile);
            foreach (DataRow row in ds.Rows)
            {
                // Rows with no CODIGO column or value are skipped, and the first match is
                // returned, so later duplicates are never reached. Convert.ToInt32 throws on a
                // non-numeric value.
                if (row.Table.Columns.Contains("CODIGO") && row["CODIGO"] != DBNull.Value && Convert.ToInt32(row["CODIGO"]) == codigo)
                {
                    var ci = new ConnectionInfo
                    {
                        Nombre = row["NOMBRE"]?.ToString() ?? "",
                        Host = row["HOST"]?.ToString() ?? "",
                        Port = row["PORT"]?.ToString() ?? "",
                        User = (row.Table.Columns.Contains("USER") && row["USER"] != DBNull.Value) ? (row["USER"]?.ToString() ?? "") : "",
                        Tipo = row["TIPO"]?.ToString() ?? "",
                        Database = (row.Table.Columns.Contains("DATABASE") && row["DATABASE"] != DBNull.Value) ? (row["DATABASE"]?.ToString() ?? "") : "",
                    };
                    if (row.Table.Columns.Contains("PASSWORDCRP") && row["PASSWORDCRP"] != DBNull.Value)
                    {
                        var crp = row["PASSWORDCRP"]?.ToString() ?? "";
                        ci.Password = string.IsNullOrWhiteSpace(crp) ? "" : AesLegacy.DecryptPasswordCrp(crp);
                    }
                    return ci;
                }
            }
            // Null means either that the files are missing or that no row matched.
            return null;
        }
    }
}
