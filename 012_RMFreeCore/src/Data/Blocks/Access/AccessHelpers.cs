/*
 * Loads a whole Access table into a DataTable through the ACE OLE DB provider, opening and
 * disposing one connection per call.
 */
using System.Data;
using System.Data.OleDb;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks.Access;

public static class AccessHelpers
{
    public static DataTable ReadTable(string mdbFilePath, string tableName)
    {
        // Both path checks throw before any connection is opened.
        if (string.IsNullOrWhiteSpace(mdbFilePath))
            throw new ArgumentException(
                "Ruta MDB vacía",
                nameof(mdbFilePath));

        if (!File.Exists(mdbFilePath))
            throw new FileNotFoundException(
                "Base de datos Access no encontrada",
                mdbFilePath);

        // The name is put inside square brackets in the query, so a closing bracket in it is
        // rejected. A null name passes this check because the comparison with true is false.
        if (tableName?.Contains(']') == true)
            throw new ArgumentException(
                "Nombre de tabla no válido",
                nameof(tableName));

        string connectionString =
          $"Provider=Microsoft.ACE.OLEDB.12.0;" +
          $"Data Source={mdbFilePath};" +
          $"Persist Security Info=False;";

        using OleDbConnection connection = new OleDbConnection(connectionString);

        connection.Open();

        string query = $"SELECT * FROM [{tableName}]";

        using OleDbCommand command = new OleDbCommand(query, connection);

        using OleDbDataAdapter adapter = new OleDbDataAdapter(command);

        DataTable table = new DataTable();

        adapter.Fill(table);

        return table;
    }
}
