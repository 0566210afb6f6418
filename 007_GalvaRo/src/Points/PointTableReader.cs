/*
 * Turns delimited CSV files or GSLIB text files into point tables. Each format reader only works
 * out the header names and provides a factory that re-reads the file's data rows. Read calls that
 * factory twice: first to flag columns holding any non-numeric text, then to build one point per
 * row. Coordinate and number columns are found by case-insensitive aliases. Rows without usable X,
 * Y and Z are counted as omitted rather than failing the load.
 */
using System.Globalization;
using Microsoft.VisualBasic.FileIO;
using GarmeRen;

namespace GalvaRo.Points;

/// <summary>Reads CSV and GSLIB point tables.</summary>
public static class PointTableReader {
    public static PointTable Csv(string path, char? delimiter = null) {
        using var r = new StreamReader(path);
        string first = r.ReadLine() ?? throw new System.ArgumentException("EmptyFile");
        // The delimiter is guessed only from the first raw line when none is given.
        char separator = delimiter ?? DetectDelimiter(first);
        string[] names = Rows(path, separator).FirstOrDefault() ?? throw new System.ArgumentException("EmptyFile");
        // Row 0 of the parsed file is the header, so data starts at row 1.
        return Read(names, () => Rows(path, separator).Skip(1));

        static IEnumerable<string[]> Rows(string path, char separator) {
            using var parser = new TextFieldParser(path) { TextFieldType = FieldType.Delimited, HasFieldsEnclosedInQuotes = true, TrimWhiteSpace = true };
            parser.SetDelimiters(separator.ToString());
            while (!parser.EndOfData) yield return parser.ReadFields() ?? System.Array.Empty<string>();
        }
    }

    public static PointTable Gslib(string path, char[]? delimiters = null) {
        using var header = new StreamReader(path);
        // The first line is a title and is ignored. The second line must give a column count from
        // 3 to 10000, followed by one name per line.
        if (header.ReadLine() == null || !int.TryParse(header.ReadLine()?.Trim(), out int count) || count is < 3 or > 10000)
            throw new System.ArgumentException("InvalidGslib");
        var names = new string[count];
        for (int i = 0; i < count; i++) names[i] = header.ReadLine()?.Trim() ?? throw new System.ArgumentException("InvalidGslib");
        return Read(names, () => Rows(path, count, delimiters));

        static IEnumerable<string[]> Rows(string path, int count, char[]? delimiters) {
            using var reader = new StreamReader(path);
            // Skips the title line, the count line and the count name lines.
            for (int i = 0; i < count + 2; i++) reader.ReadLine();
            while (reader.ReadLine() is { } line)
                if (!string.IsNullOrWhiteSpace(line))
                    yield return line.Split(delimiters ?? [' ', '\t'], System.StringSplitOptions.RemoveEmptyEntries);
        }
    }

    static PointTable Read(string[] names, System.Func<IEnumerable<string[]>> rows) {
        // Find returns the first header that matches any alias after trimming, or -1. The number
        // column is optional, but X, Y and Z are required.
        int x = Find(["X", "EAST", "ESTE", "EASTING", "XC", "X_COORD", "COORDX", "XCOORD"]);
        int y = Find(["Y", "NORTH", "NORTE", "NORTHING", "YC", "Y_COORD", "COORDY", "YCOORD"]);
        int z = Find(["Z", "COTA", "ELEVATION", "ELEVACION", "ELEVACIÓN", "RL", "ZC", "Z_COORD", "COORDZ", "ZCOORD"]);
        int number = Find(["N", "NUMBER", "NUMERO", "NÚMERO", "ID", "POINTID"]);
        if (x < 0 || y < 0 || z < 0) throw new System.ArgumentException("MissingCoordinates");
        var source = Enumerable.Range(0, names.Length).Where(i => i != x && i != y && i != z && i != number).ToArray();
        var text = new bool[names.Length];
        foreach (string[] row in rows())
            foreach (int i in source)
                if (i < row.Length && !Missing(row[i]) && !Number(row[i], out _)) text[i] = true;
        int[] values = source.Where(i => !text[i]).ToArray();
        var seen = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);
        var fields = new List<PointFieldDef>();
        foreach (int i in values) {
            string name = string.IsNullOrWhiteSpace(names[i]) ? "Campo" + (i + 1) : names[i].Trim();
            string baseName = name;
            // Names that differ only in case still collide. For example, "Au" and "au" become "Au"
            // and "au_2", and a third one becomes "au_3".
            for (int n = 2; !seen.Add(name); n++) name = baseName + "_" + n;
            // Index is the position within values, which matches the layout of each point's Values
            // array.
            fields.Add(new PointFieldDef { Name = name, Index = fields.Count });
        }
        var entities = new List<PointEntity>();
        int total = 0, omitted = 0;
        foreach (string[] row in rows()) {
            total++;
            if (x >= row.Length || y >= row.Length || z >= row.Length || !Number(row[x], out double px)
                || !Number(row[y], out double py) || !Number(row[z], out double pz)) {
                omitted++;
                continue;
            }
            var item = new double?[values.Length];
            for (int i = 0; i < values.Length; i++) if (values[i] < row.Length && Number(row[values[i]], out double v)) item[i] = v;
            // The default number is the 1-based row count, which includes omitted rows. A positive
            // whole number from the number column replaces it.
            int id = total;
            if (number >= 0 && number < row.Length && Number(row[number], out double raw) && raw > 0 && raw <= int.MaxValue && raw == System.Math.Truncate(raw))
                id = (int)raw;
            entities.Add(new PointEntity {
                Position = new Point3D(px, py, pz), Number = id, Values = item,
                Text = string.Empty, Text2 = string.Empty
            });
        }
        return new PointTable(fields, entities, source.Count(i => text[i]), omitted);

        int Find(string[] aliases) =>
            System.Array.FindIndex(names, n => aliases.Contains(n.Trim(), System.StringComparer.OrdinalIgnoreCase));
    }

    static bool Missing(string s) => string.IsNullOrWhiteSpace(s) || s.Trim().Equals("NULL", System.StringComparison.OrdinalIgnoreCase)
        || s.Trim().Equals("NA", System.StringComparison.OrdinalIgnoreCase) || s.Trim().Equals("NaN", System.StringComparison.OrdinalIgnoreCase);

    static bool Number(string s, out double value) {
        value = 0;
        if (Missing(s)) return false;
        s = s.Trim();
        // A comma is treated as a decimal point only when there is no period. "1,5" becomes 1.5,
        // and so does "1,234", which becomes 1.234. "1,234.5" keeps its comma as a thousands
        // separator and gives 1234.5.
        if (s.Contains(',') && !s.Contains('.')) s = s.Replace(',', '.');
        // A value that parses to infinity, such as "1e400", counts as not a number.
        return double.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out value) && double.IsFinite(value);
    }

    static char DetectDelimiter(string line) {
        var counts = new Dictionary<char, int> { [';'] = 0, [','] = 0, ['\t'] = 0 };
        bool quoted = false;
        foreach (char c in line) {
            // Delimiter characters inside double quotes are not counted.
            if (c == '"') quoted = !quoted;
            else if (!quoted && counts.ContainsKey(c)) counts[c]++;
        }
        // The most frequent of semicolon, comma or tab wins. A line containing none of them still
        // returns one of the three.
        return counts.OrderByDescending(p => p.Value).First().Key;
    }
}
