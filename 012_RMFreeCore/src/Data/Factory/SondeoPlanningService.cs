/*
 * Lists sectors and saves a planned drillhole to the project database through an IDatabaseEngine.
 * Table and column names are matched case-insensitively against the live schema. Save validates
 * the hole and looks for an existing row with the same trimmed name. It then reuses or assigns an
 * id, inserts or updates the hole row, and writes two survey rows, one for the collar and one for
 * the end of the hole. All of this runs on one command inside one write transaction, and Commit is
 * only reached once every step has succeeded. The context overloads create and dispose their own
 * engine.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

public static class SondeoPlanningService
{
    /// <summary>Sectores disponibles en la conexión activa del proyecto.</summary>
    public static IReadOnlyList<SondeoPlanningSector> Sectors(SondeoDataSourceContext context)
    {
        using var engine = SondeoInformationService.CreateEngine(context);
        // A project with no sectors table gets an empty list instead of an error.
        var table = engine.ListTableNames().FirstOrDefault(t => t.Equals("sectores", StringComparison.OrdinalIgnoreCase));
        if (table is null) return Array.Empty<SondeoPlanningSector>();
        var schema = engine.GetTableSchema(table);
        // Maps a logical column name to the schema's actual spelling, then escapes it. A missing
        // column throws through Column.
        string Col(string name) => engine.EscapeIdentifier(Column(schema, name).Name);
        return engine.ExecuteQuery($"SELECT {Col("idsector")}, {Col("sector")} FROM {engine.EscapeIdentifier(table)} ORDER BY {Col("sector")}", null).Rows
            .Cast<DataRow>().Select(r => new SondeoPlanningSector(Convert.ToInt32(r[0]), Convert.ToString(r[1]) ?? "")).ToArray();
    }

    /// <summary>
    /// Lookup is case-insensitive. If the field is missing, it throws InvalidOperationException
    /// with the field name rather than returning null.
    /// </summary>
    private static DbColumnInfo Column(List<DbColumnInfo> schema, string name) => schema.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new InvalidOperationException("Falta el campo " + name);

    public static int Save(SondeoDataSourceContext context, PlannedSondeo hole, int? overwriteId = null)
    {
        using var engine = SondeoInformationService.CreateEngine(context);
        return Save(engine, context, hole, overwriteId);
    }

    public static int Save(IDatabaseEngine engine, SondeoDataSourceContext context, PlannedSondeo hole, int? overwriteId = null)
    {
        if (string.IsNullOrWhiteSpace(hole.Name)) throw new ArgumentException("Dar nombre al sondeo.");
        // Every numeric value must be finite. Length must be above 0, azimuth must be between 0
        // and 360 inclusive, and inclination must be between -90 and 90 inclusive.
        if (new[] { hole.East, hole.North, hole.Elevation, hole.Azimuth, hole.Inclination, hole.Length }.Any(v => !double.IsFinite(v)) || hole.Length <= 0 || hole.Azimuth < 0 || hole.Azimuth > 360 || hole.Inclination < -90 || hole.Inclination > 90) throw new ArgumentException("Coordenadas, dirección, inclinación o longitud no válidas.");
        var names = engine.ListTableNames();
        string Tab(string name) => names.FirstOrDefault(t => t.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new InvalidOperationException("Falta la tabla " + name);
        // A blank table name in the context falls back to the default table name.
        var holesTable = Tab(string.IsNullOrWhiteSpace(context.SondeosTable) ? "sondeos" : context.SondeosTable);
        var dipTable = Tab(string.IsNullOrWhiteSpace(context.DeviationsTable) ? "angulos" : context.DeviationsTable);
        var cs = engine.GetTableSchema(holesTable); var ss = engine.GetTableSchema(dipTable);
        string Esc(string s) => engine.EscapeIdentifier(s);
        string Col(string s) => Esc(Column(cs, s).Name);
        string DipCol(string s) => Esc(Column(ss, s).Name);
        var nameColumn = Column(cs, "sondeo");
        // The limit only applies when the schema reports a positive MaxLength. It is checked
        // against the trimmed name, which is the value that gets stored.
        if (nameColumn.MaxLength is > 0 && hole.Name.Trim().Length > nameColumn.MaxLength) throw new ArgumentException($"El nombre admite como máximo {nameColumn.MaxLength} caracteres.");
        // These calls only confirm that every required column exists, so a schema gap fails before
        // the transaction opens.
        foreach (var n in new[] { "idsondeo", "idsector", "este", "norte", "elevacion", "prioridad", "plan", "cat" }) Column(cs, n);
        foreach (var n in new[] { "idsondeo", "distancia", "direccion", "inclinacion" }) Column(ss, n);
        using var tx = engine.BeginWriteTransaction(holesTable);
        using var cmd = tx.CreateCommand();
        // Each call adds to the shared command's parameter list, so Parameters.Clear must run
        // between statements.
        string Pm(string name, object? value, DbColumnInfo column)
        {
            var p = engine.CreateFieldParameter(name, column, value);
            cmd.Parameters.Add(p);
            return engine.ParameterPlaceholder(name);
        }

        cmd.CommandText = $"SELECT {Col("idsondeo")} FROM {Esc(holesTable)} WHERE {Col("sondeo")} = {Pm("@name", hole.Name.Trim(), nameColumn)}";
        int? existing = null;
        using (var reader = cmd.ExecuteReader())
        {
            if (reader.Read()) existing = Convert.ToInt32(reader[0]);
            // A second matching row makes the target ambiguous, so the save is refused.
            if (reader.Read()) throw new InvalidOperationException("Hay varios sondeos con ese nombre; no se puede sobrescribir de forma segura.");
        }
        // An existing name is only overwritten when the caller passes its id. For example, if the
        // existing id is 12, overwriteId null or 7 throws SondeoNameExistsException(12), while 12
        // updates that row.
        if (existing.HasValue && overwriteId != existing) throw new SondeoNameExistsException(existing.Value);
        cmd.Parameters.Clear();
        int id;
        if (existing.HasValue) id = existing.Value;
        else
        {
            cmd.CommandText = $"SELECT MAX({Col("idsondeo")}) FROM {Esc(holesTable)}";
            using var max = cmd.ExecuteReader();
            // The new id is the highest id plus one, or 1 for an empty table. The checked addition
            // throws OverflowException at int.MaxValue.
            id = max.Read() && !max.IsDBNull(0) ? checked(Convert.ToInt32(max[0]) + 1) : 1;
        }
        // The plan column receives true when it is boolean and -1 otherwise. The cat column is
        // always written as 0.
        var values = new (string Name, object? Value)[] { ("sondeo", hole.Name.Trim()), ("idsector", hole.Sector), ("este", hole.East), ("norte", hole.North), ("elevacion", hole.Elevation), ("prioridad", hole.Priority), ("plan", Column(cs, "plan").DataType == typeof(bool) ? true : -1), ("cat", 0) };
        var placeholders = values.Select((v, i) => Pm("@v" + i, v.Value, Column(cs, v.Name))).ToArray();
        if (existing.HasValue)
            cmd.CommandText = $"UPDATE {Esc(holesTable)} SET {string.Join(", ", values.Select((v, i) => $"{Col(v.Name)} = {placeholders[i]}"))} WHERE {Col("idsondeo")} = {Pm("@id", id, Column(cs, "idsondeo"))}";
        else
        {
            // For an auto-increment key, the computed id is left out of the INSERT and re-read by
            // name afterwards.
            var auto = Column(cs, "idsondeo").IsAutoIncrement;
            var cols = values.Select(v => Col(v.Name)).ToList(); var vals = placeholders.ToList();
            if (!auto) { cols.Add(Col("idsondeo")); vals.Add(Pm("@id", id, Column(cs, "idsondeo"))); }
            cmd.CommandText = $"INSERT INTO {Esc(holesTable)} ({string.Join(", ", cols)}) VALUES ({string.Join(", ", vals)})";
        }
        // Exactly one row must be affected, otherwise the save aborts before Commit.
        if (cmd.ExecuteNonQuery() != 1) throw new InvalidOperationException("No se pudo guardar el sondeo.");
        cmd.Parameters.Clear();
        if (!existing.HasValue && Column(cs, "idsondeo").IsAutoIncrement)
        {
            cmd.CommandText = $"SELECT {Col("idsondeo")} FROM {Esc(holesTable)} WHERE {Col("sondeo")} = {Pm("@name", hole.Name.Trim(), nameColumn)}";
            using var r = cmd.ExecuteReader(); if (!r.Read()) throw new InvalidOperationException("No se pudo recuperar el identificador del sondeo."); id = Convert.ToInt32(r[0]);
        }
        // On overwrite, the old survey rows are removed before the two new ones are written.
        if (existing.HasValue) { cmd.Parameters.Clear(); cmd.CommandText = $"DELETE FROM {Esc(dipTable)} WHERE {DipCol("idsondeo")} = {Pm("@id", id, Column(ss, "idsondeo"))}"; cmd.ExecuteNonQuery(); }
        // Two survey rows are written, the collar at distance 0 and the end at Length, both with
        // the same direction and inclination.
        foreach (var d in new[] { 0.0, hole.Length })
        {
            cmd.Parameters.Clear();
            // A vertical hole (inclination ±90) gets direction 0, and an azimuth of 360 is stored
            // as 0. For example, azimuth 360 with inclination -60 gives direccion 0.
            var dv = new (string Name, object? Value)[] { ("idsondeo", id), ("distancia", d), ("direccion", Math.Abs(hole.Inclination) == 90 ? 0 : hole.Azimuth % 360), ("inclinacion", hole.Inclination) };
            var surveyPlaceholders = dv.Select((v, i) => Pm("@s" + i, v.Value, Column(ss, v.Name))).ToArray();
            cmd.CommandText = $"INSERT INTO {Esc(dipTable)} ({string.Join(", ", dv.Select(v => DipCol(v.Name)))}) VALUES ({string.Join(", ", surveyPlaceholders)})";
            if (cmd.ExecuteNonQuery() != 1) throw new InvalidOperationException("No se pudieron guardar los ángulos.");
        }
        tx.Commit(); return id;
    }
}
