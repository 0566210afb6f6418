/*
 * Discovers, validates and creates paired table sets for sondeo data: a data table (muestras or
 * muemue… for samples, litologia or litlit… for lithology) plus a catalog table whose name is
 * derived from it. CatalogFor is the one name mapping that selection, listing, validation and
 * creation all share. List scans the engine's table names and marks a set ready only when both
 * tables carry the required columns. ValidateSelection and Create accept only ready sets from that
 * list. Create copies a template set's schema, and optionally its catalog rows, into new tables,
 * mapping column types per database through SqlType.
 */
using RMFreeCore.Common;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;
using System.Text.RegularExpressions;

namespace RMFreeCore.Data.Factory;

public static class SondeoTableSetService
{
    /// <summary>
    /// A connection is loaded only for server deposits; for any other deposit Connection stays
    /// null.
    /// </summary>
    public static SondeoDataSourceContext Context(DepositInfo deposit) => new()
    {
        Deposit = deposit,
        Connection = deposit.IsServer ? ConnectionsXmlReader.LoadConnectionByCodigo(RecMinPaths.AppDataPath, deposit.IdConnection) : null
    };
    /// <summary>
    /// Maps a data table name to its catalog table name by swapping the prefix and keeping the
    /// suffix. For example, "muemueNorte" gives "eleeleNorte" and "litlitNorte" gives
    /// "idlidlNorte". A blank name or the root name gives the default catalog, "elementos" or
    /// "idlitologia".
    /// </summary>
    public static string CatalogFor(string dataTable, SondeoTableSetKind kind)
    {
        var root = kind == SondeoTableSetKind.Samples ? "muestras" : "litologia";
        var prefix = kind == SondeoTableSetKind.Samples ? "muemue" : "litlit";
        var expected = kind == SondeoTableSetKind.Samples ? "elementos" : "idlitologia";
        if (string.IsNullOrWhiteSpace(dataTable) || dataTable.Equals(root, StringComparison.OrdinalIgnoreCase)) return expected;
        // A name that is only the prefix, or that has a different prefix, is rejected, so every
        // suffix used later is non-empty.
        if (!dataTable.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) || dataTable.Length == prefix.Length) throw new ArgumentException("InvalidSet");
        return (kind == SondeoTableSetKind.Samples ? "eleele" : "idlidl") + dataTable[prefix.Length..];
    }

    /// <summary>
    /// Returns a changed copy and leaves the source context as it was. Blank selections fall back
    /// to the root tables, and catalog names are always recomputed, so an invalid table name throws
    /// here through CatalogFor.
    /// </summary>
    public static SondeoDataSourceContext Select(SondeoDataSourceContext source, string? samples, string? geology)
    {
        var output = source.Clone();
        output.AssaysTable = string.IsNullOrWhiteSpace(samples) ? "muestras" : samples;
        output.AssayFieldsTable = CatalogFor(output.AssaysTable, SondeoTableSetKind.Samples);
        output.LithologyTable = string.IsNullOrWhiteSpace(geology) ? "litologia" : geology;
        output.LithologyLegendTable = CatalogFor(output.LithologyTable, SondeoTableSetKind.Lithology);
        return output;
    }

    public static List<SondeoTableSet> List(SondeoDataSourceContext source)
    {
        // The engine lives only for this one listing call and is disposed when the method returns.
        using var engine = SondeoInformationService.CreateEngine(source);
        return List(engine);
    }

    public static List<SondeoTableSet> List(IDatabaseEngine engine)
    {
        var names = engine.ListTableNames();
        var output = new List<SondeoTableSet>();
        // Only samples and lithology have data tables of their own (muestras/muemue*, litologia/litlit*).
        foreach (var kind in new[] { SondeoTableSetKind.Samples, SondeoTableSetKind.Lithology })
        {
            var root = kind == SondeoTableSetKind.Samples ? "muestras" : "litologia";
            var prefix = kind == SondeoTableSetKind.Samples ? "muemue" : "litlit";
            // Because && binds tighter than ||, this matches the root name, or a prefixed name
            // that is longer than the prefix.
            foreach (var data in names.Where(n => n.Equals(root, StringComparison.OrdinalIgnoreCase) || n.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) && n.Length > prefix.Length))
            {
                var expected = CatalogFor(data, kind);
                // The real table name is used when one matches regardless of case. Otherwise the
                // expected name is kept, which then fails the Contains check below and leaves the
                // set not ready.
                var catalog = names.FirstOrDefault(n => n.Equals(expected, StringComparison.OrdinalIgnoreCase)) ?? expected;
                var fields = engine.GetTableSchema(data);
                var required = kind == SondeoTableSetKind.Samples ? new[] { "idsondeo", "desde", "hasta" } : new[] { "idsondeo", "desde", "hasta", "idlito" };
                var ready = required.All(n => fields.Any(c => c.Name.Equals(n, StringComparison.OrdinalIgnoreCase))) && names.Contains(catalog, StringComparer.OrdinalIgnoreCase);
                if (ready)
                {
                    // The catalog schema is read only when the data table already qualifies, which
                    // saves a schema query for broken sets.
                    var defs = engine.GetTableSchema(catalog);
                    ready = (kind == SondeoTableSetKind.Samples ? new[] { "elemento", "nombre" } : new[] { "idlito", "nombre corto", "color" }).All(n => defs.Any(c => c.Name.Equals(n, StringComparison.OrdinalIgnoreCase)));
                }
                // The set name is the root name for the default set and the bare suffix for the
                // others. A set that is not ready is still listed, with the reason
                // "IncompleteSet".
                output.Add(new(kind, data.Equals(root, StringComparison.OrdinalIgnoreCase) ? root : data[prefix.Length..], data, catalog, ready, ready ? "" : "IncompleteSet"));
            }
        }
        // Sets are ordered by the Kind enum's value, then with the root set of each kind first,
        // then by name.
        return output.OrderBy(s => s.Kind).ThenBy(s => s.DataTable.Equals(s.Kind == SondeoTableSetKind.Samples ? "muestras" : "litologia", StringComparison.OrdinalIgnoreCase) ? 0 : 1).ThenBy(s => s.Name, StringComparer.CurrentCultureIgnoreCase).ToList();
    }
    /// <summary>
    /// Throws IncompleteSet unless both chosen data tables are ready sets in this database. Throws
    /// InvalidSet when a stored catalog name differs from the one derived from its data table, with
    /// blank catalogs taken as the defaults.
    /// </summary>
    public static void ValidateSelection(IDatabaseEngine engine, SondeoDataSourceContext source)
    {
        var sets = List(engine);
        foreach (var (kind, data) in new[] { (SondeoTableSetKind.Samples, source.AssaysTable), (SondeoTableSetKind.Lithology, source.LithologyTable) })
        {
            var name = string.IsNullOrWhiteSpace(data) ? kind == SondeoTableSetKind.Samples ? "muestras" : "litologia" : data;
            if (!sets.Any(s => s.Kind == kind && s.DataTable.Equals(name, StringComparison.OrdinalIgnoreCase) && s.Ready)) throw new ArgumentException("IncompleteSet");
        }
        if (!CatalogFor(source.AssaysTable, SondeoTableSetKind.Samples).Equals(string.IsNullOrWhiteSpace(source.AssayFieldsTable) ? "elementos" : source.AssayFieldsTable, StringComparison.OrdinalIgnoreCase) ||
            !CatalogFor(source.LithologyTable, SondeoTableSetKind.Lithology).Equals(string.IsNullOrWhiteSpace(source.LithologyLegendTable) ? "idlitologia" : source.LithologyLegendTable, StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("InvalidSet");
    }
    /// <summary>
    /// Uses longest-prefix matching. With catalogs "eleeleA" and "eleeleAB", the name "eleeleAB1"
    /// starts with both but belongs only to "eleeleAB", so a check against "eleeleA" returns false.
    /// </summary>
    public static bool ProfileBelongsTo(string name, string catalog, IEnumerable<string> catalogs) => name.StartsWith(catalog, StringComparison.OrdinalIgnoreCase) && catalogs.Where(c => name.StartsWith(c, StringComparison.OrdinalIgnoreCase)).OrderByDescending(c => c.Length).FirstOrDefault()?.Equals(catalog, StringComparison.OrdinalIgnoreCase) == true;
    public static SondeoTableSet Create(SondeoDataSourceContext source, SondeoTableSetKind kind, string name, string template, bool copyCatalog = true, CancellationToken token = default)
    {
        using var engine = SondeoInformationService.CreateEngine(source);
        return Create(engine, source.Deposit.TipoBd, kind, name, template, copyCatalog, token);
    }
    /// <summary>
    /// Returns the column type for a CREATE TABLE in the target dialect: MDB and MDBFREE use legacy
    /// type names, PostgreSql its own, and every other type the remaining branch. Unsupported CLR
    /// types throw.
    /// </summary>
    public static string SqlType(DbColumnInfo c, BlockDatabaseType type, bool identity = true)
    {
        var legacy = type is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;
        var pgsql = type == BlockDatabaseType.PostgreSql;
        if (identity && c.IsAutoIncrement) return legacy ? "COUNTER" : pgsql ? "INTEGER GENERATED BY DEFAULT AS IDENTITY" : "INTEGER AUTO_INCREMENT";
        var t = c.DataType;
        if (t == typeof(bool)) return legacy ? "YESNO" : "BOOLEAN";
        if (t == typeof(byte) || t == typeof(short)) return legacy ? "SMALLINT" : "SMALLINT";
        if (t == typeof(int)) return legacy ? "LONG" : "INTEGER";
        if (t == typeof(long)) return legacy ? "DECIMAL(19,0)" : "BIGINT";
        if (t == typeof(float)) return legacy ? "SINGLE" : "REAL";
        if (t == typeof(double)) return pgsql ? "DOUBLE PRECISION" : "DOUBLE";
        // Precision defaults to 28 and is kept within 1..28, and scale defaults to 8 and is kept
        // within 0..precision. For example, a null precision and scale give DECIMAL(28,8), and
        // precision 40 with scale 50 gives DECIMAL(28,28).
        if (t == typeof(decimal)) { var p = Math.Clamp(c.NumericPrecision ?? 28, 1, 28); return $"DECIMAL({p},{Math.Clamp(c.NumericScale ?? 8, 0, p)})"; }
        if (t == typeof(DateTime)) return legacy ? "DATETIME" : pgsql ? "TIMESTAMP" : "DATETIME";
        // Lengths from 1 to 4000, or 255 when unknown, become bounded text, with legacy lengths
        // capped at 255, so 1000 becomes TEXT(255). A length of zero, a negative length or one
        // over 4000 becomes an unbounded type.
        if (t == typeof(string)) { var n = c.MaxLength ?? 255; return n is > 0 and <= 4000 ? legacy ? $"TEXT({Math.Min(n, 255)})" : $"VARCHAR({n})" : legacy ? "MEMO" : pgsql ? "TEXT" : "LONGTEXT"; }
        if (t == typeof(byte[])) return legacy ? "LONGBINARY" : pgsql ? "BYTEA" : "LONGBLOB";
        throw new ArgumentException("UnsupportedSetField");
    }

    public static SondeoTableSet Create(IDatabaseEngine engine, BlockDatabaseType type, SondeoTableSetKind kind, string name, string template, bool copyCatalog = true, CancellationToken token = default)
    {
        // The trimmed name is normalized to Unicode form C before the checks, so the 48-byte UTF-8
        // limit applies to the stored form.
        name = name.Trim().Normalize();
        if (!Regex.IsMatch(name, @"^[\p{L}\p{N} _-]+$") || System.Text.Encoding.UTF8.GetByteCount(name) > 48) throw new ArgumentException("InvalidSetName");
        // The template must be an existing ready set of the same kind, found by its data table
        // name.
        var source = List(engine).SingleOrDefault(s => s.Kind == kind && s.DataTable.Equals(template, StringComparison.OrdinalIgnoreCase) && s.Ready) ?? throw new ArgumentException("IncompleteSet");
        var data = (kind == SondeoTableSetKind.Samples ? "muemue" : "litlit") + name;
        var catalog = CatalogFor(data, kind);
        var names = engine.ListTableNames();
        if (names.Contains(data, StringComparer.OrdinalIgnoreCase) || names.Contains(catalog, StringComparer.OrdinalIgnoreCase)) throw new ArgumentException("SetExists");
        // When the catalog is not copied, sample columns named like "elemento 3" are dropped from
        // the new data table.
        var fields = engine.GetTableSchema(source.DataTable).Where(c => copyCatalog || kind != SondeoTableSetKind.Samples || !Regex.IsMatch(c.Name, @"^elemento\s+\d+$", RegexOptions.IgnoreCase)).ToList();
        // Adds an auto-increment "id" when the template has neither, so make always finds a
        // primary key for the data table.
        if (!fields.Any(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase) || c.IsAutoIncrement)) fields.Insert(0, new DbColumnInfo { Name = "id", DataType = typeof(int), IsAutoIncrement = true });
        var schema = engine.GetTableSchema(source.CatalogTable);
        var rows = copyCatalog ? engine.ExecuteQuery("SELECT * FROM " + engine.EscapeIdentifier(source.CatalogTable)) : new System.Data.DataTable();
        // Every column type is checked before any DDL runs, so an unsupported field throws before
        // anything is created.
        foreach (var c in fields.Concat(schema)) SqlType(c, type);
        token.ThrowIfCancellationRequested();
        var maria = type is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb;
        var stamp = Guid.NewGuid().ToString("N")[..16];
        // On MySql and MariaDb the tables are built under staging names and renamed to the final
        // names only after the rows are committed. The schema steps there run outside the
        // transaction.
        var sample = maria ? "rmx_stage_" + stamp + "_d" : data;
        var catTarget = maria ? "rmx_stage_" + stamp + "_c" : catalog;
        var created = new List<string>();
        DatabaseWriteTransaction? tx = null;
        DatabaseWriteCommand? cmd = null;
        try
        {
            // For the other databases one transaction covers the DDL and the inserts. It is begun
            // on the template data table.
            if (!maria) { tx = engine.BeginWriteTransaction(source.DataTable); cmd = tx.CreateCommand(token); }
            string v(string n) => engine.EscapeIdentifier(n);
            // Checks for cancellation before each statement and sends it through the transaction
            // command when one exists, clearing any leftover parameters first.
            void execute(string sql) { token.ThrowIfCancellationRequested(); if (cmd is null) engine.ExecuteNonQuery(sql); else { cmd.Parameters.Clear(); cmd.CommandText = sql; cmd.ExecuteNonQuery(); } }
            void make(string table, List<DbColumnInfo> schema, string key)
            {
                // The primary key is the first auto-increment column, or else the named key
                // column. The data table always has one because of the id step above.
                var identity = schema.FirstOrDefault(c => c.IsAutoIncrement)?.Name ?? schema.FirstOrDefault(c => c.Name.Equals(key, StringComparison.OrdinalIgnoreCase))?.Name ?? "";
                if (identity.Length == 0) throw new ArgumentException("InvalidSchema");
                execute("CREATE TABLE " + v(table) + " (" + string.Join(",", schema.Select(c => v(c.Name) + " " + SqlType(c, type) + (c.IsAutoIncrement ? "" : c.IsNullable ? " NULL" : " NOT NULL"))) + ",PRIMARY KEY (" + v(identity) + "))" + (maria ? " ENGINE=InnoDB" : ""));
                // Records each created table so the MySql and MariaDB error path can drop the
                // staging tables.
                created.Add(table);
            }
            make(sample, fields, "id"); make(catTarget, schema, kind == SondeoTableSetKind.Samples ? "elemento" : "idlito");
            // Indexes each sondeo and interval column present in the data table, using the
            // column's actual casing. The stamp keeps the index names unique.
            foreach (var col in new[] { "idsondeo", "desde", "hasta", "idlito" }.Where(n => fields.Any(c => c.Name.Equals(n, StringComparison.OrdinalIgnoreCase)))) execute("CREATE INDEX " + v("rmx_" + stamp + "_" + col) + " ON " + v(sample) + " (" + v(fields.First(c => c.Name.Equals(col, StringComparison.OrdinalIgnoreCase)).Name) + ")");
            var key = kind == SondeoTableSetKind.Samples ? "elemento" : "idlito";
            // When an auto-increment column other than the key is the primary key, a unique index
            // still keeps the catalog key column unique.
            if (schema.Any(c => c.IsAutoIncrement && !c.Name.Equals(key, StringComparison.OrdinalIgnoreCase))) execute("CREATE UNIQUE INDEX " + v("rmx_" + stamp + "_key") + " ON " + v(catTarget) + " (" + v(schema.First(c => c.Name.Equals(key, StringComparison.OrdinalIgnoreCase)).Name) + ")");
            if (maria) { tx = engine.BeginWriteTransaction(catTarget); cmd = tx.CreateCommand(token); }
            foreach (System.Data.DataRow row in rows.Rows)
            {
                token.ThrowIfCancellationRequested();
                cmd!.Parameters.Clear();
                // Binds one parameter per catalog column and uses the engine's placeholder syntax.
                var ps = schema.Select((c, i) => { var p = "@p" + i; cmd.Parameters.Add(engine.CreateFieldParameter(p, c, row[c.Name])); return engine.ParameterPlaceholder(p); }).ToArray();
                cmd.CommandText = "INSERT INTO " + v(catTarget) + " (" + string.Join(",", schema.Select(c => v(c.Name))) + ") " + (type == BlockDatabaseType.PostgreSql && schema.Any(c => c.IsAutoIncrement) ? "OVERRIDING SYSTEM VALUE " : "") + "VALUES (" + string.Join(",", ps) + ")";
                cmd.ExecuteNonQuery();
            }
            // Moves each PostgreSQL identity sequence past the copied ids. For example, with a
            // copied maximum of 12 and a fresh sequence, GREATEST(12, 1) sets it to 12, so the
            // next generated id is 13.
            if (type == BlockDatabaseType.PostgreSql) foreach (var c in schema.Where(c => c.IsAutoIncrement)) { cmd!.Parameters.Clear(); cmd.Parameters.Add(engine.CreateParameter("@t", v(catTarget))); cmd.Parameters.Add(engine.CreateParameter("@c", c.Name)); cmd.CommandText = "SELECT setval(pg_get_serial_sequence(@t,@c),GREATEST(COALESCE((SELECT MAX(" + v(c.Name) + ") FROM " + v(catTarget) + "),0),nextval(pg_get_serial_sequence(@t,@c))),true)"; using var reader = cmd.ExecuteReader(); while (reader.Read()) { } }
            token.ThrowIfCancellationRequested();
            // Setting cmd and tx to null after disposing them keeps the catch and finally blocks
            // from disposing them a second time.
            tx!.Commit(); cmd!.Dispose(); cmd = null; tx.Dispose(); tx = null;
            // Both tables are renamed in one statement. Clearing the list then keeps the renamed
            // tables from being dropped.
            if (maria) { token.ThrowIfCancellationRequested(); engine.ExecuteNonQuery("RENAME TABLE " + v(sample) + " TO " + v(data) + ", " + v(catTarget) + " TO " + v(catalog)); created.Clear(); }
            return new(kind, name, data, catalog, true, "");
        }
        catch
        {
            cmd?.Dispose(); cmd = null; tx?.Dispose(); tx = null;
            // Only staging tables are dropped, catalog first, and drop errors are ignored so the
            // original exception is rethrown. On the other databases no table is dropped here;
            // only the transaction is disposed.
            if (maria) foreach (var table in created.AsEnumerable().Reverse()) { try { engine.ExecuteNonQuery("DROP TABLE " + engine.EscapeIdentifier(table)); } catch { } }
            throw;
        }
        finally { cmd?.Dispose(); tx?.Dispose(); }
    }
}
