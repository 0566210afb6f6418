/*
 * Edits and reads the links between a borehole's depth intervals and named zones, which live in an
 * intersections table that points to a zones catalog. Each public operation has an overload taking
 * a data source; it builds an engine, delegates to the engine overload and disposes the engine
 * afterwards. Table and column names are resolved against the live schema without regard to case,
 * so every query escapes identifiers and passes values as parameters converted to the column's
 * type. Writes run in one transaction that checks for exactly one matching row, applies the
 * change, rereads the hole's intervals and then commits. Failures throw ArgumentException carrying
 * a short code as the message.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using System.Data;
using System.Globalization;

namespace RMFreeCore.Data.Factory
{
    /// <summary>
    /// Gestiona las intersecciones entre un tramo del sondeo y una zona del catálogo.
    /// </summary>
    public static class SondeoZoneIntersectionService
    {
        /// <summary>
        /// The engine exists only for this call and is disposed when the method returns, after the
        /// inner transaction has finished.
        /// </summary>
        public static SondeoZoneDeletionResult UpdateDepths(SondeoDataSourceContext source, int holeId, SondeoDefinedZone selected, double from, double to, CancellationToken token = default)
        {
            using var e = SondeoInformationService.CreateEngine(source);
            return UpdateDepths(e, holeId, selected, from, to, token);
        }

        public static SondeoZoneDeletionResult UpdateDepths(IDatabaseEngine e, int holeId, SondeoDefinedZone selected, double from, double to, CancellationToken token = default)
        {
            // Rejects NaN, infinities, negative tops and empty or reversed intervals before any
            // database access; for example from 10 to 10 throws InvalidInterval.
            if (!double.IsFinite(from) || !double.IsFinite(to) || from < 0 || to <= from) throw new ArgumentException("InvalidInterval");
            return ChangeDefined(e, holeId, selected, from, to, token);
        }

        public static SondeoZoneDeletionResult DeleteDefined(SondeoDataSourceContext source, int holeId, SondeoDefinedZone selected, CancellationToken token = default)
        {
            using var e = SondeoInformationService.CreateEngine(source);
            return DeleteDefined(e, holeId, selected, token);
        }

        /// <summary>
        /// Deletion reuses the update path with no new bounds, and a null newFrom selects the
        /// DELETE branch in ChangeDefined.
        /// </summary>
        public static SondeoZoneDeletionResult DeleteDefined(IDatabaseEngine e, int holeId, SondeoDefinedZone selected, CancellationToken token = default)
            => ChangeDefined(e, holeId, selected, null, null, token);

        /// <summary>
        /// Shared by update and delete. selected identifies one row by hole, zone, old bounds and
        /// an optional row id. newFrom and newTo are both set for an update, or both null for a
        /// delete. Returns the hole's remaining intervals as read inside the same transaction.
        /// </summary>
        private static SondeoZoneDeletionResult ChangeDefined(IDatabaseEngine e, int holeId, SondeoDefinedZone selected, double? newFrom, double? newTo, CancellationToken token)
        {
            // Declared before the local functions so that Param and Count can capture it. It is
            // assigned only once the transaction is open, and those functions are called only
            // after that.
            DatabaseWriteCommand cmd;
            if (selected.ZoneId <= 0) throw new ArgumentException("MissingZone");
            string iTable = Table(e, "intersecciones"), zTable = Table(e, "zonas");
            var icols = e.GetTableSchema(iTable);
            var zcols = e.GetTableSchema(zTable);
            var hole = Column(icols, "idsondeo"); var zone = Column(icols, "idzona"); var from = Column(icols, "desde"); var to = Column(icols, "hasta");
            // The id column is optional; without it, rows are matched only by hole, zone and
            // bounds.
            var key = icols.FirstOrDefault(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase));
            string Q(string name) => e.EscapeIdentifier(name);
            // Converts into the column's CLR type using the invariant culture, so a double bound
            // bound for an integer or decimal column is coerced the same way on every machine.
            object ConvertField(object value, DbColumnInfo col) => Convert.ChangeType(value, col.DataType, CultureInfo.InvariantCulture);
            // Adds a typed parameter to the current command and returns the engine-specific
            // placeholder to splice into the SQL text.
            string Param(string name, DbColumnInfo col, object value) { cmd.Parameters.Add(e.CreateFieldParameter(name, col, ConvertField(value, col))); return e.ParameterPlaceholder(name); }
            string Where()
            {
                // Builds the filter for the selected row. Null old bounds are matched with IS
                // NULL, because an equality test against a NULL parameter never matches.
                var values = new List<string> { Q(hole.Name) + "=" + Param("@hole", hole, holeId), Q(zone.Name) + "=" + Param("@zone", zone, selected.ZoneId) };
                values.Add(Q(from.Name) + (selected.From.HasValue ? "=" + Param("@oldFrom", from, selected.From.Value) : " IS NULL"));
                values.Add(Q(to.Name) + (selected.To.HasValue ? "=" + Param("@oldTo", to, selected.To.Value) : " IS NULL"));
                // key is set here, because the check before the transaction opens throws Changed
                // when a row id is given but the table has no id column.
                if (selected.RowId.HasValue) values.Add(Q(key!.Name) + "=" + Param("@row", key, selected.RowId.Value));
                return string.Join(" AND ", values);
            }
            // Runs a count on the shared command and returns 0 when no row comes back.
            long Count(string sql) { cmd.CommandText = sql; using var r = cmd.ExecuteReader(); return r.Read() ? Convert.ToInt64(r[0]) : 0; }
            if (selected.RowId.HasValue && key == null) throw new ArgumentException("Changed");
            var zid = Column(zcols, "idzona"); var zn = Column(zcols, "zona");
            token.ThrowIfCancellationRequested();
            // Commit is reached only at the very end, so an exception at the match check, the
            // write or the reread leaves the transaction uncommitted.
            using var tr = e.BeginWriteTransaction(iTable);
            cmd = tr.CreateCommand(token);
            using var commandScope = cmd;
            cmd.Parameters.Clear();
            string where = Where();
            // Zero matches means the row no longer has the loaded values. More than one match
            // means the given fields cannot tell rows apart, for example two identical rows in a
            // table with no id column.
            long matches = Count("SELECT COUNT(*) FROM " + Q(iTable) + " WHERE " + where);
            if (matches == 0) throw new ArgumentException("Changed");
            if (matches != 1) throw new ArgumentException("AmbiguousIntersection");
            if (newFrom.HasValue)
            {
                // The new bounds are converted to the column types before the check, so the check
                // sees what will actually be stored. With integer columns, 2.4 and 2.5 both become
                // 2, and the interval is rejected.
                var nf = ConvertField(newFrom.Value, from); var nt = ConvertField(newTo!.Value, to);
                if (Convert.ToDouble(nf) < 0 || Convert.ToDouble(nt) <= Convert.ToDouble(nf)) throw new ArgumentException("InvalidInterval");
                cmd.Parameters.Clear();
                string duplicate = Q(hole.Name) + "=" + Param("@hole", hole, holeId) + " AND " + Q(zone.Name) + "=" + Param("@zone", zone, selected.ZoneId) + " AND " + Q(from.Name) + "=" + Param("@newFrom", from, nf) + " AND " + Q(to.Name) + "=" + Param("@newTo", to, nt);
                // When the converted new bounds equal the row's old bounds, the row itself is
                // counted as a duplicate, so one match is allowed. Otherwise any row with the same
                // hole, zone and bounds blocks the change.
                bool changing = selected.From.HasValue && selected.To.HasValue && Equals(ConvertField(selected.From.Value, from), nf) && Equals(ConvertField(selected.To.Value, to), nt);
                if (Count("SELECT COUNT(*) FROM " + Q(iTable) + " WHERE " + duplicate) > (changing ? 1 : 0)) throw new ArgumentException("DuplicateInterval");
                cmd.Parameters.Clear();
                // Parameters were cleared just before, so the duplicate check's parameters are not
                // carried into the UPDATE. @newFrom and @newTo are added again here.
                var set = Q(from.Name) + "=" + Param("@newFrom", from, nf) + "," + Q(to.Name) + "=" + Param("@newTo", to, nt);
                where = Where(); // same selected row, not the replacement values now
                cmd.CommandText = $"UPDATE {Q(iTable)} SET {set} WHERE {where}";
            }
            else { cmd.Parameters.Clear(); where = Where(); cmd.CommandText = "DELETE FROM " + Q(iTable) + " WHERE " + where; }
            // Exactly one row must be affected; any other count throws Changed and nothing is
            // committed.
            if (cmd.ExecuteNonQuery() != 1) throw new ArgumentException("Changed");
            cmd.Parameters.Clear();
            string holeParameter = Param("@hole", hole, holeId);
            // Rereads every interval of the hole with a positive zone id, ordered by top and then
            // bottom. The LEFT JOIN keeps intervals whose zone is missing from the catalog.
            cmd.CommandText = $"SELECT i.{Q(zone.Name)}, z.{Q(zn.Name)}, i.{Q(from.Name)}, i.{Q(to.Name)} FROM {Q(iTable)} i LEFT JOIN {Q(zTable)} z ON i.{Q(zone.Name)}=z.{Q(zid.Name)} WHERE i.{Q(hole.Name)}={holeParameter} AND i.{Q(zone.Name)}>0 ORDER BY i.{Q(from.Name)}, i.{Q(to.Name)}";
            var res = new List<SondeoZoneIntersectionResult>();
            // Rows with a null bound are skipped. A zone with no catalog name is labelled by its
            // id in brackets, so zone 7 becomes "[7]".
            using (var r = cmd.ExecuteReader()) while (r.Read()) if (!r.IsDBNull(2) && !r.IsDBNull(3)) res.Add(new SondeoZoneIntersectionResult(holeId, Convert.ToInt32(r[0]), r.IsDBNull(1) ? "[" + Convert.ToInt32(r[0]) + "]" : Convert.ToString(r[1]) ?? "", Convert.ToDouble(r[2]), Convert.ToDouble(r[3]), false));
            token.ThrowIfCancellationRequested();
            tr.Commit();
            return new SondeoZoneDeletionResult(holeId, res);
        }

        public static SondeoZoneDeletionResult Delete(SondeoDataSourceContext source, int holeId, SondeoZoneIntersectionReference selected, CancellationToken token = default)
        {
            using var e = SondeoInformationService.CreateEngine(source);
            return Delete(e, holeId, selected, token);
        }
        /// <summary>
        /// Follows the same steps as the delete branch of ChangeDefined. The reference always
        /// carries both bounds, so the filter never needs IS NULL and the bounds are validated
        /// first.
        /// </summary>
        public static SondeoZoneDeletionResult Delete(IDatabaseEngine e, int holeId, SondeoZoneIntersectionReference selected, CancellationToken token = default)
        {
            if (selected.ZoneId <= 0 || !double.IsFinite(selected.From) || !double.IsFinite(selected.To) || selected.From < 0 || selected.To <= selected.From) throw new ArgumentException("InvalidInterval");
            DatabaseWriteCommand cmd;
            string iTable = Table(e, "intersecciones"), zTable = Table(e, "zonas");
            var icols = e.GetTableSchema(iTable);
            var zcols = e.GetTableSchema(zTable);
            var hole = Column(icols, "idsondeo"); var zid = Column(icols, "idzona"); var from = Column(icols, "desde"); var to = Column(icols, "hasta");
            var key = icols.FirstOrDefault(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase));
            var z = Column(zcols, "idzona"); var zn = Column(zcols, "zona");
            string Q(string name) => e.EscapeIdentifier(name);
            string Param(string name, DbColumnInfo col, object value)
            { cmd.Parameters.Add(e.CreateFieldParameter(name, col, Convert.ChangeType(value, col.DataType, CultureInfo.InvariantCulture))); return e.ParameterPlaceholder(name); }
            // Without an id column a row id cannot be matched, so this is reported as Changed
            // before any write starts.
            if (selected.RowId.HasValue && key == null) throw new ArgumentException("Changed");
            token.ThrowIfCancellationRequested();
            using var tr = e.BeginWriteTransaction(iTable);
            cmd = tr.CreateCommand(token);
            using var commandScope = cmd;
            var filter = new List<string>
            {
                Q(hole.Name) + "=" + Param("@hole", hole, holeId),
                Q(zid.Name) + "=" + Param("@zone", zid, selected.ZoneId),
                Q(from.Name) + "=" + Param("@from", from, selected.From),
                Q(to.Name) + "=" + Param("@to", to, selected.To)
            };
            if (selected.RowId.HasValue) filter.Add(Q(key!.Name) + "=" + Param("@row", key, selected.RowId.Value));
            string where = string.Join(" AND ", filter);
            cmd.CommandText = "SELECT COUNT(*) FROM " + Q(iTable) + " WHERE " + where;
            long matches;
            // The reader is closed before the DELETE runs on the same command, which keeps the
            // filter's parameters.
            using (var r = cmd.ExecuteReader()) matches = r.Read() ? Convert.ToInt64(r[0]) : 0;
            if (matches == 0) throw new ArgumentException("Changed");
            if (matches != 1) throw new ArgumentException("AmbiguousIntersection");
            cmd.CommandText = "DELETE FROM " + Q(iTable) + " WHERE " + where;
            if (cmd.ExecuteNonQuery() != 1) throw new ArgumentException("Changed");
            cmd.Parameters.Clear();
            string holeParameter = Param("@hole", hole, holeId);
            // Unlike the reread in ChangeDefined, this one uses an INNER JOIN and orders only by
            // top, so intervals whose zone is absent from the catalog are left out of the result.
            cmd.CommandText = $"SELECT i.{Q(zid.Name)}, z.{Q(zn.Name)}, i.{Q(from.Name)}, i.{Q(to.Name)} FROM {Q(iTable)} i INNER JOIN {Q(zTable)} z ON i.{Q(zid.Name)}=z.{Q(z.Name)} WHERE i.{Q(hole.Name)}={holeParameter} AND i.{Q(zid.Name)}>0 ORDER BY i.{Q(from.Name)}";
            var res = new List<SondeoZoneIntersectionResult>();
            using (var r = cmd.ExecuteReader()) while (r.Read()) if (!r.IsDBNull(2) && !r.IsDBNull(3)) res.Add(new SondeoZoneIntersectionResult(holeId, Convert.ToInt32(r[0]), Convert.ToString(r[1]) ?? "", Convert.ToDouble(r[2]), Convert.ToDouble(r[3]), false));
            token.ThrowIfCancellationRequested(); tr.Commit();
            return new SondeoZoneDeletionResult(holeId, res);
        }

        /// <summary>
        /// Prefers an exact-case table name and otherwise takes the single case-insensitive match.
        /// SingleOrDefault throws InvalidOperationException when two names differ only by case. If
        /// nothing matches, it throws MissingTable.
        /// </summary>
        private static string Table(IDatabaseEngine e, string name) => e.ListTableNames().FirstOrDefault(n => n == name)
            ?? e.ListTableNames().Where(n => n.Equals(name, StringComparison.OrdinalIgnoreCase)).SingleOrDefault() ?? throw new ArgumentException("MissingTable");
        /// <summary>
        /// Returns the first column whose name matches without regard to case, or throws
        /// MissingField.
        /// </summary>
        private static DbColumnInfo Column(List<DbColumnInfo> schema, string name) => schema.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingField");

        public static SondeoZoneCatalog Load(SondeoDataSourceContext source, CancellationToken token = default)
        {
            using var e = SondeoInformationService.CreateEngine(source);
            return Load(e, token);
        }

        /// <summary>
        /// Carga el catálogo y las intersecciones del barreno en la misma llamada.
        /// </summary>
        /// <param name="source">Origen de datos configurado en la aplicación.</param>
        /// <param name="holeId">Identificador del sondeo cuyos tramos se cargan.</param>
        /// <param name="token">Token de cancelación.</param>
        /// <returns>Catálogo completo y tramos ya asociados a una zona.</returns>
        public static SondeoZoneCatalog LoadForHole(SondeoDataSourceContext source, int holeId, CancellationToken token = default)
        {
            using var e = SondeoInformationService.CreateEngine(source);
            return LoadForHole(e, holeId, token);
        }

        /// <summary>
        /// Versión con motor explícito.
        /// Las intersecciones siguen estando separadas del catálogo, pero se entregan ya cargadas.
        /// </summary>
        public static SondeoZoneCatalog LoadForHole(IDatabaseEngine e, int holeId, CancellationToken token = default)
        {
            token.ThrowIfCancellationRequested();
            // The catalog is loaded first with the same engine, so the hole's intervals can be
            // named by zone id from it.
            var catalog = Load(e, token);
            string iTable = Table(e, "intersecciones");
            var icols = e.GetTableSchema(iTable);
            var hole = Column(icols, "idsondeo");
            var zone = Column(icols, "idzona");
            var from = Column(icols, "desde");
            var to = Column(icols, "hasta");
            var key = icols.FirstOrDefault(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase));
            string Q(string name) => e.EscapeIdentifier(name);
            var p = e.CreateFieldParameter("@hole", hole, Convert.ChangeType(holeId, hole.DataType, CultureInfo.InvariantCulture));
            // The id column is selected only when it exists. Ordering by top, bottom and zone
            // gives a stable list for equal depths.
            DataTable t = e.ExecuteQuery($"SELECT {Q(zone.Name)}, {Q(from.Name)}, {Q(to.Name)}{(key == null ? "" : "," + Q(key.Name))} FROM {Q(iTable)} WHERE {Q(hole.Name)}={e.ParameterPlaceholder("@hole")} AND {Q(zone.Name)}>0 ORDER BY {Q(from.Name)}, {Q(to.Name)}, {Q(zone.Name)}", p);
            // ToDictionary throws if the catalog holds two zones with the same id.
            var names = catalog.Zones.ToDictionary(z => z.Id, z => z.Name);
            var intersections = new List<SondeoDefinedZone>();
            foreach (DataRow r in t.Rows)
            {
                token.ThrowIfCancellationRequested();
                int id = Convert.ToInt32(r[zone.Name]);
                // A zone id not found in the catalog gets an empty name. Null bounds stay null,
                // and the row id is filled only when an id column exists and holds a value.
                intersections.Add(new SondeoDefinedZone(id, names.GetValueOrDefault(id) ?? "",
                    r.IsNull(from.Name) ? null : Convert.ToDouble(r[from.Name]),
                    r.IsNull(to.Name) ? null : Convert.ToDouble(r[to.Name]),
                    key == null || r.IsNull(key.Name) ? null : Convert.ToInt64(r[key.Name])));
            }
            // Returns a copy of the catalog with only Intersections replaced.
            return catalog with { Intersections = intersections };
        }

        /// <summary>
        /// Lee el catálogo y normaliza el tamaño máximo del campo editable.
        /// </summary>
        public static SondeoZoneCatalog Load(IDatabaseEngine e, CancellationToken token = default)
        {
            string table = Table(e, "zonas");
            var schema = e.GetTableSchema(table);
            var id = Column(schema, "idzona"); var name = Column(schema, "zona");
            token.ThrowIfCancellationRequested();
            // Orders zones by name and then by id, and drops rows whose id is null or not
            // positive.
            var zones = e.ExecuteQuery($@"SELECT {e.EscapeIdentifier(id.Name)}, {e.EscapeIdentifier(name.Name)} FROM {e.EscapeIdentifier(table)} ORDER BY {e.EscapeIdentifier(name.Name)}, {e.EscapeIdentifier(id.Name)}").Rows.Cast<DataRow>()
                .Where(r => !r.IsNull(id.Name) && Convert.ToInt32(r[id.Name]) > 0)
                .Select(r => new SondeoZoneChoice(Convert.ToInt32(r[id.Name]), Convert.ToString(r[name.Name]) ?? "")).ToList();
            // When the schema reports no length, or zero, the editable name is limited to 255
            // characters.
            return new SondeoZoneCatalog(zones, name.MaxLength is > 0 ? name.MaxLength.Value : 255);
        }

        /// <summary>
        /// Guarda un intervalo asociado a una zona, creándola si se indica un nombre nuevo.
        /// </summary>
        public static SondeoZoneIntersectionResult Save(SondeoDataSourceContext source, int holeId, double from, double to, int? zoneId, string? newName, CancellationToken token = default)
        {
            using var e = SondeoInformationService.CreateEngine(source);
            // Passes the database type and the configured holes table, which the engine overload
            // uses for PostgreSQL identity handling and the hole check.
            return Save(e, source.Deposit.TipoBd, holeId, from, to, zoneId, newName, token, source.SondeosTable);
        }
        public static SondeoZoneIntersectionResult Save(IDatabaseEngine e, BlockDatabaseType type, int holeId, double from, double to, int? zoneId, string? newName, CancellationToken token = default, string holesTable = "sondeos")
        {
            if (!double.IsFinite(from) || !double.IsFinite(to) || from < 0 || to <= from) throw new ArgumentException("InvalidInterval");
            string zTable = Table(e, "zonas"), iTable = Table(e, "intersecciones");
            // A blank holes-table name falls back to sondeos.
            string hTable = Table(e, string.IsNullOrWhiteSpace(holesTable) ? "sondeos" : holesTable);
            var zcols = e.GetTableSchema(zTable);
            var icols = e.GetTableSchema(iTable);
            var hcols = e.GetTableSchema(hTable);
            var zid = Column(zcols, "idzona"); var zn = Column(zcols, "zona");
            var hid = Column(hcols, "idsondeo"); var ihole = Column(icols, "idsondeo"); var izone = Column(icols, "idzona"); var ifrom = Column(icols, "desde"); var ito = Column(icols, "hasta");
            // The name is trimmed. When zoneId is given, the name is ignored.
            newName = newName?.Trim() ?? "";
            if (!zoneId.HasValue && newName.Length == 0) throw new ArgumentException("ZoneRequired");
            // The new name is checked against the zona column only when it might be inserted.
            if (!zoneId.HasValue) DatabaseFieldValue.Validate(zn, newName);
            token.ThrowIfCancellationRequested();
            using (e.BeginWriteTransaction(zTable)) { }
            using var tr = e.BeginWriteTransaction(iTable);
            using var cmd = tr.CreateCommand(token);
            string Q(string n) => e.EscapeIdentifier(n);
            string Param(string name, DbColumnInfo col, object value)
            {
                var converted = Convert.ChangeType(value, col.DataType, CultureInfo.InvariantCulture);
                // Checks the converted value against the column's type, nullability, length,
                // precision and scale before the parameter is added.
                DatabaseFieldValue.Validate(new DbColumnInfo { DataType = col.DataType, IsNullable = col.IsNullable, MaxLength = col.MaxLength, NumericPrecision = col.NumericPrecision, NumericScale = col.NumericScale }, converted);
                cmd.Parameters.Add(e.CreateFieldParameter(name, col, converted)); return e.ParameterPlaceholder(name);
            }
            // Loads the rows into a DataTable so the reader is closed before the shared command
            // runs its next statement.
            DataTable Query(string sql) { cmd.CommandText = sql; using var r = cmd.ExecuteReader(); var t = new DataTable(); t.Load(r); return t; }
            // A missing or NULL first value, such as MAX over an empty table, counts as 0.
            long Scalar(string sql) { var t = Query(sql); return t.Rows.Count == 0 || t.Rows[0].IsNull(0) ? 0 : Convert.ToInt64(t.Rows[0][0]); }
            cmd.Parameters.Clear();
            string holeParameter = Param("@hole", hid, holeId);
            // The hole must exist exactly once in the holes table.
            if (Scalar($"SELECT COUNT(*) FROM {Q(hTable)} WHERE {Q(hid.Name)}={holeParameter}") != 1) throw new ArgumentException("MissingHole");
            cmd.Parameters.Clear();
            // The whole catalog is read once, and matching by id or by name is done in memory.
            var catalog = Query($"SELECT {Q(zid.Name)}, {Q(zn.Name)} FROM {Q(zTable)}");
            bool inserted = false; string resolvedName;
            if (zoneId.HasValue)
            {
                // SingleOrDefault throws if two catalog rows share the id. Ids of zero or below
                // are rejected even when present.
                var row = catalog.Rows.Cast<DataRow>().SingleOrDefault(r => !r.IsNull(zid.Name) && Convert.ToInt32(r[zid.Name]) == zoneId.Value);
                if (row == null || zoneId.Value <= 0) throw new ArgumentException("MissingZone");
                resolvedName = Convert.ToString(row[zn.Name]) ?? "";
            }
            else
            {
                // Matches the trimmed name without regard to case among rows with positive ids, so
                // " Oxide " finds "oxide". Two matches throw AmbiguousZone.
                var existing = catalog.Rows.Cast<DataRow>().Where(r => !r.IsNull(zid.Name) && Convert.ToInt32(r[zid.Name]) > 0 && string.Equals(Convert.ToString(r[zn.Name])?.Trim(), newName, StringComparison.OrdinalIgnoreCase)).ToArray();
                if (existing.Length > 1) throw new ArgumentException("AmbiguousZone");
                if (existing.Length == 1) { zoneId = Convert.ToInt32(existing[0][zid.Name]); resolvedName = Convert.ToString(existing[0][zn.Name]) ?? ""; }
                else
                {
                    // El nuevo identificador sale del máximo numérico de zonas e intersecciones, comparado
                    // con la columna entera y nunca con cadenas, para que 9 siga siendo anterior a 10.
                    long max = catalog.Rows.Cast<DataRow>().Where(r => !r.IsNull(zid.Name)).Select(r => Convert.ToInt64(r[zid.Name])).DefaultIfEmpty(0).Max();
                    cmd.Parameters.Clear();
                    // The maximum also covers zone ids already used in intersections. With a
                    // catalog maximum of 9 and an intersection maximum of 12, the new id is 13.
                    // checked throws OverflowException past int.MaxValue.
                    max = Math.Max(max, Scalar("SELECT MAX(" + Q(izone.Name) + ") FROM " + Q(iTable)));
                    zoneId = checked((int)(max + 1)); resolvedName = newName;
                    cmd.Parameters.Clear();
                    var id = Param("@id", zid, zoneId.Value); var name = Param("@name", zn, resolvedName);
                    var description = zcols.FirstOrDefault(c => c.Name.Equals("descripcion", StringComparison.OrdinalIgnoreCase));
                    string dc = "", dp = "";
                    // A descripcion column, when present, is filled with an empty string.
                    if (description != null) { dc = "," + Q(description.Name); dp = "," + Param("@description", description, ""); }
                    // On PostgreSQL, OVERRIDING SYSTEM VALUE lets the explicit id be written into
                    // an identity column.
                    cmd.CommandText = $"INSERT INTO {Q(zTable)} ({Q(zid.Name)},{Q(zn.Name)}{dc}) {(type == BlockDatabaseType.PostgreSql ? "OVERRIDING SYSTEM VALUE " : "")}VALUES ({id},{name}{dp})";
                    if (cmd.ExecuteNonQuery() != 1) throw new ArgumentException("Changed");
                    inserted = true;
                }
            }
            cmd.Parameters.Clear();
            string v = Param("@hole", ihole, holeId), z = Param("@zone", izone, zoneId!.Value), f = Param("@from", ifrom, from), tp = Param("@to", ito, to);
            // Any existing row with the same hole, zone and bounds makes the insert throw
            // DuplicateInterval.
            if (Scalar($"SELECT COUNT(*) FROM {Q(iTable)} WHERE {Q(ihole.Name)}={v} AND {Q(izone.Name)}={z} AND {Q(ifrom.Name)}={f} AND {Q(ito.Name)}={tp}") > 0) throw new ArgumentException("DuplicateInterval");
            cmd.Parameters.Clear();
            // The id column is filled by hand only when it is not auto-increment, as MAX plus one.
            // An empty table therefore gets id 1.
            var ikey = icols.FirstOrDefault(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase) && !c.IsAutoIncrement);
            long itemId = ikey == null ? 0 : checked(Scalar("SELECT MAX(" + Q(ikey.Name) + ") FROM " + Q(iTable)) + 1);
            var insertFields = new List<(DbColumnInfo Col, object Value)>
            {
                (ihole, holeId), (izone, zoneId.Value), (ifrom, from), (ito, to)
            };
            if (ikey != null) insertFields.Add((ikey, itemId));
            // Parameters are named @v0 to @v4 in the same order as the column list.
            string[] values = insertFields.Select((field, i) => Param("@v" + i, field.Col, field.Value)).ToArray();
            cmd.CommandText = $"INSERT INTO {Q(iTable)} ({string.Join(",", insertFields.Select(field => Q(field.Col.Name)))}) VALUES ({string.Join(",", values)})";
            if (cmd.ExecuteNonQuery() != 1) throw new ArgumentException("Changed");
            if (inserted && type == BlockDatabaseType.PostgreSql && zid.IsAutoIncrement)
            {
                // El valor se ha informado manualmente. PostgreSQL debe volver a posicionarse sobre el máximo real
                // para que el siguiente INSERT sin identidad genere un valor posterior.
                cmd.Parameters.Clear();
                cmd.Parameters.Add(e.CreateParameter("@table", Q(zTable))); cmd.Parameters.Add(e.CreateParameter("@column", zid.Name));
                // Moves the sequence to the greater of the table's maximum id and its next value.
                // is_called is true, so with a maximum of 13 and a sequence at 5, the next
                // generated id is 14.
                cmd.CommandText = $"SELECT setval(pg_get_serial_sequence(@table,@column),GREATEST((SELECT MAX({Q(zid.Name)}) FROM {Q(zTable)}),nextval(pg_get_serial_sequence(@table,@column))),true)";
                // The reader is drained and disposed so the setval statement completes before the
                // commit.
                using var sr = cmd.ExecuteReader(); while (sr.Read()) { }
            }
            // inserted tells the caller whether a new zone was created for this interval.
            token.ThrowIfCancellationRequested(); tr.Commit(); return new SondeoZoneIntersectionResult(holeId, zoneId.Value, resolvedName, from, to, inserted);
        }
    }
}
