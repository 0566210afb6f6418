/*
 * Changes or drops a block table and its catalog row, and builds an empty copy under a new table
 * name, for PostgreSQL, MySQL-family and Access (MDB/MDBFREE) databases. Every change first
 * re-reads the table into a snapshot and refuses to go on if the schema fingerprint or row count
 * differs from the snapshot the plan was built from. ApplyCore locks the table and its catalog,
 * checks that existing data fits any new types, runs the generated DDL and rewrites the catalog
 * metadata. It then reads the table again to verify the result. Access work runs on an STA thread
 * against a shadow copy of the database file, which replaces the original only after the whole
 * operation succeeds.
 */
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Globalization;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Factory;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;
public sealed class BlockTableManager
{
    /// <summary>
    /// Validates first, so an invalid plan throws before any connection or file copy is made.
    /// </summary>
    public void Apply(BlockTablePlan plan, CancellationToken token = default)
    {
        BlockTableDefinition.Validate(plan, plan.Original.Source.TipoDb, false);
        // For Access, ApplyCore receives a DbBlkInfo pointing at the shadow copy, so a failure
        // leaves the original file untouched.
        if (Access(plan.Original.Source.TipoDb)) OnSta(() => AccessCopy(plan.Original.Source, shadow => ApplyCore(plan, shadow, false, token), token));
        else ApplyCore(plan, plan.Original.Source, false, token);
    }
    /// <summary>
    /// Builds its plan from the snapshot itself, metadata and fields unchanged, and passes
    /// deleting=true so that ApplyCore drops the table instead of altering it.
    /// </summary>
    public void Delete(BlockTableSnapshot original, CancellationToken token = default)
    {
        if (Access(original.Source.TipoDb)) OnSta(() => AccessCopy(original.Source, shadow => ApplyCore(new BlockTablePlan(original, original.Metadata, BlockTableDefinition.Fields(original), true), shadow, true, token), token));
        else ApplyCore(new BlockTablePlan(original, original.Metadata, BlockTableDefinition.Fields(original), true), original.Source, true, token);
    }

