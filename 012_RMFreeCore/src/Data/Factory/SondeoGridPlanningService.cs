/*
 * Checks, saves and reverses batches of planned drill holes stored in a collar table and a survey
 * table. CheckNames reports which proposed names are blank, too long, repeated or already stored.
 * Save validates the whole batch, then writes one collar row and two survey rows per hole inside
 * one write transaction and records a text snapshot of each hole's rows. Undo recomputes those
 * snapshots and deletes the holes only if every snapshot still matches and no other table
 * references their ids. Each public operation has an overload that builds an engine from the
 * context and disposes it afterwards.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

public static class SondeoGridPlanningService
{
    public static IReadOnlyDictionary<string, string> CheckNames(SondeoDataSourceContext context, IEnumerable<string> names)
    {
        using (var engine = SondeoInformationService.CreateEngine(context))
            return CheckNames(engine, context, names);
    }

    /// <summary>
    /// Returns only the names with a problem, keyed case-insensitively. A name absent from the
    /// result passed every check.
    /// </summary>
    public static IReadOnlyDictionary<string, string> CheckNames(IDatabaseEngine engine, SondeoDataSourceContext context, IEnumerable<string> names)
    {
        var schema = new Schema(engine, context);
        var values = names.ToArray();
        DbColumnInfo column = schema.CollarColumn("sondeo");
        var results = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var draft in values.GroupBy(n => n, StringComparer.OrdinalIgnoreCase))
        {
            // A null or zero MaxLength means no length limit. A name is only reported as a
            // duplicate once its length is valid.
            if (!string.IsNullOrWhiteSpace(draft.Key) && (column.MaxLength is not > 0 || draft.Key.Length <= column.MaxLength.Value))
            {
                if (draft.Count() > 1) results[draft.Key] = "DuplicateName";
            }
            else results[draft.Key] = "InvalidNameLength";
        }
        // Chunk size is KeyBatchSize clamped to 1..200. For example, 0 gives chunks of 1 and 500
        // gives chunks of 200. Invalid names are queried too. A stored name overwrites any earlier
        // code, so ExistingName wins.
        foreach (var chunk in values.Distinct(StringComparer.OrdinalIgnoreCase).Chunk(Math.Clamp(engine.KeyBatchSize, 1, 200)))
        {
            // Placeholders restart at @n0 in each chunk, matching the parameter names built on the
            // next line.
            var pairs = chunk.Select((value, i) => new { value, p = engine.ParameterPlaceholder("@n" + i) });
            var parameters = chunk.Select((value, i) => engine.CreateFieldParameter("@n" + i, column, value)).ToArray<IDataParameter>();
            string sql = $"SELECT {schema.Q(column.Name)} FROM {schema.Q(schema.Collar)} WHERE {schema.Q(column.Name)} IN ({string.Join(",", pairs.Select(n => n.p))})";
            // Database values are right-trimmed before use as keys. Because the dictionary ignores
            // case, they land on the entry for the matching input name.
            using var reader = engine.ExecuteReader(sql, parameters);
            while (reader.Read()) results[Convert.ToString(reader[0])!.TrimEnd()] = "ExistingName";
        }
        return results;
    }

    public static SavedSondeoGridBatch Save(SondeoDataSourceContext context, IReadOnlyList<PlannedGridSondeo> holes)
    {
        using (var engine = SondeoInformationService.CreateEngine(context))
            return Save(engine, context, holes);
    }

    public static SavedSondeoGridBatch Save(IDatabaseEngine engine, SondeoDataSourceContext context, IReadOnlyList<PlannedGridSondeo> holes)
    {
        // An empty batch is rejected as well as one with more than 10000 holes.
        if (holes.Count is < 1 or > 10000) throw new ArgumentException("TooMany");
        var schema = new Schema(engine, context);
        DbColumnInfo nameColumn = schema.CollarColumn("sondeo");
        DbColumnInfo? controlColumn = schema.CollarColumns.FirstOrDefault(c => c.Name.Equals("CONTROL", StringComparison.OrdinalIgnoreCase));
        // The CONTROL column is optional unless some hole is flagged as grade control.
        if (holes.Any(h => h.GradeControl) && controlColumn is null) throw new InvalidOperationException("MissingControl");
        foreach (var row in holes)
        {
            PlannedSondeo hole = row.Hole;
            // Names with leading or trailing spaces are rejected rather than trimmed, so the
            // stored name equals the name later used for lookups.
            if (string.IsNullOrWhiteSpace(hole.Name) || hole.Name != hole.Name.Trim() ||
                nameColumn.MaxLength is > 0 && hole.Name.Length > nameColumn.MaxLength)
                throw new ArgumentException("InvalidNameLength");
            // NaN and infinities fail the IsFinite check. Both the azimuth range 0..360 and the
            // inclination range -90..90 include their ends.
            if (!new[] { hole.East, hole.North, hole.Elevation, hole.Azimuth, hole.Inclination, hole.Length }.All(double.IsFinite) ||
                hole.Length <= 0 || hole.Azimuth is < 0 or > 360 || hole.Inclination is < -90 or > 90)
                throw new ArgumentException("InvalidSurvey");
        }
        // Duplicates are found without regard to case, matching CheckNames.
        if (holes.Select(h => h.Hole.Name).Distinct(StringComparer.OrdinalIgnoreCase).Count() != holes.Count) throw new ArgumentException("DuplicateName");

        // All validation above runs before this transaction opens, so a rejected batch issues no
        // writes.
        using var transaction = engine.BeginWriteTransaction(schema.Collar);
        using var cmd = transaction.CreateCommand();
        foreach (var row in holes)
        {
            cmd.Parameters.Clear();
            cmd.CommandText = $"SELECT {schema.Q(schema.CollarColumn("idsondeo").Name)} FROM {schema.Q(schema.Collar)} WHERE {schema.Q(nameColumn.Name)} = {schema.Parameter(cmd, nameColumn, row.Hole.Name)}";
            using var reader = cmd.ExecuteReader();
            if (reader.Read()) throw new InvalidOperationException("ExistingName");
        }
        // With manual ids, numbering continues from MAX+1, or starts at 1 on an empty table. The
        // checked addition throws instead of wrapping past int.MaxValue.
        int nextId = 1;
        if (!schema.CollarColumn("idsondeo").IsAutoIncrement)
        {
            cmd.Parameters.Clear();
            cmd.CommandText = "SELECT MAX(" + schema.Q(schema.CollarColumn("idsondeo").Name) + ") FROM " + schema.Q(schema.Collar);
            using var maxReader = cmd.ExecuteReader();
            if (maxReader.Read() && !maxReader.IsDBNull(0)) nextId = checked(Convert.ToInt32(maxReader[0]) + 1);
        }
        var saved = new List<SavedGridSondeo>();
        var snapshots = new List<string>();
        foreach (PlannedGridSondeo item in holes)
        {
            PlannedSondeo p = item.Hole;
            var values = new List<(DbColumnInfo Column, object? Value)>
            {
                (nameColumn, p.Name), (schema.CollarColumn("idsector"), p.Sector), (schema.CollarColumn("este"), p.East), (schema.CollarColumn("norte"), p.North),
                (schema.CollarColumn("elevacion"), p.Elevation), (schema.CollarColumn("prioridad"), p.Priority), (schema.CollarColumn("plan"), Flag(schema.CollarColumn("plan"), true)), (schema.CollarColumn("cat"), item.Category)
            };
            if (controlColumn is not null) values.Add((controlColumn, Flag(controlColumn, item.GradeControl)));
            // The optional CL coordinate columns, when present, receive the same values as este,
            // norte and elevacion.
            foreach (var (name, value) in new[] { ("CL ESTE", p.East), ("CL NORTE", p.North), ("CL Z", p.Elevation) })
            {
                DbColumnInfo? column = schema.CollarColumns.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
                if (column is not null) values.Add((column, value));
            }
            int id = nextId;
            // An explicit id is added only when the database does not generate one.
            if (!schema.CollarColumn("idsondeo").IsAutoIncrement) { values.Add((schema.CollarColumn("idsondeo"), id)); nextId = checked(nextId + 1); }
            Insert(schema, cmd, schema.Collar, values);
            // A generated id is read back by name, which works because names were checked unique
            // in the batch and absent from the table.
            if (schema.CollarColumn("idsondeo").IsAutoIncrement)
            {
                cmd.Parameters.Clear();
                cmd.CommandText = $"SELECT {schema.Q(schema.CollarColumn("idsondeo").Name)} FROM {schema.Q(schema.Collar)} WHERE {schema.Q(nameColumn.Name)} = {schema.Parameter(cmd, nameColumn, p.Name)}";
                using var reader = cmd.ExecuteReader();
                if (!reader.Read()) throw new InvalidOperationException("SaveFailed");
                id = Convert.ToInt32(reader[0]);
            }
            // Each hole gets a survey row at depth 0 and one at its full length, with the same
            // direction and inclination. Direction is 0 for vertical holes, and % 360 stores an
            // azimuth of 360 as 0.
            foreach (double length in new[] { 0.0, p.Length })
                Insert(schema, cmd, schema.Survey, new()
                {
                    (schema.SurveyColumn("idsondeo"), id), (schema.SurveyColumn("distancia"), length),
                    (schema.SurveyColumn("direccion"), Math.Abs(p.Inclination) == 90 ? 0.0 : p.Azimuth % 360.0),
                    (schema.SurveyColumn("inclinacion"), p.Inclination)
                });
            saved.Add(new SavedGridSondeo(id, item));
            // The snapshot is read back after the inserts, so it also captures values the database
            // filled in.
            snapshots.Add(Snapshot(schema, cmd, id));
        }
        transaction.Commit();
        return new SavedSondeoGridBatch(saved, snapshots);
    }

    public static void Undo(SondeoDataSourceContext context, SavedSondeoGridBatch batch)
    {
        using (var engine = SondeoInformationService.CreateEngine(context)) Undo(engine, context, batch);
    }

    /// <summary>
    /// Works in two phases: every hole is verified before any row is deleted, so one changed hole
    /// stops the whole undo.
    /// </summary>
    public static void Undo(IDatabaseEngine engine, SondeoDataSourceContext context, SavedSondeoGridBatch batch)
    {
        var schema = new Schema(engine, context);
        // Any other table with an idsondeo column is treated as a possible reference to a saved
        // hole.
        var dependents = engine.ListTableNames()
            .Where(t => !t.Equals(schema.Collar, StringComparison.OrdinalIgnoreCase) && !t.Equals(schema.Survey, StringComparison.OrdinalIgnoreCase))
            .Select(t => (Table: t, Column: engine.GetTableSchema(t).FirstOrDefault(c => c.Name.Equals("idsondeo", StringComparison.OrdinalIgnoreCase))))
            .Where(t => t.Column is not null).ToArray();
        using var transaction = engine.BeginWriteTransaction(schema.Collar);
        using var cmd = transaction.CreateCommand();
        for (int i = 0; i < batch.Holes.Count; i++)
        {
            int id = batch.Holes[i].Id;
            // Snapshots line up with holes by index, as Save appended them together.
            if (Snapshot(schema, cmd, id) != batch.Snapshots[i]) throw new InvalidOperationException("UndoChanged");
            foreach (var (tableName, column) in dependents)
            {
                cmd.Parameters.Clear();
                // A single referencing row in any such table blocks the undo.
                cmd.CommandText = $"SELECT COUNT(*) FROM {schema.Q(tableName)} WHERE {schema.Q(column!.Name)} = {schema.Parameter(cmd, column, id)}";
                using var reader = cmd.ExecuteReader();
                if (reader.Read() && Convert.ToInt64(reader[0]) != 0) throw new InvalidOperationException("UndoChanged");
            }
        }
        foreach (SavedGridSondeo row in batch.Holes)
        {
            // Exactly two survey rows and one collar row are expected per hole, the counts Save
            // wrote. WhereId clears the old parameters before binding the id.
            cmd.CommandText = "DELETE FROM " + schema.Q(schema.Survey) + " WHERE " + schema.WhereId(cmd, row.Id, true);
            if (cmd.ExecuteNonQuery() != 2) throw new InvalidOperationException("UndoChanged");
            cmd.CommandText = "DELETE FROM " + schema.Q(schema.Collar) + " WHERE " + schema.WhereId(cmd, row.Id);
            if (cmd.ExecuteNonQuery() != 1) throw new InvalidOperationException("UndoChanged");
        }
        transaction.Commit();
    }

    /// <summary>
    /// Non-boolean columns receive -1 for true and 0 for false. For example, true on an integer
    /// column stores -1.
    /// </summary>
    private static object Flag(DbColumnInfo column, bool value) => column.DataType == typeof(bool) ? value : (value ? -1 : 0);

    private static void Insert(Schema schema, DatabaseWriteCommand cmd, string table, List<(DbColumnInfo Column, object? Value)> values)
    {
        cmd.Parameters.Clear();
        string[] parameters = values.Select(v => schema.Parameter(cmd, v.Column, v.Value)).ToArray();
        cmd.CommandText = $"INSERT INTO {schema.Q(table)} ({string.Join(",", values.Select(v => schema.Q(v.Column.Name)))}) VALUES ({string.Join(",", parameters)})";
        if (cmd.ExecuteNonQuery() != 1) throw new InvalidOperationException("SaveFailed");
    }

    /// <summary>
    /// Serializes the collar row, then the survey rows ordered by distancia, ending each section
    /// with "&lt;end&gt;". Each value carries its type name and a length prefix, and null becomes
    /// "N". For example, este = 12.5 as a double gives "este:20:V:System.Double:12.5".
    /// </summary>
    private static string Snapshot(Schema schema, DatabaseWriteCommand cmd, int id)
    {
        var parts = new List<string>();
        foreach (bool survey in new[] { false, true })
        {
            cmd.CommandText = "SELECT * FROM " + schema.Q(survey ? schema.Survey : schema.Collar) + " WHERE " + schema.WhereId(cmd, id, survey) + (survey ? " ORDER BY " + schema.Q(schema.SurveyColumn("distancia").Name) : "");
            using var reader = cmd.ExecuteReader();
            while (reader.Read())
            {
                var row = new List<string>();
                for (int ordinal = 0; ordinal < reader.FieldCount; ordinal++)
                {
                    // Byte arrays are written as Base64 and dates in round-trip format, and other
                    // values use the invariant culture, so the text does not depend on machine
                    // settings.
                    string value = reader.GetValue(ordinal) is DBNull ? "N" : "V:" + reader.GetValue(ordinal)!.GetType().FullName + ":" + (reader.GetValue(ordinal) is byte[] bytes ? Convert.ToBase64String(bytes) : reader.GetValue(ordinal) is DateTime date ? date.ToString("O", CultureInfo.InvariantCulture) : Convert.ToString(reader.GetValue(ordinal), CultureInfo.InvariantCulture) ?? "");
                    row.Add(reader.GetName(ordinal) + ":" + value.Length + ":" + value);
                }
                parts.Add(string.Join("|", row));
            }
            parts.Add("<end>");
        }
        return string.Join("\n", parts);
    }

    /// <summary>
    /// Resolves both tables and their required columns when created, throwing before any write if
    /// one is missing.
    /// </summary>
    private sealed class Schema
    {
        internal readonly IDatabaseEngine Engine;
        internal readonly string Collar, Survey;
        internal readonly List<DbColumnInfo> CollarColumns, SurveyColumns;
        internal Schema(IDatabaseEngine engine, SondeoDataSourceContext context)
        {
            Engine = engine;
            var names = engine.ListTableNames();
            // A blank configured table name falls back to "sondeos" for collars and "angulos" for
            // surveys.
            Collar = T(string.IsNullOrWhiteSpace(context.SondeosTable) ? "sondeos" : context.SondeosTable);
            Survey = T(string.IsNullOrWhiteSpace(context.DeviationsTable) ? "angulos" : context.DeviationsTable);
            // Both roles on one table would make deletes and snapshots mix the two row kinds.
            if (Collar.Equals(Survey, StringComparison.OrdinalIgnoreCase)) throw new InvalidOperationException("InvalidSchema");
            CollarColumns = engine.GetTableSchema(Collar); SurveyColumns = engine.GetTableSchema(Survey);
            // Each lookup throws when its column is missing, so these loops check the whole
            // required column set up front.
            foreach (string s in new[] { "idsondeo", "sondeo", "idsector", "este", "norte", "elevacion", "prioridad", "plan", "cat" }) CollarColumn(s);
            foreach (string s in new[] { "idsondeo", "distancia", "direccion", "inclinacion" }) SurveyColumn(s);
            // Table names match without regard to case, but the database's own spelling is kept.
            string T(string name) => names.FirstOrDefault(n => n.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new InvalidOperationException("Falta la tabla " + name);
        }
        internal DbColumnInfo CollarColumn(string name) => Find(CollarColumns, name);
        internal DbColumnInfo SurveyColumn(string name) => Find(SurveyColumns, name);
        internal static DbColumnInfo Find(List<DbColumnInfo> columns, string name) => columns.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new InvalidOperationException("Falta el campo " + name);
        internal string Q(string name) => Engine.EscapeIdentifier(name);
        internal string Parameter(DatabaseWriteCommand cmd, DbColumnInfo column, object? value) { string n = "@p" + cmd.Parameters.Count; cmd.Parameters.Add(Engine.CreateFieldParameter(n, column, value)); return Engine.ParameterPlaceholder(n); }
        /// <summary>
        /// This clears the command's parameters, so any parameters added earlier for that command
        /// are lost.
        /// </summary>
        internal string WhereId(DatabaseWriteCommand cmd, int id, bool survey = false) { cmd.Parameters.Clear(); var column = survey ? SurveyColumn("idsondeo") : CollarColumn("idsondeo"); return Q(column.Name) + " = " + Parameter(cmd, column, id); }
    }
}
