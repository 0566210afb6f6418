/*
 * Opens Access databases through the ACE OLE DB provider to find out which block tables they hold.
 * The two name readers work differently. One collects every non-null "id" from the "indice" table.
 * The other returns "name_table" from the first row of "_blks_index". The format check only asks
 * whether "_blks_index" is among the tables: it returns "MDB" if so and "MDBFREE" if not. Each
 * method opens and disposes its own connection, so calls share no state.
 */
using System.Data;
using System.Data.OleDb;

namespace RMFreeCore.Data.Blocks.Access;

public static class AccessBlockSchemaReader
{
    /// <summary>
    /// A blank path or a missing "id" column in "indice" gives an empty list, and a missing file
    /// throws FileNotFoundException. Rows whose id is DBNull are skipped, so rows with ids "A" and
    /// null yield a one-item list.
    /// </summary>
    public static List<string> GetBlockTableNamesFromMdbFree(
        string mdbFilePath)
    {
        var tables = new List<string>();

        if (string.IsNullOrWhiteSpace(mdbFilePath))
            return tables;

        if (!File.Exists(mdbFilePath))
            throw new FileNotFoundException(
                "Base de datos MDB no encontrada",
                mdbFilePath);

        string connectionString =
            $"Provider=Microsoft.ACE.OLEDB.12.0;" +
            $"Data Source={mdbFilePath};" +
            $"Persist Security Info=False;";

        using OleDbConnection connection =
            new OleDbConnection(connectionString);

        connection.Open();

        string query = "SELECT * FROM indice";

        using OleDbCommand command =
            new OleDbCommand(query, connection);

        using OleDbDataAdapter adapter =
            new OleDbDataAdapter(command);

        DataTable data = new DataTable();

        adapter.Fill(data);

        if (!data.Columns.Contains("id"))
            return tables;

        foreach (DataRow row in data.Rows)
        {
            if (row["id"] != DBNull.Value)
                tables.Add(row["id"].ToString()!);
        }

        return tables;
    }

    /// <summary>
    /// Only the first row is read, so with "blk_a" and "blk_b" in _blks_index the result is
    /// "blk_a". A blank path, a missing column, no rows or a null value all give an empty string.
    /// </summary>
    public static string GetBlockTableNameFromMdb(
        string mdbFilePath)
    {
        if (string.IsNullOrWhiteSpace(mdbFilePath))
            return string.Empty;

        if (!File.Exists(mdbFilePath))
            throw new FileNotFoundException(
                "Base de datos MDB no encontrada",
                mdbFilePath);

        string connectionString =
            $"Provider=Microsoft.ACE.OLEDB.12.0;" +
            $"Data Source={mdbFilePath};" +
            $"Persist Security Info=False;";

        using OleDbConnection connection =
            new OleDbConnection(connectionString);

        connection.Open();

        string query =
            "SELECT * FROM _blks_index";

        using OleDbCommand command =
            new OleDbCommand(query, connection);

        using OleDbDataAdapter adapter =
            new OleDbDataAdapter(command);

        DataTable data = new DataTable();

        adapter.Fill(data);

        if (!data.Columns.Contains("name_table"))
            return string.Empty;

        if (data.Rows.Count == 0)
            return string.Empty;

        return data.Rows[0]["name_table"] == DBNull.Value
            ? string.Empty
            : data.Rows[0]["name_table"].ToString()!;
    }

    /// <summary>
    /// No path check is made here, so a blank or missing path only fails when Open is called.
    /// </summary>
    public static string GetMdbBlockFormat(string mdbFilePath)
    {
        using OleDbConnection conn =
            new("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" +
                mdbFilePath + ";");

        conn.Open();

        // The schema rows are scanned in order, and the first TABLE_NAME equal to "_blks_index",
        // ignoring case, ends the search.
        DataTable tables =
            conn.GetSchema("Tables");

        foreach (DataRow row in tables.Rows)
        {
            string tableName =
                row["TABLE_NAME"].ToString()!;

            // El formato completo existe si _blks_index está presente
            if (tableName.Equals(
                    "_blks_index",
                    StringComparison.OrdinalIgnoreCase))
            {
                return "MDB";
            }
        }

        return "MDBFREE";
    }
}