    /// <summary>
    /// Runs one change against a single engine. PostgreSQL gets a real transaction. MySQL-family
    /// gets table locks only, because its DDL commits implicitly. Access gets neither, because it
    /// already works on a disposable shadow copy.
    /// </summary>
    private static void ApplyCore(BlockTablePlan plan, DbBlkInfo info, bool deleting, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        using var engine = (DatabaseEngineBase)DatabaseEngineFactory.Create(info);
        var table = engine.EscapeIdentifier(info.NombreTablaBlks);
        // destructive marks that non-transactional DDL has already run, so a later failure on
        // MySQL-family cannot be undone by rollback.
        bool pg = Pg(info.TipoDb), firebird = Access(info.TipoDb), locked = false, transaction = false, destructive = false;
        try
        {
            // ACCESS EXCLUSIVE blocks every other reader and writer of the block table until
            // COMMIT or ROLLBACK, and ROW EXCLUSIVE keeps concurrent lock-taking changes off the
            // catalog while the metadata row is rewritten.
            if (pg)
            {
                engine.ExecuteNonQuery("BEGIN");
                transaction = true;
                engine.ExecuteNonQuery("LOCK TABLE " + table + " IN ACCESS EXCLUSIVE MODE");
                engine.ExecuteNonQuery("LOCK TABLE " + engine.EscapeIdentifier(Catalog(info)) + " IN ROW EXCLUSIVE MODE");
            }
            else if (!firebird)
            {
                // STRICT_ALL_TABLES is appended to the existing session mode, so a MODIFY COLUMN
                // that would truncate or coerce values fails instead of silently altering data.
                engine.ExecuteNonQuery("SET SESSION sql_mode=CONCAT_WS(',',@@SESSION.sql_mode,'STRICT_ALL_TABLES')");
                // Both tables are locked in one statement, because under LOCK TABLES any table not
                // named here cannot be used in this session.
                engine.ExecuteNonQuery("LOCK TABLES " + table + " WRITE," + engine.EscapeIdentifier(Catalog(info)) + " WRITE");
                locked = true;
            }
            // The fresh read runs under the locks, so the comparison with the plan's original
            // snapshot cannot be outdated by a concurrent writer before the DDL runs.
            var current = Read(engine, info, token);
            Current(plan.Original, current);
            if (deleting)
            {
                // On MySQL-family the locks are released right after the drop, because
                // DeleteCatalog also touches the SQL and description tables, which LOCK TABLES did
                // not include.
                token.ThrowIfCancellationRequested(); engine.ExecuteNonQuery("DROP TABLE " + table); destructive = true;
                if (locked) { engine.ExecuteNonQuery("UNLOCK TABLES"); locked = false; }
                DeleteCatalog(engine, info);
            }
            else
            {
                // Changing origin or size is refused once the table holds rows, because existing
                // blocks would no longer match the new geometry.
                if (current.Rows > 0 && BlockTableDefinition.GeometryChanged(current.Metadata, plan.Metadata)) throw new ArgumentException("TableHasRows");
                // Preflight reads every value of each retyped column before any DDL runs, so a
                // conversion failure throws while nothing has changed yet.
                Preflight(engine, plan, token);
                var statements = Alterations(engine, plan);
                token.ThrowIfCancellationRequested();
                // MySQL-family gets every alteration in one ALTER TABLE, so a single statement
                // either applies all changes or none. The other engines run statements one by one.
                if (!pg && !firebird && statements.Count > 0) { engine.ExecuteNonQuery("ALTER TABLE " + table + " " + string.Join(",", statements)); destructive = true; }
                else foreach (var statement in statements)
                {
                    token.ThrowIfCancellationRequested();
                    // Alterations emits MySQL-style index clauses. For PostgreSQL, DROP INDEX is
                    // already complete, while Access needs "ON table". "ADD INDEX name (col)"
                    // becomes "CREATE INDEX name ON table (col)" by splitting at the first " (".
                    if (statement.StartsWith("DROP INDEX ", StringComparison.Ordinal)) engine.ExecuteNonQuery(pg ? statement : statement + " ON " + table);
                    else if (statement.StartsWith("ADD INDEX ", StringComparison.Ordinal)) { var body = statement[10..]; var columns = body.IndexOf(" (", StringComparison.Ordinal); engine.ExecuteNonQuery("CREATE INDEX " + body[..columns] + " ON " + table + body[columns..]); }
                    else engine.ExecuteNonQuery("ALTER TABLE " + table + " " + statement);
                }
                // The catalog update runs after the DDL, inside the same PostgreSQL transaction.
                // On MySQL-family it runs after the schema change has already been committed.
                WriteMetadata(engine, info, plan.Metadata);
                var after = Read(engine, info, token);
                // Verification re-reads the table and requires the same row count, plus geometry
                // and the weight, lithology and volume-factor field names exactly as planned. Any
                // mismatch throws, which rolls back on PostgreSQL.
                if (after.Rows != current.Rows || BlockTableDefinition.GeometryChanged(after.Metadata, plan.Metadata) || after.Metadata.FieldWeight != plan.Metadata.FieldWeight || after.Metadata.FieldLithology != plan.Metadata.FieldLithology || after.Metadata.FieldFactorVolume != plan.Metadata.FieldFactorVolume) throw new ArgumentException("TableVerifyFailed");
            }
            if (pg) { token.ThrowIfCancellationRequested(); engine.ExecuteNonQuery("COMMIT"); transaction = false; }
        }
        catch (Exception original)
        {
            // If rollback itself fails, both exceptions are reported together, because it is then
            // unknown whether the transaction was applied.
            if (transaction) { try { engine.ExecuteNonQuery("ROLLBACK"); } catch (Exception rollback) { throw new AggregateException("TableUnknownOutcome", original, rollback); } transaction = false; }
            // On MySQL-family the DDL has already taken effect. The caller is told that the
            // catalog may not match the table, and Data["TableDeleted"] says whether it was a drop
            // or an alter.
            if (destructive && !pg && !firebird) throw new InvalidOperationException("TableMetadataPending", original) { Data = { ["TableDeleted"] = deleting } };
            throw;
        }
        finally { if (locked) { try { engine.ExecuteNonQuery("UNLOCK TABLES"); } catch { } } }
    }

