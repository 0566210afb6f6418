/*
 * Builds export tables from a batch snapshot and writes them as delimited text. Datasets copies
 * each known draft and drops the token column. It adds hole-name and catalog label columns,
 * renames assay element columns to readable labels, and moves key fields to the front, flagging
 * them as default export fields. It also joins collar and survey rows into a flat "situacion"
 * table. Write emits one table with quoting. Bundle writes several tables to sibling files through
 * temporary files and restores replaced files when a commit step fails.
 */
using System.Data;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace RMFreeCore.Data.Factory;

public static class SondeoBatchExport
{
    private const string DefaultField = "SondeoExportDefault";

    /// <summary>
    /// Reads the flag set by Prioritize; results follow column order, so prioritized fields come
    /// first.
    /// </summary>
    public static string[] DefaultFields(DataTable table) =>
        table.Columns.Cast<DataColumn>().Where(c => c.ExtendedProperties["SondeoExportDefault"] is bool d && d).Select(c => c.ColumnName).ToArray();

    /// <summary>
    /// Names missing from the table are skipped without using an ordinal, and case-insensitive
    /// duplicates are ignored. Example: [a, x, b] with no x puts a at 0 and b at 1.
    /// </summary>
    private static void Prioritize(DataTable table, IEnumerable<string> names)
    {
        var order = 0;
        foreach (var name in names.Distinct(StringComparer.OrdinalIgnoreCase))
            if (table.Columns.Contains(name))
            {
                table.Columns[name]!.SetOrdinal(order++);
                table.Columns[name]!.ExtendedProperties["SondeoExportDefault"] = true;
            }
    }

