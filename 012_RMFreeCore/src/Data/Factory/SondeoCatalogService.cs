/*
 * Loads one lookup catalog (sectors, groups, zones, lithologies or elements) into a snapshot, lets
 * the caller edit its Draft copy, and writes the differences back in one write transaction. Load
 * finds the catalog table and its key and name columns, keeps the editable columns, and scans
 * every other table for columns that use the key, for profile tables, and for "elemento N" sample
 * columns; from these it derives the next free id. Save validates the Draft against the Original,
 * checks that the stored table still equals Original, adds sample columns for new elements, then
 * deletes, updates and inserts rows. A snapshot must come from Load before Save or
 * EnsureImportNameCapacity, because both compare the live table with Original and fail with
 * "Changed" when they differ.
 */
using System.Collections;
using System.Data;
using System.Globalization;
using System.Text.RegularExpressions;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

public static class SondeoCatalogService
{
    /// <summary>
    /// Maps a catalog kind to its table, key column and name column; lithologies and elements take
    /// the table from the context and fall back to a fixed name when the context value is blank.
    /// </summary>
    private static (string Table, string Key, string Name) Definition(SondeoDataSourceContext context, SondeoCatalogKind kind) => kind switch
    {
        SondeoCatalogKind.Sectors => ("sectores", "idsector", "sector"),
        SondeoCatalogKind.Groups => ("grupos", "idgrupo", "grupo"),
        SondeoCatalogKind.Zones => ("zonas", "idzona", "zona"),
        SondeoCatalogKind.Lithologies => (string.IsNullOrWhiteSpace(context.LithologyLegendTable) ? "idlitologia" : context.LithologyLegendTable, "idlito", "nombre corto"),
        SondeoCatalogKind.Elements => (string.IsNullOrWhiteSpace(context.AssayFieldsTable) ? "elementos" : context.AssayFieldsTable, "elemento", "nombre"),
        _ => throw new ArgumentException("Invalid")
    };

    public static SondeoCatalogSnapshot Load(SondeoDataSourceContext context, SondeoCatalogKind kind, CancellationToken cancellation = default)
    {
        using var engine = SondeoInformationService.CreateEngine(context);
        return Load(engine, context, kind, cancellation);
    }

    /// <summary>
    /// Callers that already hold an engine use this overload, so the engine is not disposed here.
    /// </summary>
    public static SondeoCatalogSnapshot Load(IDatabaseEngine engine, SondeoDataSourceContext context, SondeoCatalogKind kind, CancellationToken cancellation = default)
    {
        var definition = Definition(context, kind);
        var names = engine.ListTableNames();
        // An exact ordinal match wins; otherwise a single case-insensitive match is used, and
        // SingleOrDefault throws if several names differ only by case.
        string resolve(string name) => names.FirstOrDefault(t => t.Equals(name, StringComparison.Ordinal)) ?? names.SingleOrDefault(t => t.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingTable");

        var table = resolve(definition.Table);
        var schema = engine.GetTableSchema(table);
        // Returns the column name as the schema spells it, so later SQL and DataRow lookups use
        // the stored casing even when the definition differs in case.
        string field(string name)
        {
            var value = schema.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))?.Name;
            return value ?? throw new ArgumentException("MissingField");
        }

