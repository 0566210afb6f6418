/*
 * Reads Excel workbooks through the ACE OLEDB provider, listing worksheet names and returning one
 * sheet's cells as rows of strings. Each public method opens and disposes its own connection.
 */
using System.Data;
using System.Data.OleDb;

namespace RMFreeCore.Data.Blocks;

public static class BlockSpreadsheetReader
{
    private static OleDbConnection Open(string path)
    {
        // HDR=NO keeps the first row as data. IMEX=1 with ImportMixedTypes=Text reads columns that
        // mix numbers and text as text.
        var connection = new OleDbConnection(new OleDbConnectionStringBuilder
        {
            Provider = "Microsoft.ACE.OLEDB.12.0", DataSource = Path.GetFullPath(path),
            ["Extended Properties"] = "Excel 8.0;HDR=NO;IMEX=1;TypeGuessRows=0;ImportMixedTypes=Text"
        }.ConnectionString);
        connection.Open();
        return connection;
    }

    public static string[] Sheets(string path)
    {
        using var connection = Open(path);
        // Worksheets are the table entries whose name ends in '$' once surrounding single quotes
        // are trimmed; other entries are dropped.
        return connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null)?.Rows.Cast<DataRow>()
            .Select(r => Convert.ToString(r["TABLE_NAME"]) ?? "").Where(n => n.Trim('\'').EndsWith('$')).ToArray()
            ?? Array.Empty<string>();
    }

    public static List<string[]> Read(string path, string sheet, CancellationToken token = default)
    {
        using var connection = Open(path);
        using var command = connection.CreateCommand();
        // Quotes are stripped from the sheet name and any ] is doubled so the name can sit inside
        // square brackets.
        command.CommandText = "SELECT * FROM [" + sheet.Trim('\'').Replace("]", "]]") + "]";
        using var reader = command.ExecuteReader();
        var rows = new List<string[]>();
        while (reader.Read())
        {
            token.ThrowIfCancellationRequested();
            var values = new string[reader.FieldCount];
            for (var i = 0; i < values.Length; i++)
            {
                var value = reader.GetValue(i);
                // Empty cells become "", dates use the round-trip "O" format, and other values use
                // the invariant culture, so the text does not depend on the machine's locale.
                values[i] = value is DBNull ? "" : value is DateTime d
                    ? d.ToString("O", System.Globalization.CultureInfo.InvariantCulture)
                    : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) ?? "";
            }
            rows.Add(values);
            // The check runs after adding, so 2,000,001 rows are accepted and the next row throws.
            if (rows.Count > 2_000_001) throw new ArgumentException("ImportTooLarge");
        }
        return rows;
    }
}