    public static Dictionary<string, DataTable> Datasets(SondeoBatchSnapshot s)
    {
        var result = new Dictionary<string, DataTable>();
        // Maps hole id to name, using an empty name when the collar lacks a sondeo column;
        // duplicate collar ids make ToDictionary throw.
        var names = s.Collar.Draft.Rows.Cast<DataRow>().ToDictionary(r => Convert.ToInt32(r[s.Collar.Column("idsondeo")]), r => s.Collar.Has("sondeo") ? Convert.ToString(r[s.Collar.Column("sondeo")]) ?? "" : "");
        // Pairs each export key with its snapshot table; zonas always reads "intersecciones", and
        // tables absent from the snapshot are skipped.
        foreach (var (name, hole) in new[] { ("collar", s.CollarName), ("desviaciones", s.SurveyName), ("litologias", s.LithologyName), ("muestras", s.SamplesName), ("zonas", "intersecciones") })
        {
            var batch = s.Get(hole);
            if (batch is null) continue;
            var t = batch.Draft.Copy();
            // Removing the token column from the copy keeps row tags out of the export and leaves
            // the draft unchanged.
            t.Columns.Remove(SondeoBatchTable.Token);
            if (!t.Columns.Contains("nombre_sondeo"))
            {
                t.Columns.Add("nombre_sondeo", typeof(string));
                foreach (DataRow r in t.Rows)
                    r["nombre_sondeo"] = names.GetValueOrDefault(Convert.ToInt32(r[batch.Column("idsondeo")]), "");
            }
            var fields = new List<string> { "nombre_sondeo" };
            // The collar, desviaciones and other tables each have their own field list, and only
            // fields present are kept, in schema spelling.
            foreach (var f in name == "collar" ? new[] { "este", "norte", "elevacion" } : name == "desviaciones" ? new[] { "distancia", "direccion", "inclinacion" } : new[] { "desde", "hasta" })
                if (batch.Has(f)) fields.Add(batch.Column(f));
            if (name == "muestras")
                foreach (var element in SondeoBatchService.Elements(s))
                    if (t.Columns.Contains(element.Column))
                    {
                        var label = element.Name + (element.Unit.Length > 0 ? " (" + element.Unit + ")" : "");
                        // Example: element Au, unit g/t in column c5 becomes "Au (g/t)", or "Au
                        // (g/t) [c5]" when another column already has that name.
                        if (t.Columns.Contains(label) && !label.Equals(element.Column, StringComparison.OrdinalIgnoreCase)) label += " [" + element.Column + "]";
                        t.Columns[element.Column]!.ColumnName = label;
                        fields.Add(label);
                    }
            if (name is "litologias" or "zonas")
            {
                var catalog = name == "zonas" ? "zonas" : string.IsNullOrWhiteSpace(s.Source.LithologyLegendTable) ? "idlitologia" : s.Source.LithologyLegendTable;
                var key = name == "zonas" ? "idzona" : "idlito";
                var value = name == "zonas" ? "zona" : "nombre corto";
                var label = name == "zonas" ? "zona" : "litologia";
                // The label column is added only if the catalog is loaded, the key exists and the
                // label is free; unmatched keys get DBNull.
                if (s.Catalogs.TryGetValue(catalog, out var c) && t.Columns.Contains(key) && !t.Columns.Contains(label))
                {
                    t.Columns.Add(label, typeof(string));
                    foreach (DataRow r in t.Rows)
                        r[label] = c.Rows.Cast<DataRow>().FirstOrDefault(x => SondeoBatchService.SameId(x[key], r[key]))?[value] ?? DBNull.Value;
                }
                // Added even when the column was not created, because Prioritize skips absent
                // names.
                fields.Add(label);
            }
            Prioritize(t, fields);
            result[name] = t;
        }
        // Left join: a hole with 3 surveys yields 3 rows, and a hole with none yields one row
        // padded with nulls.
        if (result.TryGetValue("collar", out var collar) && result.TryGetValue("desviaciones", out var surveys))
        {
            var flat = new DataTable();
            // Prefixes keep shared names such as nombre_sondeo apart, and the collar-then-survey
            // order matches the ItemArray concatenation below.
            foreach (DataColumn c in collar.Columns) flat.Columns.Add("collar_" + c.ColumnName, c.DataType);
            foreach (DataColumn c in surveys.Columns) flat.Columns.Add("desviacion_" + c.ColumnName, c.DataType);
            var grouped = surveys.Rows.Cast<DataRow>().ToLookup(r => Convert.ToInt32(r[s.Get(s.SurveyName)!.Column("idsondeo")]));
            foreach (DataRow r in collar.Rows)
            {
                var matches = grouped[Convert.ToInt32(r[s.Collar.Column("idsondeo")])].ToArray();
                if (matches.Length == 0) flat.Rows.Add(r.ItemArray.Concat(Enumerable.Repeat<object>(DBNull.Value, surveys.Columns.Count)).ToArray());
                else foreach (var m in matches) flat.Rows.Add(r.ItemArray.Concat(m.ItemArray).ToArray());
            }
            // Output order is hole name, then survey fields, then collar coordinates.
            Prioritize(flat, new[] { "collar_nombre_sondeo" }.Concat(new[] { "distancia", "direccion", "inclinacion" }.Where(s.Get(s.SurveyName)!.Has).Select(f => "desviacion_" + s.Get(s.SurveyName)!.Column(f))).Concat(new[] { "este", "norte", "elevacion" }.Where(s.Collar.Has).Select(f => "collar_" + s.Collar.Column(f))));
            result["situacion"] = flat;
        }
        return result;
    }

    public static void Write(TextWriter writer, DataTable table, IReadOnlyList<string> fields, char separator, CancellationToken token = default)
    {
        // Every rejection (no fields, duplicates, unknown column, or a separator outside the four
        // allowed) raises the same ArgumentException.
        if (fields.Count == 0 || fields.Distinct().Count() != fields.Count || fields.Any(f => !table.Columns.Contains(f)) ||
            !new[] { ';', ',', '\t', '|' }.Contains(separator)) throw new ArgumentException("InvalidExport");
        writer.WriteLine(string.Join(separator, fields.Select(f => Escape(f, separator))));
        foreach (DataRow row in table.Rows)
        {
            // Cancellation is checked before each row.
            token.ThrowIfCancellationRequested();
            writer.WriteLine(string.Join(separator, fields.Select(f => Escape(row[f], separator))));
        }
    }