        var snapshot = new SondeoCatalogSnapshot { Kind = kind, TableName = table, Key = field(definition.Key), Name = field(definition.Name) };
        // Only these column names may be edited; for elements the list is cut down to the name,
        // description, unit and colours.
        var editable = new[] { definition.Name, "descripcion", "unidad", "colores", "orden", "decimales", "tabla", "calculo", "ver", "color" };
        if (kind == SondeoCatalogKind.Elements) { editable = new[] { definition.Name, "descripcion", "unidad", "colores" }; }
        // The key is always kept; other columns stay only when editable, writable, not
        // auto-increment and of a supported kind.
        snapshot.Fields = schema.Where(c => c.Name.Equals(snapshot.Key, StringComparison.OrdinalIgnoreCase) || (editable.Contains(c.Name, StringComparer.OrdinalIgnoreCase) && !c.IsAutoIncrement && !c.IsReadOnly && DatabaseFieldValue.Kind(c) != DatabaseFieldKind.Unsupported)).ToList();
        // If the name column was filtered out, rows could not be named, so the catalog is refused
        // as read-only.
        if (!snapshot.Fields.Any(f => f.Name == snapshot.Name)) { throw new ArgumentException("ReadOnly"); }
        snapshot.Original = engine.ExecuteQuery("SELECT * FROM " + engine.EscapeIdentifier(table) + " ORDER BY " + engine.EscapeIdentifier(snapshot.Key));
        // The Draft drops constraints and lets every column accept writes, explicit keys and
        // nulls, so the editor can add or change rows freely; Save performs the checks these
        // constraints would have made.
        snapshot.Draft = snapshot.Original.Copy();
        snapshot.Draft.Constraints.Clear();
        foreach (DataColumn column in snapshot.Draft.Columns) { column.ReadOnly = false; column.AutoIncrement = false; column.AllowDBNull = true; }
        // Tracks the highest id in use anywhere, starting with the catalog's own keys.
        long maximum = 0;
        foreach (DataRow r in snapshot.Original.Rows) { maximum = Math.Max(maximum, Convert.ToInt64(r[snapshot.Key])); }
        var sets = SondeoTableSetService.List(engine);
        // Catalog tables of ready sample sets; ProfileBelongsTo uses them to decide whether a
        // table is a profile of this element catalog.
        var samples = sets.Where(f => f.Ready && f.Kind == SondeoTableSetKind.Samples).Select(f => f.CatalogTable).ToArray();
        foreach (var name in names)
        {
            cancellation.ThrowIfCancellationRequested();
            // A table belongs to a set when it is that set's data or catalog table.
            var set = sets.FirstOrDefault(f => f.DataTable.Equals(name, StringComparison.OrdinalIgnoreCase) || f.CatalogTable.Equals(name, StringComparison.OrdinalIgnoreCase));
            // For elements, tables that belong to another table set are skipped, except the samples
            // set whose catalog is this table.
            if (kind == SondeoCatalogKind.Elements && set is not null && (set.Kind != SondeoTableSetKind.Samples || !set.CatalogTable.Equals(table, StringComparison.OrdinalIgnoreCase))) { continue; }
            // Same rule for lithologies: tables of other sets are skipped unless they are a
            // lithology set whose catalog is this table.
            if (kind == SondeoCatalogKind.Lithologies && set is not null && (set.Kind != SondeoTableSetKind.Lithology || !set.CatalogTable.Equals(table, StringComparison.OrdinalIgnoreCase))) { continue; }
            var otherSchema = engine.GetTableSchema(name);
            // The catalog's own table is never its own reference, but for elements it is still
            // scanned for sample columns below.
            if (!name.Equals(table, StringComparison.OrdinalIgnoreCase))
            {
                foreach (var column in otherSchema.Where(c => c.Name.Equals(snapshot.Key, StringComparison.OrdinalIgnoreCase)))
                {
                    // For lithologies, a table that also has a "nombre corto" column is not
                    // counted as a reference and adds nothing to the maximum.
                    if (kind == SondeoCatalogKind.Lithologies && otherSchema.Any(c => c.Name.Equals("nombre corto", StringComparison.OrdinalIgnoreCase))) { continue; }
                    // A profile is a table that belongs to this catalog by ProfileBelongsTo, has a
                    // "tabla" column and lacks the name column; profile rows are kept in step with
                    // catalog rows on Save.
                    var elementProfile = kind == SondeoCatalogKind.Elements && SondeoTableSetService.ProfileBelongsTo(name, table, samples) && otherSchema.Any(c => c.Name.Equals("tabla", StringComparison.OrdinalIgnoreCase)) && !otherSchema.Any(c => c.Name.Equals(snapshot.Name, StringComparison.OrdinalIgnoreCase));
                    // For elements, a table with "tabla" but no "nombre" that is not a profile is
                    // ignored.
                    if (kind == SondeoCatalogKind.Elements && otherSchema.Any(c => c.Name.Equals("tabla", StringComparison.OrdinalIgnoreCase)) && !otherSchema.Any(c => c.Name.Equals("nombre", StringComparison.OrdinalIgnoreCase)) && !elementProfile) { continue; }
                    if (elementProfile) { snapshot.Profiles.Add((name, otherSchema)); }
                    else { snapshot.References.Add((name, column)); }
                    // Ids still used by a referencing table raise the maximum, so a new id never
                    // matches one of them.
                    var value = engine.ExecuteScalar("SELECT MAX(" + engine.EscapeIdentifier(column.Name) + ") FROM " + engine.EscapeIdentifier(name));
                    if (value != null && value is not DBNull) { maximum = Math.Max(maximum, Convert.ToInt64(value)); }
                }
            }
            if (kind == SondeoCatalogKind.Elements)
            {
                foreach (var column in otherSchema)
                {
                    // A column named like "elemento 12" holds assay values for element 12, so its
                    // number also counts as used.
                    var match = Regex.Match(column.Name, @"^elemento\s+(\d+)$", RegexOptions.IgnoreCase);
                    if (!match.Success) { continue; }
                    maximum = Math.Max(maximum, long.Parse(match.Groups[1].Value, CultureInfo.InvariantCulture));
                    snapshot.SampleColumns.Add((name, column));
                }
            }
        }
        // Example: catalog keys up to 7, a reference holding 9 and a column "elemento 12" give
        // maximum 12 and NextId 13; checked makes a value past the int range throw
        // OverflowException.
        snapshot.NextId = checked((int)maximum + 1);
        // The samples table comes from the context, or "muestras" when that is blank, and must
        // exist.
        if (kind == SondeoCatalogKind.Elements) { snapshot.SamplesTable = resolve(string.IsNullOrWhiteSpace(context.AssaysTable) ? "muestras" : context.AssaysTable); }
        if (kind == SondeoCatalogKind.Elements)
        {
            foreach (var pair in snapshot.SampleColumns.Where(pair => pair.Table == snapshot.SamplesTable))
            {
                var match = Regex.Match(pair.Column.Name, @"^elemento\s+(\d+)$", RegexOptions.IgnoreCase);
                // Records per element number whether its column in the samples table has a numeric
                // type.
                if (match.Success) { snapshot.NumericElements[int.Parse(match.Groups[1].Value)] = new[] { typeof(byte), typeof(short), typeof(int), typeof(long), typeof(float), typeof(double), typeof(decimal) }.Contains(pair.Column.DataType); }
            }
        }
        return snapshot;
    }

    /// <summary>
    /// Indexes rows by their key as Int64; a repeated key throws "DuplicateCode", which in Save
    /// also rejects Draft rows that share a key.
    /// </summary>
    private static Dictionary<long, DataRow> Index(DataTable table, string key)
    {
        var result = new Dictionary<long, DataRow>();
        foreach (DataRow row in table.Rows) { if (!result.TryAdd(Convert.ToInt64(row[key]), row)) { throw new ArgumentException("DuplicateCode"); } }
        return result;
    }

    /// <summary>
    /// Compares values by position; the structural comparer makes arrays such as byte[] equal when
    /// their contents match.
    /// </summary>
    private static bool EqualRow(DataRow a, DataRow b) => a.ItemArray.Zip(b.ItemArray).All(p => StructuralComparisons.StructuralEqualityComparer.Equals(p.First, p.Second));
    /// <summary>
    /// Tables match when they have the same column names in the same order, the same set of keys,
    /// and equal rows for each key; row order does not matter.
    /// </summary>
    private static bool Same(DataTable a, DataTable b, string key)
    {
        if (a.Columns.Count != b.Columns.Count || !a.Columns.Cast<DataColumn>().Select(c => c.ColumnName).SequenceEqual(b.Columns.Cast<DataColumn>().Select(c => c.ColumnName))) { return false; }
        var left = Index(a, key);
        var right = Index(b, key);
        return left.Count == right.Count && left.All(p => right.TryGetValue(p.Key, out var other) && EqualRow(p.Value, other));
    }

    /// <summary>
    /// Widens the name column so an import can store names of the required length.
    /// </summary>
    internal static void EnsureImportNameCapacity(IDatabaseEngine engine, BlockDatabaseType type, SondeoCatalogSnapshot snapshot, int required, CancellationToken cancellation)
    {
        var field = snapshot.Fields.Single(c => c.Name == snapshot.Name);
        // Nothing happens when the column is not a string, has no positive length limit, or
        // already fits: a limit of 50 with required 40 returns here.
        if (field.DataType != typeof(string) || !field.MaxLength.HasValue || field.MaxLength.Value <= 0 || required <= field.MaxLength.Value) { return; }
        cancellation.ThrowIfCancellationRequested();
        var table = engine.EscapeIdentifier(snapshot.TableName);
        var column = engine.EscapeIdentifier(field.Name);
        var reloaded = engine.ExecuteQuery("SELECT * FROM " + table + " ORDER BY " + engine.EscapeIdentifier(snapshot.Key));
        // The ALTER runs only if the stored table still matches the snapshot, so edits from others
        // are not silently built upon.
        if (!Same(snapshot.Original, reloaded, snapshot.Key)) { throw new ArgumentException("Changed"); }
        // At least 255 characters: a limit of 50 with required 80 becomes 255, and required 300
        // becomes 300.
        var maximum = Math.Max(255, required);
        var declaration = SondeoTableSetService.SqlType(new DbColumnInfo { Name = field.Name, DataType = typeof(string), MaxLength = maximum }, type, true);
        // PostgreSQL changes only the type; MariaDB/MySQL and the default syntax repeat the
        // column's NULL or NOT NULL setting in the statement.
        var alter = type switch
        {
            BlockDatabaseType.PostgreSql => "ALTER COLUMN " + column + " TYPE " + declaration,
            BlockDatabaseType.MariaDb or BlockDatabaseType.MySql => "MODIFY COLUMN " + column + " " + declaration + " " + (field.IsNullable ? "NULL" : "NOT NULL"),
            _ => $"ALTER COLUMN {column} {declaration} {(field.IsNullable ? "NULL" : "NOT NULL")}",
        };
        engine.ExecuteNonQuery("ALTER TABLE " + table + " " + alter);
        // The limit is read back from the schema rather than assumed, since the database may store
        // a different length.
        var updated = engine.GetTableSchema(snapshot.TableName).Single(c => c.Name.Equals(field.Name, StringComparison.OrdinalIgnoreCase));
        field.MaxLength = updated.MaxLength;
        // The Draft column takes the new limit too; -1 means no limit on a DataColumn.
        snapshot.Draft.Columns[field.Name]!.MaxLength = updated.MaxLength.HasValue && updated.MaxLength.Value > 0 ? updated.MaxLength.Value : -1;
    }

    /// <summary>
    /// Uses the deposit's database type to choose the SQL dialect.
    /// </summary>
    public static int Save(SondeoDataSourceContext context, SondeoCatalogSnapshot snapshot, CancellationToken cancellation = default)
    {
        using var engine = SondeoInformationService.CreateEngine(context);
        return Save(engine, context.Deposit.TipoBd, snapshot, cancellation);
    }

    public static int Save(IDatabaseEngine engine, BlockDatabaseType type, SondeoCatalogSnapshot snapshot, CancellationToken cancellation = default)
    {
        var old = Index(snapshot.Original, snapshot.Key);
        var current = Index(snapshot.Draft, snapshot.Key);
        // Names must be unique after trimming, ignoring case, so " Cu" and "cu" clash as
        // "DuplicateName".
        var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var editable = snapshot.Fields.Where(c => c.Name != snapshot.Key).ToArray();
        foreach (var row in current.Values)
        {
            if (string.IsNullOrWhiteSpace(Convert.ToString(row[snapshot.Name]))) { throw new ArgumentException("NameRequired"); }
            if (!names.Add(Convert.ToString(row[snapshot.Name])!.Trim())) { throw new ArgumentException("DuplicateName"); }
            foreach (var column in editable) { DatabaseFieldValue.Validate(column, row.IsNull(column.Name) ? null : row[column.Name]); }
            var decimals = editable.FirstOrDefault(c => c.Name.Equals("decimales", StringComparison.OrdinalIgnoreCase));
            // When a "decimales" column is editable, its value must be null or between 0 and 15.
            if (decimals != null && !row.IsNull(decimals.Name) && (Convert.ToInt32(row[decimals.Name]) < 0 || Convert.ToInt32(row[decimals.Name]) > 15)) { throw new ArgumentException("InvalidDecimals"); }
        }
        // In rows kept from the Original, any column that is not editable must hold its original
        // value, or the save fails as "ReadOnly".
        foreach (var pair in current.Where(p => old.ContainsKey(p.Key)))
        {
            foreach (DataColumn col in snapshot.Original.Columns)
            {
                if (!editable.Any(f => f.Name == col.ColumnName) && !Equals(pair.Value[col.ColumnName], old[pair.Key][col.ColumnName])) { throw new ArgumentException("ReadOnly"); }
            }
        }
        // Counts new or changed rows plus deleted rows: Original keys {1,2,3} and Draft {1,
        // changed 2, 4} give 2 + 1 = 3.
        int changes = current.Count(p => !old.TryGetValue(p.Key, out var o) || !p.Value.ItemArray.SequenceEqual(o.ItemArray)) + old.Keys.Count(k => !current.ContainsKey(k));
        // With no changes, the method returns 0 before any further database access.
        if (changes == 0) { return 0; }
        // The stored table must still equal Original before any schema change is made for new
        // elements.
        if (!Same(snapshot.Original, engine.ExecuteQuery("SELECT * FROM " + engine.EscapeIdentifier(snapshot.TableName) + " ORDER BY " + engine.EscapeIdentifier(snapshot.Key)), snapshot.Key)) { throw new ArgumentException("Changed"); }
        if (snapshot.Kind == SondeoCatalogKind.Elements)
        {
            var columns = engine.GetTableSchema(snapshot.SamplesTable);
            // Each new element id needs a column "elemento N" in the samples table.
            foreach (var id in current.Keys.Where(id => !old.ContainsKey(id)))
            {
                cancellation.ThrowIfCancellationRequested();
                var column = "elemento " + id.ToString(CultureInfo.InvariantCulture);
                if (columns.Any(c => c.Name.Equals(column, StringComparison.OrdinalIgnoreCase)))
                {
                    // An existing column is accepted only if an earlier Save of this snapshot
                    // added it and it is still empty; otherwise the column belongs to something
                    // else and the save fails.
                    if (!snapshot.PreparedColumns.Contains(column) || Convert.ToInt64(engine.ExecuteScalar("SELECT COUNT(*) FROM " + engine.EscapeIdentifier(snapshot.SamplesTable) + " WHERE " + engine.EscapeIdentifier(column) + " IS NOT NULL")) > 0) { throw new ArgumentException("Changed"); }
                    continue;
                }
                // The column type comes from NewElementTypes, defaulting to double;
                // PreparedColumns records the column so a retried Save can reuse it.
                var sqlType = SondeoTableSetService.SqlType(new DbColumnInfo { Name = column, DataType = snapshot.NewElementTypes.GetValueOrDefault((int)id, typeof(double)), MaxLength = 255, IsNullable = true }, type, true);
                engine.ExecuteNonQuery("ALTER TABLE " + engine.EscapeIdentifier(snapshot.SamplesTable) + " ADD COLUMN " + engine.EscapeIdentifier(column) + " " + sqlType + " NULL");
                snapshot.PreparedColumns.Add(column);
            }
        }
        foreach (var profile in snapshot.Profiles)
        {
            using var transaction = engine.BeginWriteTransaction(profile.Table);
        }
        // Inserted elements also write "tabla", "calculo", "orden" and "decimales" when the table
        // has them, even though they are not editable.
        var insertFields = snapshot.Kind == SondeoCatalogKind.Elements ? engine.GetTableSchema(snapshot.TableName).Where(c => snapshot.Fields.Any(f => f.Name == c.Name) || new[] { "tabla", "calculo", "orden", "decimales" }.Contains(c.Name, StringComparer.OrdinalIgnoreCase)).ToArray() : snapshot.Fields.ToArray();
        using var writeTransaction = engine.BeginWriteTransaction(snapshot.TableName);
        using var cmd = writeTransaction.CreateCommand(cancellation);
        // Reads through the transaction's command, so the check below sees the table as this
        // transaction sees it.
        DataTable readback(string sql) { cmd.Parameters.Clear(); cmd.CommandText = sql; using var r = cmd.ExecuteReader(); var table = new DataTable(); table.Load(r); return table; }
        // Adds a typed parameter to the shared command and returns the placeholder the engine
        // expects.
        string param(string name, object? value, DbColumnInfo col) { cmd.Parameters.Add(engine.CreateFieldParameter(name, col, value)); return engine.ParameterPlaceholder(name); }
        // Compares the table with Original a second time, now inside the write transaction, just
        // before any row is written.
        if (!Same(snapshot.Original, readback("SELECT * FROM " + engine.EscapeIdentifier(snapshot.TableName) + " ORDER BY " + engine.EscapeIdentifier(snapshot.Key)), snapshot.Key)) { throw new ArgumentException("Changed"); }
        var keyColumn = snapshot.Fields.Single(c => c.Name == snapshot.Key);
        // Deleted keys are processed before updates and inserts.
        foreach (var id in old.Keys.Where(k => !current.ContainsKey(k)))
        {
            cancellation.ThrowIfCancellationRequested();
            foreach (var reference in snapshot.References)
            {
                // The id is converted to the referencing column's type; any matching row blocks
                // the delete as "Referenced".
                cmd.Parameters.Clear(); cmd.CommandText = "SELECT COUNT(*) FROM " + engine.EscapeIdentifier(reference.Table) + " WHERE " + engine.EscapeIdentifier(reference.Column.Name) + "=" + param("@id", Convert.ChangeType(id, reference.Column.DataType, CultureInfo.InvariantCulture), reference.Column);
                using var r = cmd.ExecuteReader(); if (r.Read() && Convert.ToInt64(r[0]) > 0) { throw new ArgumentException("Referenced"); }
            }
            // A deleted element whose "elemento N" column still holds values is also blocked.
            foreach (var pair in snapshot.SampleColumns.Where(c => c.Column.Name.Equals("elemento " + id.ToString(CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)))
            {
                cmd.Parameters.Clear(); cmd.CommandText = "SELECT COUNT(*) FROM " + engine.EscapeIdentifier(pair.Table) + " WHERE " + engine.EscapeIdentifier(pair.Column.Name) + " IS NOT NULL";
                using var r = cmd.ExecuteReader(); if (r.Read() && Convert.ToInt64(r[0]) > 0) { throw new ArgumentException("Referenced"); }
            }
            // Profile rows for the id are deleted before the catalog row that they follow.
            foreach (var profile in snapshot.Profiles)
            {
                var profileKey = profile.Columns.Single(c => c.Name.Equals(snapshot.Key, StringComparison.OrdinalIgnoreCase));
                cmd.Parameters.Clear(); cmd.CommandText = "DELETE FROM " + engine.EscapeIdentifier(profile.Table) + " WHERE " + engine.EscapeIdentifier(profileKey.Name) + "=" + param("@id", Convert.ChangeType(id, profileKey.DataType, CultureInfo.InvariantCulture), profileKey);
                cmd.ExecuteNonQuery();
            }
            cmd.Parameters.Clear(); cmd.CommandText = "DELETE FROM " + engine.EscapeIdentifier(snapshot.TableName) + " WHERE " + engine.EscapeIdentifier(snapshot.Key) + "=" + param("@id", old[id][snapshot.Key], keyColumn);
            // Exactly one row must be deleted; any other count means the table changed.
            if (cmd.ExecuteNonQuery() != 1) { throw new ArgumentException("Changed"); }
        }
        foreach (var pair in current)
        {
            cancellation.ThrowIfCancellationRequested();
            // Kept rows that compare equal are not written again.
            if (old.ContainsKey(pair.Key) && EqualRow(pair.Value, old[pair.Key])) { continue; }
            cmd.Parameters.Clear();
            var fields = old.ContainsKey(pair.Key) ? editable : insertFields;
            // New elements get defaults for the extra columns: "decimales" 2, "orden" the Draft
            // row count (5 rows give 5), and 1 for the rest.
            if (!old.ContainsKey(pair.Key) && snapshot.Kind == SondeoCatalogKind.Elements) { foreach (var field in fields.Where(c => !snapshot.Fields.Any(existing => existing.Name == c.Name))) { pair.Value[field.Name] = Convert.ChangeType(field.Name.Equals("decimales", StringComparison.OrdinalIgnoreCase) ? 2 : field.Name.Equals("orden", StringComparison.OrdinalIgnoreCase) ? current.Count : 1, field.DataType); } }
            var placeholders = fields.Select((c, i) => param("@v" + i, pair.Value.IsNull(c.Name) ? null : pair.Value[c.Name], c)).ToArray();
            if (old.ContainsKey(pair.Key))
            {
                // The WHERE clause uses the original key value, so the row is found by the key it
                // had when loaded.
                cmd.CommandText = "UPDATE " + engine.EscapeIdentifier(snapshot.TableName) + " SET " + string.Join(",", fields.Select((f, i) => engine.EscapeIdentifier(f.Name) + "=" + placeholders[i])) + " WHERE " + engine.EscapeIdentifier(snapshot.Key) + "=" + param("@id", old[pair.Key][snapshot.Key], keyColumn);
            }
            else
            {
                // On PostgreSQL, OVERRIDING SYSTEM VALUE lets the explicit key be written to an
                // identity column.
                cmd.CommandText = "INSERT INTO " + engine.EscapeIdentifier(snapshot.TableName) + " (" + string.Join(",", fields.Select(f => engine.EscapeIdentifier(f.Name))) + ") " + (type == BlockDatabaseType.PostgreSql ? "OVERRIDING SYSTEM VALUE " : "") + "VALUES (" + string.Join(",", placeholders) + ")";
            }
            if (cmd.ExecuteNonQuery() != 1) { throw new ArgumentException("Changed"); }
            // Each new catalog row is copied into every profile table, using the key and the
            // profile columns that match the written fields, converted to the profile column
            // types.
            if (!old.ContainsKey(pair.Key)) { foreach (var profile in snapshot.Profiles) { var columns = profile.Columns.Where(c => c.Name.Equals(snapshot.Key, StringComparison.OrdinalIgnoreCase) || fields.Any(f => f.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase))).ToArray(); cmd.Parameters.Clear(); var values = columns.Select((c, i) => param("@p" + i, pair.Value.IsNull(c.Name) ? null : Convert.ChangeType(pair.Value[c.Name], c.DataType, CultureInfo.InvariantCulture), c)).ToArray(); cmd.CommandText = "INSERT INTO " + engine.EscapeIdentifier(profile.Table) + " (" + string.Join(",", columns.Select(c => engine.EscapeIdentifier(c.Name))) + ") " + (type == BlockDatabaseType.PostgreSql ? "OVERRIDING SYSTEM VALUE " : "") + "VALUES (" + string.Join(",", values) + ")"; if (cmd.ExecuteNonQuery() != 1) { throw new ArgumentException("Changed"); } } }
        }
        // After new keys were inserted explicitly, the serial sequence is moved to at least the
        // highest key so values it generates later do not repeat existing ones.
        if (type == BlockDatabaseType.PostgreSql && keyColumn.IsAutoIncrement && current.Keys.Any(k => !old.ContainsKey(k)))
        {
            cmd.Parameters.Clear(); cmd.Parameters.Add(engine.CreateParameter("@table", engine.EscapeIdentifier(snapshot.TableName))); cmd.Parameters.Add(engine.CreateParameter("@column", snapshot.Key));
            cmd.CommandText = "SELECT setval(pg_get_serial_sequence(@table,@column),GREATEST((SELECT MAX(" + engine.EscapeIdentifier(snapshot.Key) + ") FROM " + engine.EscapeIdentifier(snapshot.TableName) + "),nextval(pg_get_serial_sequence(@table,@column))),true)";
            using var reader = cmd.ExecuteReader(); while (reader.Read()) { }
        }
        // Cancellation is checked one last time, so a cancelled save never reaches Commit.
        cancellation.ThrowIfCancellationRequested();
        writeTransaction.Commit();
        // Returns the change count worked out before the writes.
        return changes;
    }
}
