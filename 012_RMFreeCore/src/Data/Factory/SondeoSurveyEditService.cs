/*
 * Loads a drill hole's collar row and its ordered deviation rows into a snapshot, checks edited
 * collar coordinates and survey stations, and writes the changes back through one write
 * transaction. Load finds the rows by hole id, using the table names "sondeos" and "angulos" when
 * the source leaves them blank. Save re-validates, then re-reads both tables through the
 * transaction's command and compares them with the snapshot. It fails with "Changed" on any
 * difference, then updates the collar, deletes unselected stations, updates edited ones and
 * inserts new ones. It returns a snapshot read inside the transaction before commit.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

/// <summary>
/// Carga y guarda la posición de boca y trayectoria desviada de un sondeo como una unidad ACID.
/// </summary>
public static class SondeoSurveyEditService
{
    /// <summary>
    /// Matches the column name case-insensitively and returns the column with its stored spelling,
    /// so SQL uses the real name; a missing column throws "MissingField".
    /// </summary>
    private static DbColumnInfo Column(List<DbColumnInfo> schema, string name) =>
        schema.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingField");

    /// <summary>
    /// Resolves the requested name to the engine's own spelling of the table, or throws
    /// "MissingTable".
    /// </summary>
    private static string Table(IDatabaseEngine engine, string name) =>
        engine.ListTableNames().FirstOrDefault(t => t.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingTable");

    /// <summary>
    /// Builds the survey sort list from distance, direction and inclination, plus id as a
    /// tie-breaker when present. Save compares rows by position and OriginalIndex refers to these
    /// positions, so Load and Save must use the same order.
    /// </summary>
    private static string Order(IDatabaseEngine engine, List<DbColumnInfo> fields) =>
        string.Join(",", new[] { "distancia", "direccion", "inclinacion" }.Concat(
            fields.Any(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase)) ? new[] { "id" } : Array.Empty<string>())
            .Select(n => engine.EscapeIdentifier(Column(fields, n).Name)));

    /// <summary>Lee boca y survey por el ID lógico del sondeo.</summary>
    public static SondeoSurveyEditSnapshot Load(SondeoDataSourceContext source, int holeId)
    {
        using IDatabaseEngine engine = SondeoInformationService.CreateEngine(source);
        // The engine is disposed on return, after the overload has copied everything into
        // DataTables.
        return Load(engine, source, holeId);
    }

    /// <summary>Lee la boca y la trayectoria actual con el motor de datos activo.</summary>
    public static SondeoSurveyEditSnapshot Load(IDatabaseEngine engine, SondeoDataSourceContext source, int holeId)
    {
        // Selects every row of the table for the hole through a typed parameter; only survey reads
        // are sorted.
        DataTable Read(string table, bool survey)
        {
            List<DbColumnInfo> fields = engine.GetTableSchema(table);
            DbColumnInfo id = Column(fields, "idsondeo");
            return engine.ExecuteQuery(
                $"SELECT * FROM {engine.EscapeIdentifier(table)} WHERE {engine.EscapeIdentifier(id.Name)}={engine.ParameterPlaceholder("@hole")} " +
                (survey ? "ORDER BY " + Order(engine, fields) : ""),
                new IDataParameter[] { engine.CreateFieldParameter("@hole", id, holeId) });
        }
        // Null, empty or whitespace-only table names fall back to the default names.
        string sondeos = Table(engine, string.IsNullOrWhiteSpace(source.SondeosTable) ? "sondeos" : source.SondeosTable);
        string deviations = Table(engine, string.IsNullOrWhiteSpace(source.DeviationsTable) ? "angulos" : source.DeviationsTable);
        DataTable collar = Read(sondeos, false);
        // Exactly one collar row is required; zero or several rows throw "MissingHole" before the
        // survey is read.
        if (collar.Rows.Count != 1) throw new ArgumentException("MissingHole");
        DataTable survey = Read(deviations, true);
        return new SondeoSurveyEditSnapshot(holeId, sondeos, deviations, collar, survey);
    }

    /// <summary>Comprueba que la boca y las estaciones del survey son válidas.</summary>
    public static void Validate(SondeoCollarPosition collar, IReadOnlyList<SondeoSurveyStation> stations)
    {
        // Only NaN and infinity are rejected here; coordinates have no range limit.
        if (new[] { collar.East, collar.North, collar.Elevation }.Any(v => !double.IsFinite(v))) throw new ArgumentException("InvalidCoordinates");
        if (stations.Count == 0) throw new ArgumentException("SurveyRequired");
        // Allowed ranges are inclusive: distance at least 0, direction 0 to 360, inclination -90
        // to 90, so both 0 and 360 pass as directions.
        foreach (SondeoSurveyStation station in stations)
            if (new[] { station.Distance, station.Direction, station.Inclination }.Any(v => !double.IsFinite(v))
                || station.Distance < 0 || station.Direction < 0 || station.Direction > 360 || station.Inclination < -90 || station.Inclination > 90)
                throw new ArgumentException("InvalidSurvey");
        // Distances are compared as raw doubles, so 10 and 10.0001 count as distinct here; Save
        // repeats the check after conversion to the column type.
        if (stations.Select(s => s.Distance).Distinct().Count() != stations.Count) throw new ArgumentException("DuplicateDistance");
    }

    /// <summary>
    /// Comprueba boca/survey y no permite eliminar estaciones si no queda ninguna por debajo de la superficie.
    /// </summary>
    public static void ValidateChange(SondeoSurveyEditSnapshot original, SondeoCollarPosition position, IReadOnlyList<SondeoSurveyStation> stations)
    {
        Validate(position, stations);
        // A non-null OriginalIndex ties a station to a snapshot row; null marks a new station.
        var keep = stations.Where(s => s.OriginalIndex != null).Select(s => s.OriginalIndex!.Value).ToArray();
        // Each original row may be claimed only once, and the index must fall inside the
        // snapshot's survey rows.
        if (keep.Distinct().Count() != keep.Length || keep.Any(i => i < 0 || i >= original.OriginalSurvey.Rows.Count))
            throw new ArgumentException("InvalidSelection");
        // The rule applies only when a row is dropped. For example, with 3 original rows, 2 kept,
        // and every station at distance 0, this throws.
        if (keep.Length < original.OriginalSurvey.Rows.Count && !stations.Any(s => s.Distance > 0))
            throw new ArgumentException("InsufficientSurvey");
    }

    /// <summary>
    /// Sustituye los registros originales seleccionados y añade las estaciones nuevas.
    /// </summary>
    public static SondeoSurveyEditSnapshot Save(SondeoDataSourceContext source, SondeoSurveyEditSnapshot original,
        SondeoCollarPosition position, IReadOnlyList<SondeoSurveyStation> stations)
    {
        using IDatabaseEngine engine = SondeoInformationService.CreateEngine(source);
        return Save(engine, source, original, position, stations);
    }

    /// <summary>
    /// Sustituye los registros originales seleccionados y añade las estaciones nuevas con una única transacción de escritura.
    /// </summary>
    public static SondeoSurveyEditSnapshot Save(IDatabaseEngine engine, SondeoDataSourceContext source, SondeoSurveyEditSnapshot original,
        SondeoCollarPosition position, IReadOnlyList<SondeoSurveyStation> stations)
    {
        ValidateChange(original, position, stations);
        // Snapshot rows whose index is missing from this set are deleted further on.
        var keep = stations.Where(s => s.OriginalIndex != null).Select(s => s.OriginalIndex!.Value).ToHashSet();
        string e(string n) => engine.EscapeIdentifier(n);
        // Detecta si otro usuario cambió los registros tras la apertura.
        bool Same(DataTable a, DataTable b) => a.Columns.Count == b.Columns.Count && a.Rows.Count == b.Rows.Count && a.Rows.Cast<DataRow>().Zip(b.Rows.Cast<DataRow>()).All(pair => pair.First.ItemArray.Zip(pair.Second.ItemArray).All(v => Equals(v.First, v.Second) || v.First is byte[] old && v.Second is byte[] now && old.SequenceEqual(now)));
        List<DbColumnInfo> cs = engine.GetTableSchema(original.CollarTable);
        List<DbColumnInfo> fs = engine.GetTableSchema(original.SurveyTable);
        DbColumnInfo dc = Column(fs, "distancia");
        // Distances are converted to the column's type before comparing. With an integer column,
        // 10.2 and 9.8 both become 10 and so count as duplicates.
        object depth(SondeoSurveyStation s) => AdaptValue(dc, s.Distance);
        // A station counts only if its distance stays positive after conversion; 0.4 in an integer
        // column becomes 0 and does not count.
        bool hasStation(SondeoSurveyStation s) => Convert.ToDouble(AdaptValue(dc, s.Distance)) > 0;
        if (stations.Select(depth).Distinct().Count() != stations.Count) throw new ArgumentException("DuplicateDistance");
        if (keep.Count < original.OriginalSurvey.Rows.Count && !stations.Any(hasStation)) throw new ArgumentException("InsufficientSurvey");
        // A write transaction on the survey table is opened and disposed at once, before the
        // collar-table transaction that carries every later command.
        using (engine.BeginWriteTransaction(original.SurveyTable)) { }
        using DatabaseWriteTransaction tr = engine.BeginWriteTransaction(original.CollarTable);
        using DatabaseWriteCommand cmd = tr.CreateCommand();
        {
            // Names parameters @p0, @p1 and so on from the current count and converts the value
            // with AdaptValue. Each statement therefore clears the collection first, which
            // restarts numbering and drops parameters left from earlier statements.
            string p(DbColumnInfo col, object value)
            {
                string name = "@p" + cmd.Parameters.Count;
                cmd.Parameters.Add(engine.CreateFieldParameter(name, col, AdaptValue(col, value)));
                return engine.ParameterPlaceholder(name);
            }
            // Uses the same filter and ordering as Load, so the two results can be compared row by
            // row.
            DataTable Read(string table, List<DbColumnInfo> fields, bool survey)
            {
                cmd.Parameters.Clear();
                cmd.CommandText = $"SELECT * FROM {e(table)} WHERE {e(Column(fields, "idsondeo").Name)}={p(Column(fields, "idsondeo"), original.HoleId)} " +
                    (survey ? "ORDER BY " + Order(engine, fields) : "");
                using IDataReader reader = cmd.ExecuteReader();
                DataTable result = new();
                result.Load(reader);
                return result;
            }
            // Any difference in column count, row count or any value rejects the save; byte arrays
            // are compared by content.
            if (!Same(Read(original.CollarTable, cs, false), original.OriginalCollar) || !Same(Read(original.SurveyTable, fs, true), original.OriginalSurvey)) throw new ArgumentException("Changed");
            cmd.Parameters.Clear();
            var values = new[] { ("este", position.East), ("norte", position.North), ("elevacion", position.Elevation) };
            string[] colsSql = values.Select(v => e(Column(cs, v.Item1).Name) + "=" + p(Column(cs, v.Item1), v.Item2)).ToArray();
            cmd.CommandText = $"UPDATE {e(original.CollarTable)} SET {string.Join(",", colsSql)} WHERE {e(Column(cs, "idsondeo").Name)}={p(Column(cs, "idsondeo"), original.HoleId)}";
            // Short-circuit: the UPDATE runs only when a converted coordinate differs from the
            // snapshot, and an affected count other than 1 throws "Changed".
            if (!values.All(v => Equals(AdaptValue(Column(cs, v.Item1), v.Item2), original.OriginalCollar.Rows[0][v.Item1])) && cmd.ExecuteNonQuery() != 1) throw new ArgumentException("Changed");
            DbColumnInfo? fid = fs.FirstOrDefault(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase));
            long next = 0;
            // For a non-autoincrement id, numbering starts at the current MAX, or at 0 when the
            // table is empty or MAX is null. New rows then get MAX+1, MAX+2 and so on, in station
            // order.
            if (fid != null && !fid.IsAutoIncrement) { cmd.Parameters.Clear(); cmd.CommandText = "SELECT MAX(" + e(fid.Name) + ") FROM " + e(original.SurveyTable); using IDataReader r = cmd.ExecuteReader(); if (r.Read() && !r.IsDBNull(0)) next = Convert.ToInt64(r[0]); }
            // Each dropped row is matched by hole and id, or by hole and its three read values
            // when there is no id. The delete must hit exactly one row, so two identical id-less
            // rows throw "AmbiguousStation".
            for (int i = 0; i < original.OriginalSurvey.Rows.Count; i++) if (!keep.Contains(i))
            {
                cmd.Parameters.Clear(); DataRow row = original.OriginalSurvey.Rows[i]; List<string> where = new() { e(Column(fs,"idsondeo").Name)+"="+p(Column(fs,"idsondeo"),original.HoleId)};
                if (fid != null) where.Add(e(fid.Name)+"="+p(fid,row[fid.Name])); else foreach(string n in new[]{"distancia","direccion","inclinacion"}) where.Add(e(Column(fs,n).Name)+"="+p(Column(fs,n),row[n]));
                cmd.CommandText = "DELETE FROM " + e(original.SurveyTable) + " WHERE " + string.Join(" AND ", where);
                if (cmd.ExecuteNonQuery() != 1) throw new ArgumentException("AmbiguousStation");
            }
            foreach (SondeoSurveyStation station in stations)
            {
                cmd.Parameters.Clear();
                // Raw values are listed here; p converts them to each column's type.
                var vals = new List<(DbColumnInfo col,object value)>{(dc,station.Distance),(Column(fs,"direccion"),station.Direction),(Column(fs,"inclinacion"),station.Inclination)};
                if (station.OriginalIndex is int old)
                {
                    DataRow row = original.OriginalSurvey.Rows[old];
                    // A kept row is updated only if a converted value differs. The WHERE uses the
                    // snapshot's old values, so it finds the row as it was read.
                    if (!vals.All(v => Equals(AdaptValue(v.col, v.value), row[v.col.Name])))
                    {
                        string[] sql = vals.Select(v => e(v.col.Name)+"="+p(v.col,v.value)).ToArray();
                        List<string> where = new() { e(Column(fs,"idsondeo").Name)+"="+p(Column(fs,"idsondeo"),original.HoleId)};
                        if (fid != null) where.Add(e(fid.Name)+"="+p(fid,row[fid.Name])); else foreach(string n in new[]{"distancia","direccion","inclinacion"}) where.Add(e(Column(fs,n).Name)+"="+p(Column(fs,n),row[n]));
                        cmd.CommandText = $"UPDATE {e(original.SurveyTable)} SET {string.Join(",",sql)} WHERE {string.Join(" AND ",where)}";
                        if (cmd.ExecuteNonQuery() != 1) throw new ArgumentException("AmbiguousStation");
                    }
                }
                else
                {
                    // New rows get the hole id and, for a manual id, the next number; checked
                    // makes a long overflow throw.
                    vals.Add((Column(fs,"idsondeo"),original.HoleId)); if (fid != null && !fid.IsAutoIncrement) vals.Add((fid,checked(++next)));
                    string[] cols=vals.Select(v=>e(v.col.Name)).ToArray(), sql=vals.Select(v=>p(v.col,v.value)).ToArray();
                    cmd.CommandText = $"INSERT INTO {e(original.SurveyTable)} ({string.Join(",",cols)}) VALUES ({string.Join(",",sql)})";
                    if (cmd.ExecuteNonQuery() != 1) throw new ArgumentException("Changed");
                }
            }
            // The returned snapshot is read inside the transaction, so it shows the rows as
            // written here and can serve as the original for a later save.
            SondeoSurveyEditSnapshot result = new(original.HoleId, original.CollarTable, original.SurveyTable, Read(original.CollarTable, cs, false), Read(original.SurveyTable, fs, true));
            tr.Commit();
            return result;
        }
    }

    /// <summary>
    /// Converts with invariant culture to the column's CLR type, then checks the result against the
    /// column's nullability, length, precision and scale. Save compares these converted values with
    /// the snapshot's values.
    /// </summary>
    internal static object AdaptValue(DbColumnInfo col, object value)
    {
        object result = Convert.ChangeType(value, col.DataType, System.Globalization.CultureInfo.InvariantCulture);
        DatabaseFieldValue.Validate(new DbColumnInfo { DataType = col.DataType, IsNullable = col.IsNullable, MaxLength = col.MaxLength, NumericPrecision = col.NumericPrecision, NumericScale = col.NumericScale }, result);
        return result;
    }
}
