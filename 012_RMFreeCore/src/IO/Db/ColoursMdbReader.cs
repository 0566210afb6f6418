/*
 * Reads colour legends out of an Access database file through OLE DB, querying the COLORES table.
 * One method returns the sorted, distinct legend names, and the other rebuilds every legend with
 * its colour intervals. Each method opens, uses and closes its own connection, and each builds its
 * own provider string, so the two can target different ACE provider versions. A missing file gives
 * an empty list without any connection being opened.
 */
using System.Data.OleDb;
using System.Drawing;
using RMFreeCore.IO.Xml;

namespace RMFreeCore.IO.Db;

public static class ColoursMdbReader
{
    public static List<String> LoadColourNames(string mdbPath)
    {
        List<string> list = new List<string>();

        // A path that does not exist yields an empty list rather than an OLE DB error.
        if (!File.Exists(mdbPath))
            return list;

        string connectionString =
            "Provider=Microsoft.ACE.OLEDB.16.0;" +
            "Data Source=" + mdbPath + ";" +
            "Persist Security Info=False;";

        using (OleDbConnection conn = new OleDbConnection(connectionString))
        {
            conn.Open();

            string sql =
                "SELECT DISTINCT NOMBRE " +
                "FROM COLORES " +
                "ORDER BY NOMBRE;";

            using (OleDbCommand cmd = new OleDbCommand(sql, conn))
            using (OleDbDataReader reader = cmd.ExecuteReader())
            {
                if (reader != null)
                {
                    while (reader.Read())
                    {
                        // Rows whose NOMBRE is NULL are skipped, so the list holds only real names
                        // in the order set by ORDER BY.
                        if (reader["NOMBRE"] != DBNull.Value)
                            list.Add(reader["NOMBRE"]?.ToString() ?? "");
                    }
                }

                return list;
            }
        }
    }

    public static List<LegendDefinition> LoadFreeLegends(string mdbPath)
    {
        List<LegendDefinition> result = new List<LegendDefinition>();

        if (!File.Exists(mdbPath))
            return result;

        string connectionString =
            "Provider=Microsoft.ACE.OLEDB.12.0;" +
            "Data Source=" + mdbPath + ";" +
            "Persist Security Info=False;";

        using (OleDbConnection conn = new OleDbConnection(connectionString))
        {
            conn.Open();

            string sql =
                "SELECT NOMBRE, DESDE, HASTA, COLOR " +
                "FROM COLORES " +
                "ORDER BY NOMBRE, DESDE;";

            using (OleDbCommand cmd = new OleDbCommand(sql, conn))
            using (OleDbDataReader reader = cmd.ExecuteReader())
            {
                // Rows are grouped by NOMBRE: the first row for a name creates its legend, and
                // every later row only adds an item to it.
                Dictionary<string, LegendDefinition> dict =
                    new Dictionary<string, LegendDefinition>();

                while (reader.Read())
                {
                    // A NULL NOMBRE converts to an empty string, so such rows end up together in a
                    // legend named "".
                    string name = reader["NOMBRE"].ToString() ?? "";
                    double min = Convert.ToDouble(reader["DESDE"]);
                    // COLOR is stored exactly as read. FreeLegendImport.Convert later reorders its
                    // bytes into a proper ARGB value.
                    int argb = Convert.ToInt32(reader["COLOR"]);

                    if (!dict.ContainsKey(name))
                    {
                        dict[name] = new LegendDefinition
                        {
                            Name = name,
                            IsNumeric = true,
                            IsInterval = true,
                            NullColor = Color.Gray.ToArgb()
                        };
                    }

                    dict[name].Items.Add(new LegendItem
                    {
                        MinValue = min,
                        ColorArgb = argb
                    });
                }

                foreach (LegendDefinition l in dict.Values)
                {
                    // Items are re-sorted from the highest MinValue down, so rows with DESDE 0, 10
                    // and 20 become items 20, 10, 0.
                    l.Items = l.Items
                                .OrderByDescending(x => x.MinValue)
                                .ToList();
                }

                return dict.Values.ToList();
            }
        }
    }
}