    /// <summary>
    /// Example: basePath "out/pozos" with key collar writes "out/pozos_collar.csv". Returns the
    /// committed target paths.
    /// </summary>
    public static string[] Bundle(string basePath, Dictionary<string, (DataTable Table, string[] Fields)> datasets, char separator, bool overwrite, CancellationToken token = default)
    {
        if (datasets.Count == 0) throw new ArgumentException("InvalidExport");
        var folder = Path.GetDirectoryName(Path.GetFullPath(basePath))!;
        var name = Path.GetFileNameWithoutExtension(basePath);
        var ext = Path.GetExtension(basePath);
        if (ext.Length == 0) ext = ".csv";
        if (ext.ToLowerInvariant() is not ".csv" and not ".txt") throw new ArgumentException("InvalidExport");
        // All temp files are written before any target is touched, so a write failure leaves
        // existing files as they were.
        var staged = new List<(string Temp, string Target, string? Backup)>();
        var committed = new List<(string Target, string? Backup)>();
        try
        {
            foreach (var item in datasets)
            {
                // Keys are limited to lowercase letters and underscores, so they cannot add path
                // separators to the file name.
                if (!Regex.IsMatch(item.Key, "^[a-z_]+$")) throw new ArgumentException("InvalidExport");
                var file = Path.Combine(folder, name + "_" + item.Key + ext);
                if (File.Exists(file) && !overwrite) throw new IOException("ExportExists");
                var temp = file + "." + Guid.NewGuid().ToString("N") + ".tmp";
                staged.Add((temp, file, null));
                // Writes UTF-8 with a byte order mark, and the writer is disposed at the end of
                // each iteration, before the moves.
                using var writer = new StreamWriter(temp, false, new UTF8Encoding(true));
                Write(writer, item.Value.Table, item.Value.Fields, separator, token);
            }
            foreach (var item in staged)
            {
                token.ThrowIfCancellationRequested();
                string? backup = null;
                // The existence check is repeated because a target may appear after staging.
                if (File.Exists(item.Target))
                {
                    if (!overwrite) throw new IOException("ExportExists");
                    backup = item.Target + "." + Guid.NewGuid().ToString("N") + ".bak";
                    File.Move(item.Target, backup);
                }
                // Recorded before the temp move, so rollback restores the backup even when that
                // move fails.
                committed.Add((item.Target, backup));
                File.Move(item.Temp, item.Target);
            }
            return committed.Select(x => x.Target).ToArray();
        }
        catch
        {
            // Undoes commits newest first, replacing each new target with its backup.
            foreach (var item in committed.AsEnumerable().Reverse())
            {
                if (File.Exists(item.Target)) File.Delete(item.Target);
                if (item.Backup is not null) File.Move(item.Backup, item.Target);
            }
            throw;
        }
        finally
        {
            // Deletes leftover temps; on success the displaced originals in backups are discarded,
            // and after rollback they have already been moved back.
            foreach (var item in staged) if (File.Exists(item.Temp)) File.Delete(item.Temp);
            foreach (var item in committed) if (item.Backup is not null && File.Exists(item.Backup)) File.Delete(item.Backup);
        }
    }

    static string Escape(object? value, char separator)
    {
        // DateTime uses the round-trip "O" format, other values use the invariant culture, and
        // null or DBNull becomes empty.
        var text = value is null || value is DBNull ? "" : value is DateTime d ? d.ToString("O", CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
        // A field containing the separator, a quote, CR or LF is wrapped in quotes with inner
        // quotes doubled, so a"b becomes "a""b".
        return text.Contains(separator) || text.Contains('"') || text.Contains('\n') || text.Contains('\r') ? "\"" + text.Replace("\"", "\"\"") + "\"" : text;
    }
}