    /// <summary>
    /// Runs the action on a Windows STA thread, starting a dedicated background thread only when
    /// the caller is not already on one. Off Windows it simply runs inline.
    /// </summary>
    private static void OnSta(Action action)
    {
        if (!OperatingSystem.IsWindows() || Thread.CurrentThread.GetApartmentState() == ApartmentState.STA) { action(); return; }
        System.Runtime.ExceptionServices.ExceptionDispatchInfo? failure = null;
        // Join blocks until the worker ends. ExceptionDispatchInfo then rethrows any captured
        // exception on the calling thread with its original stack trace.
        var thread = new Thread(() => { try { action(); } catch (Exception ex) { failure = System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex); } }) { IsBackground = true }; thread.SetApartmentState(ApartmentState.STA); thread.Start(); thread.Join(); failure?.Throw();
    }
    internal static void AtomicAccess(DbBlkInfo source, Action<DbBlkInfo> action, CancellationToken token) => OnSta(() => AccessCopy(source, action, token));
    /// <summary>
    /// Copies the Access file to a uniquely named shadow file in the same directory, runs the
    /// operation on the shadow, then swaps it in with File.Replace. The original is kept as
    /// ".previous" until the swap succeeds.
    /// </summary>
    private static void AccessCopy(DbBlkInfo source, Action<DbBlkInfo> operation, CancellationToken token)
    {
        var opened = Path.GetFullPath(Path.Combine(source.Directorio, source.NombreDbBlks));
        var shadow = Path.Combine(Path.GetDirectoryName(opened)!, ".rm_schema_" + Guid.NewGuid().ToString("N") + Path.GetExtension(opened));
        var previous = shadow + ".previous";
        // Pooled OLE DB connections are released before the copy, after the operation and in
        // finally, so no pooled connection keeps the source or shadow file open.
        OleDbConnection.ReleaseObjectPool();
        bool replaced = false;
        try
        {
            // The source stays open until the end of the try block. FileShare.Read|Delete stops
            // other writers while still allowing File.Replace to rename it.
            using var input = new FileStream(opened, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Delete);
            using (var output = new FileStream(shadow, FileMode.CreateNew, FileAccess.Write, FileShare.None))
            {
                byte[] buffer = new byte[1024 * 1024]; int read;
                // Cancellation is checked after each 1 MiB chunk, and Flush(true) forces the copy
                // to disk before the engine opens it.
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0) { token.ThrowIfCancellationRequested(); output.Write(buffer, 0, read); }
                output.Flush(true);
            }
            // The operation gets a copy of the DbBlkInfo with only the directory and file name
            // redirected to the shadow.
            var work = BlockTableDefinition.Copy(source); work.Directorio = Path.GetDirectoryName(shadow)!; work.NombreDbBlks = Path.GetFileName(shadow);
            operation(work); OleDbConnection.ReleaseObjectPool(); token.ThrowIfCancellationRequested();
            // The last cancellation check comes just before the swap, and after File.Replace the
            // operation cannot be cancelled any more.
            File.Replace(shadow, opened, previous); replaced = true;
        }
        finally { OleDbConnection.ReleaseObjectPool(); if (File.Exists(shadow)) File.Delete(shadow); if (replaced && File.Exists(previous)) File.Delete(previous); }
    }
    /// <summary>
    /// Creates an empty table in the destination from the plan, after confirming that the source
    /// still matches the plan's snapshot.
    /// </summary>
    public BlockDatabaseConversionResult CloneEmpty(BlockTablePlan plan, DbBlkInfo destination, CancellationToken token = default)
    {
        // The table name is compared case-insensitively, so "Blocks" and "blocks" count as the
        // same name and are refused.
        if (destination.NombreTablaBlks.Equals(plan.Original.Source.NombreTablaBlks, StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("TableDifferentName");
        BlockTableDefinition.Validate(plan, destination.TipoDb, true);
        Current(plan.Original, Read(plan.Original.Source, token));
        BlockDatabaseConversionResult? result = null;
        // The lambda assigns result. On the STA path it is set before OnSta returns, because OnSta
        // joins its thread.
        if (Access(destination.TipoDb)) OnSta(() => result = BlockDatabaseConverter.CreateEmpty(plan, destination, token));
        else result = BlockDatabaseConverter.CreateEmpty(plan, destination, token);
        return result!;
    }
    internal static bool Access(BlockDatabaseType t) => t is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;
    internal static bool Pg(BlockDatabaseType t) => t == BlockDatabaseType.PostgreSql;
    /// <summary>
    /// MDBFREE databases use "indice" keyed by "id", and all other types use "_blks_index" keyed by
    /// "name_table".
    /// </summary>
    private static string Catalog(DbBlkInfo info) => info.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index";
    private static string CatalogKey(DbBlkInfo info) => info.TipoDb == BlockDatabaseType.MDBFREE ? "id" : "name_table";
    /// <summary>
    /// On MySql/MariaDb both sides are prefixed with BINARY, making the match case- and
    /// byte-sensitive. For example, "Blocks" will not match a row storing "blocks". The other
    /// engines use their default comparison.
    /// </summary>
    internal static string Match(IDatabaseEngine e, BlockDatabaseType type, string column, string parameter) => (type is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb ? "BINARY " : "") + e.EscapeIdentifier(column) + "=" + (type is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb ? "BINARY " : "") + e.ParameterPlaceholder(parameter);
    /// <summary>
    /// Returns every catalog row whose key equals the table name. Read requires exactly one.
    /// </summary>
    internal static DataTable MetadataRows(IDatabaseEngine engine, DbBlkInfo info) => engine.ExecuteQuery("SELECT * FROM " + engine.EscapeIdentifier(Catalog(info)) + " WHERE " + Match(engine, info.TipoDb, CatalogKey(info), "@table"), [engine.CreateParameter("@table", info.NombreTablaBlks)]);
    public BlockTableSnapshot Read(DbBlkInfo info, CancellationToken token = default)
    {
        token.ThrowIfCancellationRequested(); BlockTableSnapshot? result = null;
        // Each call opens its own engine and disposes it, on an STA thread for Access.
        if (Access(info.TipoDb)) OnSta(() => { using var engine = (DatabaseEngineBase)DatabaseEngineFactory.Create(info); result = Read(engine, info, token); });
        else { using var engine = (DatabaseEngineBase)DatabaseEngineFactory.Create(info); result = Read(engine, info, token); }
        return result!;
    }
    private static BlockTableSnapshot Read(DatabaseEngineBase e, DbBlkInfo info, CancellationToken token)
    {
        // Reading one of the catalog or helper tables as a block table is refused, with names
        // compared case-insensitively.
        if (new[] { "indice", "_blks_index", "_blks_sqls", "sql", "_descriptions" }.Contains(info.NombreTablaBlks, StringComparer.OrdinalIgnoreCase)) throw new ArgumentException("TableProtectedField");
        var catalog = MetadataRows(e, info);
        if (catalog.Rows.Count != 1) throw new ArgumentException("TableCatalogInvalid");
        var metadata = BlkTablesService.ReadMetadataRow(catalog.Rows[0], info.TipoDb == BlockDatabaseType.MDBFREE);
        // The native dictionary is filled by ReadIndexes as a side effect. It is empty for Access,
        // and holds per-column definition text for PostgreSQL and MySQL-family.
        var columns = ReadColumns(e, info).ToArray(); var native = new Dictionary<string, string>(StringComparer.Ordinal);
        var indexes = ReadIndexes(e, info, native); token.ThrowIfCancellationRequested();
        var rows = Convert.ToInt64(e.ExecuteScalar("SELECT COUNT(*) FROM " + e.EscapeIdentifier(info.NombreTablaBlks)));
        // The fingerprint is JSON over the column properties, the indexes, the metadata and the
        // native definitions sorted by ordinal key, so any change in these makes Current reject a
        // stale plan.
        string fingerprint = JsonSerializer.Serialize(new { schema = columns.Select(c => new { c.Name, Type = c.DataType.FullName, c.IsNullable, c.MaxLength, c.NumericPrecision, c.NumericScale, c.SqlTypeName, c.IsReadOnly, c.IsAutoIncrement }), indexes, metadata, native = native.OrderBy(p => p.Key, StringComparer.Ordinal) });
        return new(BlockTableDefinition.Copy(info), metadata, columns, indexes, rows, fingerprint, native);
    }
    private static List<DbColumnInfo> ReadColumns(DatabaseEngineBase e, DbBlkInfo info)
    {
        // For PostgreSQL, CLR types and type names come from an empty "LIMIT 0" result, and
        // nullability, key, identity and generated flags come from information_schema and
        // pg_index.
        if (!Pg(info.TipoDb)) return e.GetTableSchema(info.NombreTablaBlks);
        var types = new Dictionary<string, (Type Type, string Name)>(StringComparer.Ordinal);
        using (var reader = e.ExecuteReader("SELECT * FROM " + e.EscapeIdentifier(info.NombreTablaBlks) + " LIMIT 0"))
            for (int i = 0; i < reader.FieldCount; i++) types[reader.GetName(i)] = (reader.GetFieldType(i), reader.GetDataTypeName(i));
        // A column counts as auto-increment when it is an identity or its default starts with
        // "nextval(", and as read-only when is_generated is anything but NEVER.
        return e.ExecuteQuery("SELECT c.column_name,c.is_nullable,c.character_maximum_length,c.numeric_precision,c.numeric_scale,c.is_identity,c.is_generated,c.column_default, EXISTS(SELECT 1 FROM pg_index i JOIN pg_attribute a ON a.attrelid=i.indrelid AND a.attnum=ANY(i.indkey) WHERE i.indrelid=CAST(@quoted AS regclass) AND i.indisprimary AND a.attname=c.column_name) AS is_key FROM information_schema.columns c WHERE c.table_schema=current_schema() AND c.table_name=@table ORDER BY c.ordinal_position", [e.CreateParameter("@quoted", e.EscapeIdentifier(info.NombreTablaBlks)), e.CreateParameter("@table", info.NombreTablaBlks)]).Rows.Cast<DataRow>().Select(r => { string name = Convert.ToString(r["column_name"])!; var type = types[name]; return new DbColumnInfo { Name = name, DataType = type.Type, SqlTypeName = type.Name, IsNullable = Convert.ToString(r["is_nullable"]) == "YES", MaxLength = Nullable(r, "character_maximum_length"), NumericPrecision = Nullable(r, "numeric_precision"), NumericScale = Nullable(r, "numeric_scale"), IsKey = Convert.ToBoolean(r["is_key"]), IsReadOnly = Convert.ToString(r["is_generated"]) != "NEVER", IsAutoIncrement = Convert.ToString(r["is_identity"]) == "YES" || Convert.ToString(r["column_default"])!.StartsWith("nextval(", StringComparison.Ordinal) }; }).ToList();
    }
    private static BlockTableIndex[] ReadIndexes(DatabaseEngineBase e, DbBlkInfo info, Dictionary<string, string> native)
    {
        string table = info.NombreTablaBlks;
        if (Pg(info.TipoDb))
        {
            // Builds each column's PostgreSQL definition text. For example, an int column with
            // default nextval(...) and NOT NULL becomes "integer GENERATED BY DEFAULT AS IDENTITY
            // NOT NULL". A stored generated column becomes "... GENERATED ALWAYS AS (expr)
            // STORED".
            foreach (DataRow r in e.ExecuteQuery("SELECT a.attname,format_type(a.atttypid,a.atttypmod) AS typ,a.attnotnull,a.attidentity::text AS attidentity,a.attgenerated::text AS attgenerated,pg_get_expr(d.adbin,d.adrelid) AS def FROM pg_attribute a JOIN pg_class c ON c.oid=a.attrelid JOIN pg_namespace n ON n.oid=c.relnamespace LEFT JOIN pg_attrdef d ON d.adrelid=a.attrelid AND d.adnum=a.attnum WHERE n.nspname=current_schema() AND c.relname=@table AND a.attnum>0 AND NOT a.attisdropped ORDER BY a.attnum", [e.CreateParameter("@table", table)]).Rows)
            { string t = Convert.ToString(r["typ"])!, id = Convert.ToString(r["attidentity"])!, generated = Convert.ToString(r["attgenerated"])!, def = Convert.ToString(r["def"])!; if (id.Length > 0 || def.StartsWith("nextval(", StringComparison.Ordinal)) t += " GENERATED " + (id == "a" ? "ALWAYS" : "BY DEFAULT") + " AS IDENTITY"; else if (generated.Length > 0) t += " GENERATED ALWAYS AS (" + def + ") " + (generated == "v" ? "VIRTUAL" : "STORED"); else if (def.Length > 0) t += " DEFAULT " + def; if (Convert.ToBoolean(r["attnotnull"])) t += " NOT NULL"; native[Convert.ToString(r["attname"])!] = t; }
            var result = new List<BlockTableIndex>();
            // Key columns are aggregated with chr(31) as separator and split on U+001F. An index
            // is "simple" only when it is single-column, non-unique, non-primary, btree and has no
            // expression, predicate or included columns.
            foreach (DataRow r in e.ExecuteQuery("SELECT ci.relname AS name,i.indisunique AS unq,i.indisprimary AS pk,am.amname AS method,pg_get_indexdef(i.indexrelid) AS definition, i.indexprs IS NOT NULL OR i.indpred IS NOT NULL OR i.indnkeyatts<>i.indnatts AS special, COALESCE((SELECT string_agg(a.attname,chr(31) ORDER BY k.ord) FROM unnest(i.indkey) WITH ORDINALITY k(attnum,ord) JOIN pg_attribute a ON a.attrelid=i.indrelid AND a.attnum=k.attnum),'') AS fields FROM pg_index i JOIN pg_class c ON c.oid=i.indrelid JOIN pg_namespace n ON n.oid=c.relnamespace JOIN pg_class ci ON ci.oid=i.indexrelid JOIN pg_am am ON am.oid=ci.relam WHERE n.nspname=current_schema() AND c.relname=@table ORDER BY ci.relname", [e.CreateParameter("@table", table)]).Rows)
            { var cols = Convert.ToString(r["fields"])!.Split('\u001F', StringSplitOptions.RemoveEmptyEntries); bool u = Convert.ToBoolean(r["unq"]), pk = Convert.ToBoolean(r["pk"]), special = Convert.ToBoolean(r["special"]); result.Add(new(Convert.ToString(r["name"])!, cols, u, pk, !special && !u && !pk && cols.Length == 1 && Convert.ToString(r["method"]) == "btree", Convert.ToString(r["definition"])!, Convert.ToString(r["method"])!)); }
            return [.. result];
        }
        if (!Access(info.TipoDb))
        {
            // Keeps the CREATE TABLE lines that start with a backquoted name. For example,
            // "`grade` double DEFAULT NULL," gives native["grade"]="double DEFAULT NULL", and
            // doubled backquotes are unescaped. Key lines such as "PRIMARY KEY (...)" do not
            // match.
            foreach (string raw in Convert.ToString(e.ExecuteQuery("SHOW CREATE TABLE " + e.EscapeIdentifier(table)).Rows[0][1])!.Split('\n')) { var match = Regex.Match(raw.Trim(), "^`((?:``|[^`])+)` (.*?)(?:,)?$"); if (match.Success) native[match.Groups[1].Value.Replace("``", "`")] = match.Groups[2].Value.TrimEnd(','); }
            // SHOW INDEX rows are grouped per key and ordered by Seq_in_index. Simple means a
            // single non-unique BTREE column with no prefix length, and the definition text
            // includes prefix lengths and DESC.
            return e.ExecuteQuery("SHOW INDEX FROM " + e.EscapeIdentifier(table)).Rows.Cast<DataRow>().GroupBy(r => Convert.ToString(r["Key_name"])!).OrderBy(g => g.Key, StringComparer.Ordinal).Select(g => { var rows = g.OrderBy(r => Convert.ToInt32(r["Seq_in_index"])).ToArray(); bool unique = Convert.ToInt32(rows[0]["Non_unique"]) == 0, pk = g.Key == "PRIMARY"; var cols = rows.Where(r => r["Column_name"] is not DBNull).Select(r => Convert.ToString(r["Column_name"])!).ToArray(); bool simple = rows.Length == 1 && !unique && rows[0]["Sub_part"] is DBNull && Convert.ToString(rows[0]["Index_type"]) == "BTREE"; string definition = string.Join(",", rows.Select(r => e.EscapeIdentifier(Convert.ToString(r["Column_name"])!) + (r["Sub_part"] is DBNull ? "" : "(" + Convert.ToInt32(r["Sub_part"]).ToString() + ")") + (Convert.ToString(r["Collation"]) == "D" ? " DESC" : ""))); return new BlockTableIndex(g.Key, cols, unique, pk, simple, definition, Convert.ToString(rows[0]["Index_type"])!); }).ToArray();
        }
        // Access indexes come from the OLE DB "Indexes" schema filtered by table name. Definition
        // text is left empty, and the method is always reported as BTREE.
        return ((DbConnection)e.WriteConnection).GetSchema("Indexes").Rows.Cast<DataRow>().Where(r => string.Equals(Convert.ToString(r["TABLE_NAME"]), table, StringComparison.OrdinalIgnoreCase)).GroupBy(r => Convert.ToString(r["INDEX_NAME"])!).OrderBy(g => g.Key, StringComparer.Ordinal).Select(g => { var rows = g.OrderBy(r => Convert.ToInt32(r["ORDINAL_POSITION"])).ToArray(); bool pk = Convert.ToBoolean(rows[0]["PRIMARY_KEY"]), unique = Convert.ToBoolean(rows[0]["UNIQUE"]); var cols = rows.Select(r => Convert.ToString(r["COLUMN_NAME"])!).ToArray(); return new BlockTableIndex(g.Key, cols, unique, pk, cols.Length == 1 && !pk && !unique, "", "BTREE"); }).ToArray();
    }
    /// <summary>
    /// Optimistic concurrency check: any schema, metadata, index or row-count change since the
    /// snapshot was taken aborts with "TableChanged".
    /// </summary>
    private static void Current(BlockTableSnapshot original, BlockTableSnapshot current) { if (current.Fingerprint != original.Fingerprint || current.Rows != original.Rows) throw new ArgumentException("TableChanged"); }
    /// <summary>
    /// True when some field is deleted, new or retyped, or when its Indexed flag differs from
    /// whether a single-column index on it exists.
    /// </summary>
    private static bool HasDDL(BlockTablePlan p) => p.Fields.Any(f => f.Delete || f.OriginalName == null || f.Type != "Keep" || f.Indexed != p.Original.Indexes.Any(i => i.Columns.Length == 1 && i.Columns[0] == f.Name));
    private static void Preflight(DatabaseEngineBase engine, BlockTablePlan p, CancellationToken token)
    {
        // Only existing, kept fields with a type change are scanned. New columns are added as
        // NULL, and "Keep" columns need no conversion.
        foreach (var f in p.Fields.Where(f => !f.Delete && f.OriginalName != null && f.Type != "Keep"))
        {
            var target = BlockTableDefinition.Column(f, p.Original);
            using var reader = engine.ExecuteReader("SELECT " + engine.EscapeIdentifier(f.Name) + " FROM " + engine.EscapeIdentifier(p.Original.Source.NombreTablaBlks));
            while (reader.Read())
            {
                token.ThrowIfCancellationRequested(); var value = reader.IsDBNull(0) ? null : reader.GetValue(0);
                try
                {
                    // A null is accepted only if the target column is nullable, and a byte[]
                    // target accepts only byte[] values.
                    if (value == null) { if (!target.IsNullable) throw new ArgumentException(); }
                    else if (target.DataType == typeof(byte[])) { if (value is not byte[]) throw new ArgumentException(); }
                    else
                    {
                        // Integer targets reject fractions. For example, 2.5 % 1 = 0.5 throws,
                        // while 3.0 passes.
                        if (DatabaseFieldValue.Kind(target) == DatabaseFieldKind.Integer && Convert.ToDecimal(value, CultureInfo.InvariantCulture) % 1 != 0) throw new ArgumentException();
                        // Strings go through the invariant-culture parser, same-typed values pass
                        // unchanged, and anything else goes through Convert.ChangeType before
                        // range and length validation.
                        var converted = value.GetType() == target.DataType ? value : value is string text ? DatabaseFieldValue.Parse(target, text, false, CultureInfo.InvariantCulture) : Convert.ChangeType(value, target.DataType, CultureInfo.InvariantCulture);
                        DatabaseFieldValue.Validate(target, converted);
                    }
                }
                catch (Exception ex) when (ex is ArgumentException or InvalidCastException or FormatException or OverflowException) { throw new ArgumentException("TableConversionFailed: " + f.Name, ex); }
            }
        }
    }
    private static string NativeType(DbColumnInfo c, BlockDatabaseType kind) => BlockTableDefinition.StorageType(c, kind);

    /// <summary>
    /// Index drops come first, then per-field column changes and new indexes. MySQL-family joins
    /// them in this order into one ALTER TABLE.
    /// </summary>
    private static List<string> Alterations(DatabaseEngineBase e, BlockTablePlan p)
    {
        string Q(string x) => e.EscapeIdentifier(x);
        var result = new List<string>();
        var destination = p.Original.Source;
        foreach (var index in p.Original.Indexes.Where(i => i.Simple && i.Columns.Length == 1))
        {
            // Single throws unless exactly one plan field has the index column as OriginalName. A
            // deleted field's index is left for DROP COLUMN to remove.
            var field = p.Fields.Single(f => f.OriginalName == index.Columns[0]);
            if (field.Delete || field.Indexed) continue;
            result.Add("DROP INDEX " + Q(index.Name));
        }
        foreach (var field in p.Fields)
        {
            // A deleted field that was never in the table needs no statement.
            if (field.Delete) { if (field.OriginalName != null) result.Add("DROP COLUMN " + Q(field.Name)); continue; }
            var target = BlockTableDefinition.Column(field, p.Original);
            // New columns are always added as nullable, so existing rows can receive NULL.
            if (field.OriginalName == null) result.Add("ADD COLUMN " + Q(field.Name) + " " + NativeType(target, destination.TipoDb) + " NULL");
            else if (field.Type != "Keep")
            {
                string type = NativeType(target, destination.TipoDb);
                // The USING CAST lets PostgreSQL convert existing values, which Preflight has
                // already checked.
                if (Pg(destination.TipoDb)) result.Add("ALTER COLUMN " + Q(field.Name) + " TYPE " + type + " USING CAST(" + Q(field.Name) + " AS " + type + ")");
                else if (Access(destination.TipoDb)) result.Add("ALTER COLUMN " + Q(field.Name) + " " + type + (target.IsNullable ? "" : " NOT NULL"));
                else
                {
                    string native = p.Original.NativeColumns[field.Name];
                    // MySQL's MODIFY replaces the whole definition, so only the leading type token
                    // is cut off, for example "varchar(50)" or "int(11) unsigned", and the
                    // remaining attributes are reattached after the new type.
                    var match = Regex.Match(native, "^[a-zA-Z]+(?:\\([^)]*\\))?(?: unsigned)?(?: zerofill)?", RegexOptions.IgnoreCase);
                    if (!match.Success) throw new ArgumentException("TableInvalidType");
                    string rest = native[match.Length..];
                    // For non-string targets, charset and collation are stripped. For example, "
                    // CHARACTER SET utf8mb4 COLLATE utf8mb4_bin NOT NULL" becomes " NOT NULL".
                    if (target.DataType != typeof(string)) rest = RemoveTextAttributes(rest);
                    result.Add("MODIFY COLUMN " + Q(field.Name) + " " + type + rest);
                }
            }
            // A lookup index is added only when no single-column index already covers the field.
            // The name is random, so it cannot clash with existing index names.
            if (field.Indexed && !BlockTableDefinition.Protected(field.Name) && !p.Original.Indexes.Any(i => i.Columns.Length == 1 && i.Columns[0] == field.Name))
            {
                string name = "rm_lookup_" + Guid.NewGuid().ToString("N");
                // MySQL-family string columns whose MaxLength is missing or outside 1..768 get a
                // 191-character prefix index, for example text or varchar(1000).
                string suffix = !Pg(destination.TipoDb) && !Access(destination.TipoDb) && target.DataType == typeof(string) && target.MaxLength is not (> 0 and <= 768) ? "(191)" : "";
                result.Add("ADD INDEX " + Q(name) + " (" + Q(field.Name) + suffix + ")");
            }
        }
        return result;
    }
    private static string RemoveTextAttributes(string text)
    {
        var result = new StringBuilder(); char quote = '\0'; int i = 0;
        while (i < text.Length)
        {
            char c = text[i];
            // Text inside quotes is copied verbatim, including backslash escapes and doubled quote
            // characters, so a COLLATE inside a quoted default or comment survives.
            if (quote != '\0') { result.Append(c); i++; if (c == '\\' && i < text.Length) result.Append(text[i++]); else if (c == quote) { if (i < text.Length && text[i] == quote) result.Append(text[i++]); else quote = '\0'; } }
            else if (c is '\'' or '"' or '`') { quote = c; result.Append(c); i++; }
            else { var match = Regex.Match(text[i..], @"^\s+(?:CHARACTER SET|COLLATE)\s+\w+", RegexOptions.IgnoreCase); if (match.Success) i += match.Length; else { result.Append(c); i++; } }
        }
        return result.ToString();
    }
    /// <summary>
    /// Pairs the nine metadata values with catalog column names. MDBFREE uses unseparated or
    /// space-separated names, and the others use underscores.
    /// </summary>
    private static IEnumerable<(string,object?)> MetadataValues(BlockInfo m, bool free) => [
        ((free ? "origenx" : "origen_x"), m.OrigenX), ((free ? "origeny" : "origen_y"), m.OrigenY), ((free ? "origenz" : "origen_z"), m.OrigenZ),
        ((free ? "sizex" : "size_x"), m.SizeX), ((free ? "sizey" : "size_y"), m.SizeY), ((free ? "sizez" : "size_z"), m.SizeZ),
        ((free ? "campo peso" : "campo_peso"), m.FieldWeight), ((free ? "campo lito" : "campo_lito"), m.FieldLithology), ((free ? "factor volumen" : "factor_volumen"), m.FieldFactorVolume)
    ];
    /// <summary>
    /// Rewrites the table's catalog row with the plan's metadata, matching catalog columns
    /// case-insensitively.
    /// </summary>
    private static void WriteMetadata(DatabaseEngineBase e, DbBlkInfo info, BlockInfo m)
    {
        var schema = e.GetTableSchema(Catalog(info));
        var values = MetadataValues(m, info.TipoDb == BlockDatabaseType.MDBFREE).ToArray();
        var sets = new List<string>(); var parameters = new List<IDataParameter>();
        // Missing columns fall back to alternative names: campo_lito to campo_txt, and
        // factor_volumen to campo_factor_volumen, then "factor volumen". A column still missing is
        // skipped only when its value is an empty string. Parameters are numbered @p0, @p1, and so
        // on in value order.
        foreach (var pair in values) { var column = schema.SingleOrDefault(c => c.Name.Equals(pair.Item1, StringComparison.OrdinalIgnoreCase)); if (column == null && pair.Item1 == "campo_lito") column = schema.SingleOrDefault(c => c.Name.Equals("campo_txt", StringComparison.OrdinalIgnoreCase)); if (column == null && pair.Item1 == "factor_volumen") column = schema.SingleOrDefault(c => c.Name.Equals("campo_factor_volumen", StringComparison.OrdinalIgnoreCase)); if (column == null && pair.Item1 == "factor_volumen") column = schema.SingleOrDefault(c => c.Name.Equals("factor volumen", StringComparison.OrdinalIgnoreCase)); if (column == null) { if (pair.Item2 is string text && text.Length == 0) continue; throw new ArgumentException("TableCatalogInvalid"); } string name = "@p" + parameters.Count; parameters.Add(e.CreateParameter(name, pair.Item2)); sets.Add(e.EscapeIdentifier(column.Name) + "=" + e.ParameterPlaceholder(name)); }
        // "@table" is added last, after the numbered SET parameters, and is used only by the WHERE
        // match.
        parameters.Add(e.CreateParameter("@table", info.NombreTablaBlks));
        e.ExecuteNonQuery("UPDATE " + e.EscapeIdentifier(Catalog(info)) + " SET " + string.Join(",", sets) + " WHERE " + Match(e, info.TipoDb, CatalogKey(info), "@table"), parameters);
    }
    /// <summary>
    /// Removes the table's rows from the catalog, the SQL table and "_descriptions", skipping any
    /// of these that is absent or lacks the key column.
    /// </summary>
    private static void DeleteCatalog(DatabaseEngineBase e, DbBlkInfo info) { foreach (var target in new[] { (Catalog(info), CatalogKey(info)), ((info.TipoDb == BlockDatabaseType.MDBFREE ? "SQL" : "_blks_sqls")!, info.TipoDb == BlockDatabaseType.MDBFREE ? "BLKNOMBRE" : "name_table"), ("_descriptions", "name_table") }) { var table = target.Item1; var key = target.Item2; if (e.TableExists(table) && e.GetTableSchema(table).Any(c => c.Name.Equals(key, StringComparison.OrdinalIgnoreCase))) e.ExecuteNonQuery("DELETE FROM " + e.EscapeIdentifier(table) + " WHERE " + Match(e, info.TipoDb, key, "@table"), [e.CreateParameter("@table", info.NombreTablaBlks)]); } }
/// <summary>
/// Maps a DBNull cell to null, and anything else to Int32.
/// </summary>
static int? Nullable(DataRow r, string name) => r[name] is DBNull ? null : Convert.ToInt32(r[name]);
}
