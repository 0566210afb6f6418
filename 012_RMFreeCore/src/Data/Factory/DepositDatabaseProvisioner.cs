/*
 * Creates, checks, clones and upgrades the geodata database of each deposit, either as an Access
 * file or as a PostgreSQL, MySQL or MariaDB database on a configured server. EnsureAsync is the
 * central path. It runs Validate, then either reuses an existing database after a check or builds
 * a new one and fills it through a populate callback, AdaptFreeCopy for a free copy, or Initialize
 * from the embedded SQL template. CloneAsync reads a source deposit and checks every identifier
 * and column type first. It then calls EnsureAsync with requireNew set, which either copies the
 * Access file or recreates each table through CopyTables. CheckCompatible is the shared gate run
 * on sources, on reused databases and on each database built here, and failures surface as
 * ArgumentException with a short key such as "ExistingDatabase".
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using RMFreeCore.Common;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

public static class DepositDatabaseProvisioner
{
    /// <summary>
    /// Builds an unpooled connection straight to the deposit's own database (BdGeodata), using port
    /// 5432 or 3306 when none is set. Every type other than PostgreSQL gets a MySqlConnector
    /// connection. The connection reaches the engine factory through a callback that ignores its
    /// argument, and EnsureAsync uses this right after CREATE DATABASE to open the new database for
    /// filling.
    /// </summary>
    private static IDatabaseEngine OpenCloneTarget(DepositInfo p, ConnectionInfo c)
    {
        DbConnection connection = p.TipoBd == BlockDatabaseType.PostgreSql
            ? new Npgsql.NpgsqlConnection(new Npgsql.NpgsqlConnectionStringBuilder
            {
                Host = c.Host,
                Port = string.IsNullOrWhiteSpace(c.Port) ? 5432 : int.Parse(c.Port),
                Username = c.User,
                Password = c.Password,
                Database = p.BdGeodata,
                Pooling = false
            }.ConnectionString)
            : new MySqlConnector.MySqlConnection(new MySqlConnector.MySqlConnectionStringBuilder
            {
                Server = c.Host,
                Port = string.IsNullOrWhiteSpace(c.Port) ? 3306u : uint.Parse(c.Port),
                UserID = c.User,
                Password = c.Password,
                Database = p.BdGeodata,
                Pooling = false
            }.ConnectionString);
        return DatabaseEngineFactory.Create(new DbBlkInfo { TipoDb = p.TipoBd, Conexion = c, GeodataDb = p.BdGeodata }, _ => connection);
    }

    /// <summary>
    /// The returned task is already complete when the method returns, because all work runs
    /// synchronously on the caller's thread or on the helper thread below.
    /// </summary>
    public static Task<DepositProvisionResult> CloneAsync(DepositInfo source, DepositInfo destination,
        string catalogDirectory, CancellationToken token = default, Action<string>? progress = null)
    {
        // When either side is Access on Windows and the caller is not in an STA, the whole call
        // repeats on a dedicated STA background thread so the COM-based Access work runs in a
        // single-threaded apartment. The caller blocks in Join until that thread ends, and inside
        // it this check is false, so the recursion goes only one level.
        if ((source.IsAccess || destination.IsAccess) && OperatingSystem.IsWindows() &&
            Thread.CurrentThread.GetApartmentState() != ApartmentState.STA)
        {
            DepositProvisionResult? threadedResult = null;
            System.Runtime.ExceptionServices.ExceptionDispatchInfo? failure = null;
            var thread = new Thread(() =>
            {
                try { threadedResult = CloneAsync(source, destination, catalogDirectory, token, progress).GetAwaiter().GetResult(); }
                catch (Exception ex) { failure = System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex); }
            }) { IsBackground = true, Name = "RecMin deposit clone" };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
            // A failure from the helper thread is rethrown with its original stack trace;
            // otherwise the result it stored is returned.
            failure?.Throw();
            return Task.FromResult(threadedResult!);
        }
        // The clone target must differ from the source both by display name (trimmed,
        // culture-aware, case-insensitive) and by database name (ordinal, case-insensitive).
        if (source.Nombre.Trim().Equals(destination.Nombre.Trim(), StringComparison.CurrentCultureIgnoreCase) ||
            source.BdGeodata.Equals(destination.BdGeodata, StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("CloneNames");
        using var input = DatabaseEngineFactory.Create(source, catalogDirectory);
        CheckCompatible(input);
        // Table names and schemas are read once, and the same snapshot drives the checks below and
        // the copy in CopyTables.
        var tables = input.ListTableNames().Select(name => (name, schema: input.GetTableSchema(name))).ToArray();
        // Every table name, column name and column type is checked against the destination before
        // anything is created, so an unsupported source fails without building a partial
        // destination. CloneStorageType is called here only for its exception on autonumbers it
        // cannot map.
        foreach (var table in tables)
        {
            ValidateCloneIdentifier(table.name, destination.TipoBd);
            foreach (var column in table.schema)
            {
                ValidateCloneIdentifier(column.Name, destination.TipoBd);
                CloneStorageType(column, destination.TipoBd);
            }
        }
        // An Access-to-Access clone of the same type copies the file: EnsureAsync receives the
        // source path as freeSource. The populate callback given here takes precedence over
        // AdaptFreeCopy there, so the copy is only reported and checked, not altered.
        if (source.IsAccess && destination.TipoBd == source.TipoBd)
        {
            // Both are independent Jet files. Release pooled handles only, then copy the closed files directly.
            input.Dispose();
            OleDbConnection.ReleaseObjectPool();
            // The source engine must be closed first, because EnsureAsync opens the file with
            // FileShare.Read and an open writer makes that fail with FreeSourceBusy.
            return EnsureAsync(destination, catalogDirectory, source.FileAccess, token, true,
                output => { progress?.Invoke(source.BdGeodata); token.ThrowIfCancellationRequested(); CheckCompatible(output); });
        }
        // All other cases rebuild the tables through CopyTables while input is still open.
        // Blocking on the task here makes sure the copy finishes before the using declaration
        // disposes input.
        return Task.FromResult(EnsureAsync(destination, catalogDirectory, token: token, requireNew: true, populate: output => CopyTables(input, output, destination.TipoBd, tables, token, progress)).GetAwaiter().GetResult());
    }

    /// <summary>
    /// Rejects empty, whitespace or control-character names and names over the destination's length
    /// limit: 63 UTF-8 bytes for PostgreSQL and 64 characters for every other type, Access
    /// included. For example, 40 two-byte characters make 80 bytes, which PostgreSQL rejects but
    /// MySQL accepts.
    /// </summary>
    private static void ValidateCloneIdentifier(string name, BlockDatabaseType type)
    {
        if (string.IsNullOrWhiteSpace(name) || name.Any(char.IsControl) ||
            (type == BlockDatabaseType.PostgreSql ? System.Text.Encoding.UTF8.GetByteCount(name) > 63 : name.Length > 64))
            throw new ArgumentException("CloneUnsupported");
    }

    /// <summary>
    /// Maps a source column to the column type used in the destination's CREATE TABLE. Strings and
    /// chars with MaxLength 1 to 255 become VARCHAR(n) on every type, while longer or unknown
    /// lengths become MEMO, TEXT or LONGTEXT. All other non-autonumber types come from
    /// BlockDatabaseConverter.StorageType.
    /// </summary>
    internal static string CloneStorageType(DbColumnInfo c, BlockDatabaseType type)
    {
        bool access = type is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;
        // Autonumbers must accept the copied explicit values. PostgreSQL uses GENERATED BY
        // DEFAULT, which allows supplied values, and MySQL needs the column indexed, which UNIQUE
        // gives even when it is not the key. A 64-bit autonumber has no Access mapping and is
        // refused. Example: an int identity becomes INTEGER AUTO_INCREMENT UNIQUE on MySQL and
        // AUTOINCREMENT on Access.
        if (c.IsAutoIncrement)
        {
            if (access && c.DataType == typeof(long)) throw new ArgumentException("CloneUnsupported");
            string serial = c.DataType == typeof(long) || c.DataType == typeof(ulong) ? "BIGINT" : "INTEGER";
            return access ? "AUTOINCREMENT" : type == BlockDatabaseType.PostgreSql ? serial + " GENERATED BY DEFAULT AS IDENTITY" : serial + " AUTO_INCREMENT UNIQUE";
        }
        if ((c.DataType == typeof(string) || c.DataType == typeof(char)) && c.MaxLength is > 0 and <= 255) return $"VARCHAR({c.MaxLength})";
        return access ? c.DataType == typeof(string) || c.DataType == typeof(char) ? "MEMO" : Blocks.BlockDatabaseConverter.StorageType(c, type)
            : type == BlockDatabaseType.PostgreSql ? c.DataType == typeof(string) || c.DataType == typeof(char) ? "TEXT" : Blocks.BlockDatabaseConverter.StorageType(c, type)
            : c.DataType == typeof(string) || c.DataType == typeof(char) ? "LONGTEXT" : Blocks.BlockDatabaseConverter.StorageType(c, type);
    }

    private static void CopyTables(IDatabaseEngine input, IDatabaseEngine output, BlockDatabaseType type, (string name, List<DbColumnInfo> schema)[] tables,
        CancellationToken token, Action<string>? progress)
    {
        // All reads of the source share one transaction, Serializable on server engines and
        // ReadCommitted on Access, so each table's COUNT and its row read use it. It is committed
        // only after every table is copied.
        using var transaction = ((DatabaseEngineBase)input).WriteConnection.BeginTransaction(input is AccessDatabaseEngine ? IsolationLevel.ReadCommitted : IsolationLevel.Serializable);
        // Without NO_AUTO_VALUE_ON_ZERO, MySQL would replace a copied 0 in an AUTO_INCREMENT
        // column with a newly generated value.
        if (type is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb)
            output.ExecuteNonQuery("SET SESSION sql_mode = CONCAT(@@sql_mode, ',NO_AUTO_VALUE_ON_ZERO')");
        foreach (var table in tables)
        {
            token.ThrowIfCancellationRequested();
            progress?.Invoke(table.name);
            string destinationTable = output.EscapeIdentifier(table.name);
            // NOT NULL is added only for non-nullable columns that are not autonumbers; an
            // autonumber's nullability is left to its identity definition.
            var definitions = table.schema.Select(c => output.EscapeIdentifier(c.Name) + " " + CloneStorageType(c, type) + (!c.IsNullable && !c.IsAutoIncrement ? " NOT NULL" : ""))
                .ToList();
            var keys = table.schema.Where(c => c.IsKey).ToArray();
            // All key columns form one composite primary key, in schema order.
            if (keys.Length > 0) definitions.Add("PRIMARY KEY (" + string.Join(",", keys.Select(c => output.EscapeIdentifier(c.Name))) + ")");
            output.ExecuteNonQuery($"CREATE TABLE {destinationTable} ({string.Join(",", definitions)})");
            using var count = ((DatabaseEngineBase)input).WriteConnection.CreateCommand();
            count.Transaction = transaction;
            count.CommandTimeout = 120;
            count.CommandText = "SELECT COUNT(*) FROM " + input.EscapeIdentifier(table.name);
            // The expected row count is taken inside the read transaction before the rows are
            // read. Both the number of inserted rows and a recount of the destination table must
            // match it, or the clone fails with CloneSourceChanged.
            long expected = Convert.ToInt64(count.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture);
            count.CommandText = "SELECT " + string.Join(",", table.schema.Select(c => input.EscapeIdentifier(c.Name))) + " FROM " + input.EscapeIdentifier(table.name);
            using (var reader = count.ExecuteReader())
            using (var writer = output.BeginWriteTransaction(table.name))
            using (var insert = ((DatabaseEngineBase)output).WriteConnection.CreateCommand())
            {
                insert.Transaction = writer.NativeTransaction;
                // The INSERT text and its parameter slots are prepared once per table, and each
                // row then replaces the parameters by position.
                insert.CommandText = $"INSERT INTO {destinationTable} ({string.Join(",", table.schema.Select(c => output.EscapeIdentifier(c.Name)))}) VALUES ({string.Join(",", table.schema.Select((c, i) => output.ParameterPlaceholder("@p" + i)))})";
                for (int i = 0; i < table.schema.Count; i++) insert.Parameters.Add(output.CreateParameter("@p" + i, DBNull.Value));
                long copied = 0;
                while (reader.Read())
                {
                    token.ThrowIfCancellationRequested();
                    for (int i = 0; i < table.schema.Count; i++)
                    {
                        var column = table.schema[i];
                        object value = reader.GetValue(i);
                        // Binary values go through plain CreateParameter; every other value goes
                        // through CreateFieldParameter with the column's schema, with DBNull
                        // passed as null.
                        var parameter = column.DataType == typeof(byte[]) ? output.CreateParameter("@p" + i, value) : output.CreateFieldParameter("@p" + i, column, value is DBNull ? null : value);
                        // Mark binary values explicitly instead of letting DbParameter infer the type.
                        if (column.DataType == typeof(byte[])) parameter.DbType = DbType.Binary;
                        ((System.Collections.IList)insert.Parameters)[i] = parameter;
                    }
                    insert.ExecuteNonQuery();
                    copied++;
                }
                // A mismatch throws before Commit, so this table's write transaction is never
                // committed.
                if (copied != expected) throw new ArgumentException("CloneSourceChanged");
                writer.Commit();
            }
            if (Convert.ToInt64(output.ExecuteScalar("SELECT COUNT(*) FROM " + destinationTable)) != expected)
                throw new ArgumentException("CloneSourceChanged");
            // PostgreSQL sequences do not advance on explicit inserts, so each one is moved past
            // the copied values. With MAX 42 the call is setval(seq, 42, true) and the next id is
            // 43. On an empty table it is setval(seq, 1, false) and the next id is 1.
            if (type == BlockDatabaseType.PostgreSql)
                foreach (var autonumber in table.schema.Where(c => c.IsAutoIncrement))
                    output.ExecuteScalar($"SELECT setval(pg_get_serial_sequence(@table,@column),GREATEST(COALESCE((SELECT MAX({output.EscapeIdentifier(autonumber.Name)}) FROM {destinationTable}),1),1),EXISTS(SELECT 1 FROM {destinationTable}))",
                        output.CreateParameter("@table", destinationTable), output.CreateParameter("@column", autonumber.Name));
        }
        // The source read transaction ends here, and the destination then has to pass the same
        // compatibility check as any deposit.
        transaction.Commit();
        CheckCompatible(output);
    }

    /// <summary>
    /// Checks a deposit definition without touching any database, and only the five listed types
    /// pass. An Access deposit needs a fully qualified .mdb path (.accdb only for an existing link)
    /// and a BdGeodata that is a bare file name. A server deposit needs a database name within the
    /// server's length limit, without path or dot characters on MySQL/MariaDB, and a connection
    /// whose Tipo matches the type.
    /// </summary>
    public static void Validate(DepositInfo p, string catalogDirectory, ConnectionInfo? connectionOverride = null, bool existingLink = false)
    {
        if (!new[] { BlockDatabaseType.MDB, BlockDatabaseType.MDBFREE, BlockDatabaseType.PostgreSql, BlockDatabaseType.MariaDb, BlockDatabaseType.MySql }.Contains(p.TipoBd))
            throw new ArgumentException("InvalidType");
        if (string.IsNullOrWhiteSpace(p.BdGeodata) || p.BdGeodata.Any(char.IsControl)) throw new ArgumentException("InvalidDatabase");
        if (p.IsAccess)
        {
            bool extension = Path.GetExtension(p.FileAccess).Equals(".mdb", StringComparison.OrdinalIgnoreCase) ||
                (existingLink && Path.GetExtension(p.FileAccess).Equals(".accdb", StringComparison.OrdinalIgnoreCase));
            if (!Path.IsPathFullyQualified(p.FileAccess) || !extension || p.BdGeodata.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || Path.GetFileName(p.BdGeodata) != p.BdGeodata) throw new ArgumentException("InvalidDirectory");
        }
        else
        {
            if ((p.TipoBd == BlockDatabaseType.PostgreSql ? System.Text.Encoding.UTF8.GetByteCount(p.BdGeodata) > 63 : p.BdGeodata.Length > 64) ||
                (p.TipoBd != BlockDatabaseType.PostgreSql && p.BdGeodata.IndexOfAny(['/', '\\', '.', '\0']) >= 0))
                throw new ArgumentException("InvalidDatabase");
            // connectionOverride, when given, replaces the lookup in the catalog's connection
            // list. A missing connection and a mismatched one both give MissingConnection.
            var c = connectionOverride ?? ConnectionsXmlReader.LoadConnectionByCodigo(catalogDirectory, p.IdConnection) ?? throw new ArgumentException("MissingConnection");
            bool postgreSql = c.Tipo.Equals("PostgreSQL", StringComparison.OrdinalIgnoreCase);
            if (postgreSql != (p.TipoBd == BlockDatabaseType.PostgreSql) ||
                (!postgreSql && !new[] { "MySQL", "MySQL (MariaDB)", "MariaDb" }.Contains(c.Tipo, StringComparer.OrdinalIgnoreCase)))
                throw new ArgumentException("MissingConnection");
        }
    }

    /// <summary>
    /// Loads the embedded script for the type: MDB for both Access types, PostgreSql for
    /// PostgreSQL, and the MariaDb script for MySQL and MariaDB alike. Single throws when no
    /// resource, or more than one, ends with the expected suffix.
    /// </summary>
    public static IReadOnlyList<string> Template(BlockDatabaseType type)
    {
        string kind = type is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE ? "MDB" : type == BlockDatabaseType.PostgreSql ? "PostgreSql" : "MariaDb";
        var assembly = typeof(DepositDatabaseProvisioner).Assembly;
        string resource = assembly.GetManifestResourceNames().Single(n => n.EndsWith(".Deposits." + kind + ".sql", StringComparison.Ordinal));
        using var reader = new StreamReader(assembly.GetManifestResourceStream(resource)!);
        // Each statement must fit on one line. Lines are trimmed and lose trailing semicolons, and
        // only those starting with CREATE TABLE or INSERT INTO are kept, so comments and other
        // statements are dropped.
        return reader.ReadToEnd().Split('\n').Select(s => s.Trim().TrimEnd(';')).Where(s => s.StartsWith("CREATE TABLE", StringComparison.Ordinal) || s.StartsWith("INSERT INTO", StringComparison.Ordinal)).ToArray();
    }

    public static void CheckCompatible(IDatabaseEngine e)
    {
        // Compatibility means the tables/columns the blocks application actually
        // reads or writes are present; it deliberately does not require the complete RecMin schema.
        (string table, string[] fields)[] required =
        {
            ("sondeos", new[]{"idsondeo","sondeo","este","norte","elevacion"}),("angulos", new[]{"idsondeo","distancia","direccion","inclinacion"}),
            ("muestras", new[]{"idsondeo","desde","hasta"}),("elementos", new[]{"elemento","nombre"}),("litologia", new[]{"idsondeo","desde","hasta","idlito"}),("idlitologia", new[]{"idlito","nombre corto","color"})
        };
        // Table and column names match case-insensitively, and the first missing table or missing
        // field throws IncompatibleDatabase. Extra tables and columns are ignored.
        foreach (var (table, fields) in required)
        {
            string? name = e.ListTableNames().FirstOrDefault(n => n.Equals(table, StringComparison.OrdinalIgnoreCase));
            if (name == null) throw new ArgumentException("IncompatibleDatabase");
            List<DbColumnInfo> columns = e.GetTableSchema(name);
            if (fields.Any(field => columns.All(c => !c.Name.Equals(field, StringComparison.OrdinalIgnoreCase)))) throw new ArgumentException("IncompatibleDatabase");
        }
    }
    /// <summary>
    /// Fills an empty database from the template. Any existing table makes it refuse with
    /// ExistingDatabase, so it never runs over existing data.
    /// </summary>
    public static void Initialize(IDatabaseEngine e, BlockDatabaseType type, CancellationToken token = default)
    {
        if (e.ListTableNames().Count != 0) throw new ArgumentException("ExistingDatabase");
        foreach (var sql in Template(type))
        {
            token.ThrowIfCancellationRequested();
            e.ExecuteNonQuery(sql);
        }
        // Template INSERTs may supply explicit ids, so each PostgreSQL autonumber sequence is
        // moved to at least the largest id. nextval also advances the sequence, and on an empty
        // table MAX is NULL, which GREATEST ignores. The @table parameter carries the escaped
        // name, as in CopyTables.
        if (type == BlockDatabaseType.PostgreSql)
            foreach (string table in e.ListTableNames())
                foreach (var c in e.GetTableSchema(table).Where(c => c.IsAutoIncrement))
                {
                    token.ThrowIfCancellationRequested();
                    string escapedTable = e.EscapeIdentifier(table);
                    e.ExecuteQuery($"SELECT setval(pg_get_serial_sequence(@table,@column),GREATEST((SELECT MAX({e.EscapeIdentifier(c.Name)}) FROM {escapedTable}),nextval(pg_get_serial_sequence(@table,@column))),true)",
                        e.CreateParameter("@table", escapedTable), e.CreateParameter("@column", c.Name));
                }
        // The template's permisos rows carry the literal user 'CCF0'. They are reassigned to the
        // current user only when that name is non-blank and at most four characters long.
        if (!string.IsNullOrWhiteSpace(AppContextGlobal.Usuario) && AppContextGlobal.Usuario.Length <= 4)
            e.ExecuteNonQuery($"UPDATE {e.EscapeIdentifier("permisos")} SET {e.EscapeIdentifier("user")}=@user WHERE {e.EscapeIdentifier("user")}='CCF0'", e.CreateParameter("@user", AppContextGlobal.Usuario));
        CheckCompatible(e);
    }

    /// <summary>
    /// Creates an empty Access file through the ADOX COM catalog with the ACE OLE DB provider, and
    /// MDBFREE adds a Jet engine type setting to the connection string. An unregistered ADOX ProgID
    /// gives AccessProvider.
    /// </summary>
    private static void CreateAccess(string path, BlockDatabaseType type = BlockDatabaseType.MDB)
    {
        dynamic catalog = Activator.CreateInstance(Type.GetTypeFromProgID("ADOX.Catalog") ?? throw new ArgumentException("AccessProvider"))!;
        try
        {
            var builder = new OleDbConnectionStringBuilder { Provider = "Microsoft.ACE.OLEDB.12.0", DataSource = path };
            if (type == BlockDatabaseType.MDBFREE) builder["Jet OLEDB:Engine Type"] = 5;
            catalog.Create(builder.ConnectionString);
            dynamic connection = catalog.ActiveConnection;
            // The catalog's connection is closed and both COM objects are fully released, so the
            // new file is not held open when EnsureAsync later renames it.
            try { connection.Close(); } finally { if (System.Runtime.InteropServices.Marshal.IsComObject(connection)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(connection); }
        }
        finally
        {
            if (System.Runtime.InteropServices.Marshal.IsComObject(catalog)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(catalog);
        }
    }

    /// <summary>
    /// Brings an existing free Access copy up to the MDB template without dropping anything. The
    /// copy must pass CheckCompatible first; then missing tables are created whole and missing
    /// columns are added one by one.
    /// </summary>
    public static void AdaptFreeCopy(IDatabaseEngine e, CancellationToken token = default)
    {
        CheckCompatible(e);
        foreach (var sql in Template(BlockDatabaseType.MDB).Where(s => s.StartsWith("CREATE TABLE", StringComparison.Ordinal)))
        {
            token.ThrowIfCancellationRequested();
            var m = System.Text.RegularExpressions.Regex.Match(sql, @"^CREATE TABLE \[([^\]]+)\] \((.*)\)$");
            if (!m.Success) throw new ArgumentException("InvalidTemplate");
            string table = m.Groups[1].Value;
            string? current = e.ListTableNames().FirstOrDefault(t => t.Equals(table, StringComparison.OrdinalIgnoreCase));
            if (current == null) { e.ExecuteNonQuery(sql); continue; }
            var schema = e.GetTableSchema(current);
            // Columns are read from the template text with this pattern. A column whose type is
            // not in the list is never matched and so never added, and NOT NULL is matched but not
            // carried into ADD COLUMN. Example: a missing template column [nombre] TEXT(50) NOT
            // NULL gives ALTER TABLE ... ADD COLUMN [nombre] TEXT(50).
            const string ColumnPattern = @"\[([^\]]+)\]\s+(AUTOINCREMENT|TEXT\(\d+\)|MEMO|SMALLINT|LONG|SINGLE|DOUBLE|BIT|DATETIME)(?: NOT NULL)?";
            foreach (System.Text.RegularExpressions.Match col in System.Text.RegularExpressions.Regex.Matches(m.Groups[2].Value, ColumnPattern))
            {
                string name = col.Groups[1].Value, type = col.Groups[2].Value;
                if (schema.Any(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))) continue;
                // An Access table can hold only one autonumber, so a template AUTOINCREMENT column
                // is skipped when the table already has one under another name.
                if (type == "AUTOINCREMENT" && schema.Any(c => c.IsAutoIncrement)) continue;
                e.ExecuteNonQuery($"ALTER TABLE {e.EscapeIdentifier(current)} ADD COLUMN {e.EscapeIdentifier(name)} {type}");
            }
        }
        CheckCompatible(e);
    }

    /// <summary>
    /// The default free-deposit index is yac.mdb in the storage's documents folder, or in
    /// RecMin_Files under the user's Documents when that folder is not set.
    /// </summary>
    public static string DefaultFreeIndex(RecMinUserStorage? storage = null) => Path.Combine((storage ?? RecMinUserStorage.Default).Sources.Documents ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "RecMin_Files"), "yac.mdb");

    /// <summary>
    /// Lists the deposits named in a free index file: its yacimientos table must have description,
    /// directory and key columns, each accepted under the spellings given to Field.
    /// </summary>
    public static List<FreeDepositEntry> ReadFreeIndex(string path)
    {
        if (!File.Exists(path)) throw new ArgumentException("MissingFreeIndex");
        using var index = new AccessDatabaseEngine(path);
        string table = index.ListTableNames().FirstOrDefault(t => t.Equals("yacimientos", StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingFreeIndex");
        var schema = index.GetTableSchema(table);
        string Field(params string[] names) => schema.FirstOrDefault(c => names.Contains(c.Name, StringComparer.OrdinalIgnoreCase))?.Name ?? throw new ArgumentException("MissingFreeIndex");
        string descriptionField = Field("descripción", "descripcion"), directoryField = Field("directorio"), keyField = Field("nombre clave", "nombre_clave");
        var rows = index.ExecuteQuery("SELECT * FROM " + index.EscapeIdentifier(table));
        var result = new List<FreeDepositEntry>();
        foreach (DataRow row in rows.Rows)
        {
            string key = Convert.ToString(row[keyField])?.Trim() ?? "";
            string directory = Convert.ToString(row[directoryField])?.Trim() ?? "";
            // Rows without a key are skipped. The file is the key inside the directory, a relative
            // directory resolves against the index file's own folder, and a key without an
            // extension gets .mdb. Example: directory 'datos' and key 'norte' beside
            // C:\idx\yac.mdb give C:\idx\datos\norte.mdb.
            if (key.Length == 0) continue;
            string file = Path.GetFullPath(Path.Combine(directory, key), Path.GetDirectoryName(Path.GetFullPath(path))!);
            if (Path.GetExtension(file).Length == 0) file += ".mdb";
            string description = Convert.ToString(row[descriptionField])?.Trim() ?? "";
            // A blank description falls back to the file name without its extension.
            result.Add(new FreeDepositEntry(description.Length == 0 ? Path.GetFileNameWithoutExtension(file) : description, file));
        }
        // Paths are compared case-insensitively, the first row of each duplicate is kept, and the
        // list is then sorted by name.
        return [.. result.DistinctBy(r => r.FilePath, StringComparer.OrdinalIgnoreCase).OrderBy(r => r.Name, StringComparer.CurrentCultureIgnoreCase)];
    }

    /// <summary>
    /// Returns an existing deposit database after a check, or creates it, and requireNew turns an
    /// existing database into ExistingDatabase. A new one is filled by populate when given,
    /// otherwise by AdaptFreeCopy for an Access free copy, otherwise by Initialize. The result gets
    /// false, false on reuse; on creation the first flag is true and the second is true only for an
    /// Access file made from freeSource.
    /// </summary>
    public static async Task<DepositProvisionResult> EnsureAsync(DepositInfo p, string catalogDirectory,
        string freeSource = "", CancellationToken token = default, bool requireNew = false, Action<IDatabaseEngine>? populate = null)
    {
        Validate(p, catalogDirectory);
        token.ThrowIfCancellationRequested();
        if (p.IsAccess)
        {
            string path = Path.GetFullPath(p.FileAccess);
            if (File.Exists(path))
            {
                if (requireNew) throw new ArgumentException("ExistingDatabase");
                using var e = new AccessDatabaseEngine(path);
                // Listing tables only proves that the existing file opens; unlike the server path,
                // no compatibility check runs here.
                e.ListTableNames();
                return new DepositProvisionResult(p.Nombre, false, false);
            }
            // A free copy cannot target its own source path.
            if (freeSource.Length > 0 && Path.GetFullPath(freeSource).Equals(path, StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("SameFreeFile");
            string directory = Path.GetDirectoryName(path)!;
            Directory.CreateDirectory(directory);
            // The new file is built under a random dotted name in the destination directory and
            // renamed into place only once filled, so a failed build leaves nothing at path. The
            // finally block deletes the temporary file on every exit.
            string temporary = Path.Combine(directory, ".recminx-" + Guid.NewGuid().ToString("N") + ".mdb");
            try
            {
                if (freeSource.Length > 0)
                {
                    if (!File.Exists(freeSource)) throw new ArgumentException("MissingFreeDatabase");
                    // Deny concurrent writers while copying.
                    FileStream source;
                    // FileShare.Read makes the open fail while another process holds the file for
                    // writing, and that failure becomes FreeSourceBusy.
                    try { source = new FileStream(freeSource, FileMode.Open, FileAccess.Read, FileShare.Read); }
                    catch (IOException ex) { throw new ArgumentException("FreeSourceBusy", ex); }
                    using (source)
                    using (var output = new FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None))
                        source.CopyToAsync(output, token).GetAwaiter().GetResult();
                }
                else CreateAccess(temporary, p.TipoBd);
                using (var engine = new AccessDatabaseEngine(temporary))
                    if (populate != null) populate(engine); else if (freeSource.Length > 0) AdaptFreeCopy(engine, token); else Initialize(engine, p.TipoBd, token);
                OleDbConnection.ReleaseObjectPool(); // Close Jet/ADO.NET handles before renaming.
                token.ThrowIfCancellationRequested();
                // overwrite is false, so a file that appeared at path during the build makes the
                // move throw instead of being replaced.
                File.Move(temporary, path, false);
                return new DepositProvisionResult(p.Nombre, true, freeSource.Length > 0);
            }
            finally { OleDbConnection.ReleaseObjectPool(); if (File.Exists(temporary)) File.Delete(temporary); }
        }

        // From here the deposit lives on a server, but its directory is still created.
        Directory.CreateDirectory(p.Directorio);
        // Validate above resolved this same connection from the catalog with no override, so an
        // unknown connection has already thrown MissingConnection.
        var c = ConnectionsXmlReader.LoadConnectionByCodigo(catalogDirectory, p.IdConnection);
        // The admin connection targets the configured database, or postgres for PostgreSQL when
        // none is set, and no database for MySQL/MariaDB. It uses 10-second connect timeouts and
        // no pooling.
        DbConnection admin = p.TipoBd == BlockDatabaseType.PostgreSql
            ? new Npgsql.NpgsqlConnection(new Npgsql.NpgsqlConnectionStringBuilder { Host = c.Host, Port = string.IsNullOrWhiteSpace(c.Port) ? 5432 : int.Parse(c.Port, System.Globalization.CultureInfo.InvariantCulture),
                Username = c.User, Password = c.Password, Database = string.IsNullOrWhiteSpace(c.Database) ? "postgres" : c.Database, Timeout = 10, Pooling = false }.ConnectionString)
            : new MySqlConnector.MySqlConnection(new MySqlConnector.MySqlConnectionStringBuilder { Server = c.Host, Port = string.IsNullOrWhiteSpace(c.Port) ? 3306u : uint.Parse(c.Port, System.Globalization.CultureInfo.InvariantCulture),
                UserID = c.User, Password = c.Password, ConnectionTimeout = 10, Pooling = false }.ConnectionString);
        using (admin)
        {
            admin.OpenAsync(token).GetAwaiter().GetResult();
            using var cmd = admin.CreateCommand();
            cmd.CommandTimeout = 60;
            cmd.CommandText = p.TipoBd == BlockDatabaseType.PostgreSql ? "SELECT COUNT(*) FROM pg_database WHERE datname=@name" : "SELECT COUNT(*) FROM information_schema.SCHEMATA WHERE SCHEMA_NAME=@name";
            var param = cmd.CreateParameter(); param.ParameterName = "@name"; param.Value = p.BdGeodata; cmd.Parameters.Add(param);
            // An existing database is refused under requireNew and otherwise reused only after
            // CheckCompatible passes.
            if (Convert.ToInt32(cmd.ExecuteScalarAsync(token).GetAwaiter().GetResult(), System.Globalization.CultureInfo.InvariantCulture) > 0)
            {
                if (requireNew) throw new ArgumentException("ExistingDatabase");
                using var e = DatabaseEngineFactory.Create(new DbBlkInfo { TipoDb = p.TipoBd, Conexion = c, GeodataDb = p.BdGeodata });
                CheckCompatible(e);
                return new DepositProvisionResult(p.Nombre, false, false);
            }
            cmd.Parameters.Clear();
            // A database name cannot be a parameter in CREATE DATABASE, so it is quoted with any
            // embedded quote character doubled.
            cmd.CommandText = p.TipoBd == BlockDatabaseType.PostgreSql
                ? "CREATE DATABASE \"" + p.BdGeodata.Replace("\"", "\"\"") + "\" WITH ENCODING='UTF8'"
                : "CREATE DATABASE `" + p.BdGeodata.Replace("`", "``") + "` CHARACTER SET utf8mb4";
            cmd.ExecuteNonQueryAsync(token).GetAwaiter().GetResult();
            // Filling runs on a separate connection to the new database, opened through
            // OpenCloneTarget.
            try { using var e = OpenCloneTarget(p, c); if (populate != null) populate(e); else Initialize(e, p.TipoBd, token); }
            catch (Exception ex)
            {
                // On failure, a database made for requireNew is dropped with no cancellation
                // token, so cleanup still runs after a cancel. If the drop fails too, both errors
                // go out together in an AggregateException. Without requireNew, the new database
                // stays in place.
                if (requireNew) { cmd.CommandText = "DROP DATABASE " + (p.TipoBd == BlockDatabaseType.PostgreSql ? "\"" + p.BdGeodata.Replace("\"", "\"\"") + "\"" : "`" + p.BdGeodata.Replace("`", "``") + "`"); try { cmd.ExecuteNonQueryAsync(CancellationToken.None).GetAwaiter().GetResult(); } catch (Exception cleanup) { throw new AggregateException("CloneCleanupFailed", ex, cleanup); } }
                throw;
            }
        }
        // Reaching here means the server database was created and filled.
        return new DepositProvisionResult(p.Nombre, true, false);
    }
}
