/*
 * Copies a block-model table from a source database, or from an in-memory source, into a new table
 * in an Access MDB, an MDBFREE file, MySQL/MariaDB or PostgreSQL, and can also create an empty
 * table from a field plan. Convert moves the work onto an STA thread when Access is involved, then
 * ConvertCore runs these steps in order: clone the inputs; read the metadata and schema; validate
 * the fields; count the rows; for MDBFREE, plan the index shifts; create the destination database
 * or file and the table; stream rows through CopyRows; write the metadata and auxiliary tables;
 * reread the metadata to check the geometry; move any temporary Access file into place. If a step
 * fails after the table or file exists, the catch block drops the table and its registry row or
 * deletes the temporary file. CreateEmpty follows the same create, register and clean-up pattern,
 * building columns and indexes from a BlockTablePlan instead of copying rows.
 */
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading;
using MySqlConnector;
using Npgsql;
using RMFreeCore.Data.Blocks.Access;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.PostgreSql;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

/// <summary>
/// Stateless apart from its methods; each call works on its own clones of the inputs, so one
/// instance can be reused.
/// </summary>
public sealed class BlockDatabaseConverter
{
    /// <summary>
    /// Entry point for a copy. The optional arguments narrow or shape it: applyFilter uses the
    /// source WHERE clause, nodeBlocks restricts the copy to listed block keys, confirmTruncation
    /// lets MDBFREE drop out-of-range blocks, memorySource replaces the source database, and
    /// weightField/lithologyField override the model fields read from metadata.
    /// </summary>
    public BlockDatabaseConversionResult Convert(BlockDataSourceContext source, DbBlkInfo destination, bool applyFilter = false, CancellationToken cancellation = default, IProgress<BlockDatabaseConversionProgress>? progress = null, IReadOnlyCollection<BlockDatabaseKey>? nodeBlocks = null, Func<BlockDatabaseTruncation, bool>? confirmTruncation = null, BlockDatabaseMemorySource? memorySource = null, string? weightField = null, string? lithologyField = null)
    {
        // Checked before any thread or connection is created, so an already-cancelled token costs
        // nothing.
        cancellation.ThrowIfCancellationRequested();
        // Microsoft Jet/ADOX are STA COM components.
        if (OperatingSystem.IsWindows() && (Access(destination.TipoDb) || (memorySource is null && Access(source.DatabaseInfo.TipoDb))) && Thread.CurrentThread.GetApartmentState() != ApartmentState.STA) 
        {
            // The thread below writes these captured locals, and Join makes them visible here.
            BlockDatabaseConversionResult? result = null;
            ExceptionDispatchInfo? failure = null;
            // A new thread does not take the caller's culture, so it is captured here and
            // reapplied inside the thread; number and date formatting then match a direct call.
            CultureInfo culture = CultureInfo.CurrentCulture;
            CultureInfo uiCulture = CultureInfo.CurrentUICulture;
            // Any exception is captured rather than left to escape, because an unhandled exception
            // on this background thread would end the process instead of reaching the caller.
            Thread thread = new(() => { CultureInfo.CurrentCulture = culture; CultureInfo.CurrentUICulture = uiCulture; try { result = ConvertCore(source, destination, applyFilter, cancellation, progress, nodeBlocks, confirmTruncation, memorySource, weightField, lithologyField); } catch (Exception ex) { failure = ExceptionDispatchInfo.Capture(ex); } }) { IsBackground = true, Name = "RecMin block database export" };
            // SetApartmentState must come before Start. Join blocks the caller for the whole
            // conversion, so the call stays synchronous.
            thread.SetApartmentState(ApartmentState.STA); thread.Start(); thread.Join();
            // ExceptionDispatchInfo.Throw rethrows the worker's exception with its original stack
            // trace. When no failure was captured, result was assigned.
            failure?.Throw();
            return result!;
        }
        // Reached when no Access engine is involved, when not on Windows, or when the caller is
        // already on an STA thread.
        return ConvertCore(source, destination, applyFilter, cancellation, progress, nodeBlocks, confirmTruncation, memorySource, weightField, lithologyField);
    }
    /// <summary>
    /// Links the token to IDbCommand.Cancel so a long server-side reader can be stopped. OleDb
    /// commands and null commands get a default registration, which does nothing when disposed.
    /// Errors from Cancel are swallowed so the cancellation callback cannot throw.
    /// </summary>
    private static CancellationTokenRegistration RegisterCancellation(IDbCommand? command, CancellationToken cancellation) =>
        command is null || command is OleDbCommand ? default : cancellation.Register(() => { try { command.Cancel(); } catch { } });
    /// <summary>
    /// Streams the reader's rows into the destination table through one BlockConversionRowWriter.
    /// It skips rows outside the node selection and, for MDBFREE, shifts each key and fills the
    /// extra id column. It returns the number of rows written. The reader's columns must be in the
    /// same order as columns, because values are copied by position.
    /// </summary>
    private static long CopyRows(IDataReader reader, DatabaseEngineBase output, DbBlkInfo info, DbColumnInfo[] columns, DbColumnInfo[] keys, long total, CancellationToken cancellation, IProgress<BlockDatabaseConversionProgress>? progress, HashSet<BlockDatabaseKey>? selected, FreeIndexPlan plan, long sourceTotal)
    {
        // For MDBFREE, one extra output column holds the generated string id, so output_names is
        // one longer than columns and the last slot, at index columns.Length, belongs to it.
        bool free = info.TipoDb == BlockDatabaseType.MDBFREE; string[] output_names = [.. columns.Select(c => output.EscapeIdentifier(c.Name)), .. free ? new[] { "[id]" } : Array.Empty<string>()];
        // ordinals holds the positions of idx, idy and idz in columns. remaining is a working copy
        // of the selection: removing each key as it is met shows a second occurrence as a
        // duplicate.
        int[] ordinals = [.. keys.Select(c => Array.IndexOf(columns, c))]; HashSet<BlockDatabaseKey>? remaining = selected is null ? null : new HashSet<BlockDatabaseKey>(selected);
        // An empty selection returns 0 before the writer is created, so nothing is written. The
        // values array is reused for every row.
        if (selected is not null && selected.Count == 0) return 0; long copied = 0, expected = 0; object[] values = new object[output_names.Length]; Stopwatch timer = Stopwatch.StartNew();
        using BlockConversionRowWriter transaction = new(output.WriteConnection, info.TipoDb, output.EscapeIdentifier(info.NombreTablaBlks), output_names, columns, [.. Enumerable.Range(0, output_names.Length).Select(i => free && ordinals.Contains(i) ? DbType.Int32 : i == columns.Length ? DbType.String : ParameterType(columns[i].DataType, info.TipoDb))], cancellation);
        while (reader.Read()) { cancellation.ThrowIfCancellationRequested(); BlockDatabaseKey key = new(Key(ordinals[0]), Key(ordinals[1]), Key(ordinals[2]));
            // Each selected key may occur once. A repeated key raises an error instead of
            // producing a primary-key clash later in the writer.
            if (selected is not null) { if (!selected.Contains(key)) continue; if (!remaining!.Remove(key)) throw new InvalidDataException("Hay índices de bloque duplicados en la tabla de origen."); }
            // expected counts every row that passes the selection, including those truncation
            // skips below; it is later compared with the count the plan was built from.
            expected++; reader.GetValues(values);
            // Applies the per-axis shift from PrepareFreeIndices. With a minimum of -5 and a
            // maximum of 100 the shift is 452, so -5 becomes 447 and 100 becomes 552.
            if (free) { long x = key.X + plan.Shifts[0], y = key.Y + plan.Shifts[1], z = key.Z + plan.Shifts[2];
                // Only a confirmed truncation can produce keys outside 1..999; such rows are
                // dropped here, which is why copied can be lower than expected.
                if (plan.Truncated && (x is < 1 or > 999 || y is < 1 or > 999 || z is < 1 or > 999)) continue;
                // checked casts raise OverflowException instead of wrapping if a shifted value
                // exceeds the int range.
                var converted = new BlockDatabaseKey(checked((int)x), checked((int)y), checked((int)z));
                // The string id is built from the shifted key, and the key columns in the row are
                // overwritten so they agree with it.
                values[columns.Length] = BlockDatabaseUpdater.RecMinFreeId(converted); values[ordinals[0]] = converted.X; values[ordinals[1]] = converted.Y; values[ordinals[2]] = converted.Z;
                // MDBFREE text columns are at most VARCHAR(255), so longer text is rejected, not
                // cut short.
                for (int v = 0; v < columns.Length; v++) if (values[v] is string text && text.Length > 255) throw new InvalidDataException($"No se puede exportar a MDBFREE: el campo {columns[v].Name} contiene un texto de más de 255 caracteres. No se ha truncado el valor.");
            }
            transaction.Add(values);
            copied++;
            // Progress is reported at most about every 200 ms, which keeps UI updates cheap during
            // long copies.
            if (timer.ElapsedMilliseconds >= 200) { progress?.Report(new("Copying", copied, total)); timer.Restart(); }
        }
        // If the source changed between counting and copying, expected differs from sourceTotal
        // and the writer is disposed without Complete, so nothing is committed. The final report
        // always carries the exact count.
        cancellation.ThrowIfCancellationRequested(); if (expected != sourceTotal) throw new InvalidDataException("La cantidad de bloques ha cambiado durante la copia."); transaction.Complete(); progress?.Report(new("Copying", copied, total)); return copied;

        // Reads one key column as an int. A non-int numeric value goes through decimal, so 12.0 is
        // accepted, 12.5 is rejected, and a value outside the int range fails in the final cast.
        int Key(int ordinal)
        {
            object raw = reader.GetValue(ordinal);
            if (raw is int number) return number;
            if (raw is DBNull) throw new InvalidDataException("Índice de bloque nulo.");
            decimal whole = System.Convert.ToDecimal(raw, CultureInfo.InvariantCulture);
            if (whole != decimal.Truncate(whole)) throw new InvalidDataException("Índice de bloque no entero.");
            return (int)whole;
        }
    }
    /// <summary>
    /// Finds the weight and lithology columns by case-insensitive name and stores their exact names
    /// back into the metadata. Weight must be numeric and lithology may be of any type. A missing
    /// field raises an ArgumentException whose message is a resource-style key.
    /// </summary>
    public static void ValidateModelFields(BlockInfo metadata, IReadOnlyList<DbColumnInfo> columns)
    {
        var weight = columns.FirstOrDefault(c => c.Name.Equals(metadata.FieldWeight, StringComparison.OrdinalIgnoreCase)); var lithology = columns.FirstOrDefault(c => c.Name.Equals(metadata.FieldLithology, StringComparison.OrdinalIgnoreCase));
        if (weight is null || lithology is null || !IsNumericModelField(weight)) throw new ArgumentException("RequiredModelFields"); metadata.FieldWeight = weight.Name; metadata.FieldLithology = lithology.Name;
    }
    /// <summary>
    /// Only integer, floating-point and decimal CLR types count; bool, char, strings and dates do
    /// not.
    /// </summary>
    public static bool IsNumericModelField(DbColumnInfo column) => Type.GetTypeCode(column.DataType) is TypeCode.Byte or TypeCode.SByte or TypeCode.Int16 or TypeCode.UInt16 or TypeCode.Int32 or TypeCode.UInt32 or TypeCode.Int64 or TypeCode.UInt64 or TypeCode.Single or TypeCode.Double or TypeCode.Decimal;

    /// <summary>
    /// MDB and MDBFREE both use the OLE DB Access engine and share the Access type rules below.
    /// </summary>
    private static bool Access(BlockDatabaseType type) => type is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;
    private static bool Postgres(BlockDatabaseType type) => type == BlockDatabaseType.PostgreSql;
    /// <summary>
    /// Deep copy by JSON round-trip, so later changes to metadata, directories or file names never
    /// reach the caller's objects. Only members System.Text.Json serializes are carried over.
    /// </summary>
    private static T Clone<T>(T value) => JsonSerializer.Deserialize<T>(JsonSerializer.Serialize(value))!;
    /// <summary>
    /// Runs the whole conversion on the current thread. The created and transactionStarted flags
    /// tell the catch block how much of the destination to remove.
    /// </summary>
    private BlockDatabaseConversionResult ConvertCore(BlockDataSourceContext source, DbBlkInfo destination, bool applyFilter = false, CancellationToken cancellation = default, IProgress<BlockDatabaseConversionProgress>? progress = null, IReadOnlyCollection<BlockDatabaseKey>? nodeBlocks = null, Func<BlockDatabaseTruncation, bool>? confirmTruncation = null, BlockDatabaseMemorySource? memorySource = null, string? weightField = null, string? lithologyField = null)
    {
        // selectedBlocks collapses any repeated nodeBlocks entries. The destination is validated
        // before any connection or file is touched.
        source = Clone(source); destination = Clone(destination); HashSet<BlockDatabaseKey>? selectedBlocks = nodeBlocks?.ToHashSet(); ValidateDestination(destination); cancellation.ThrowIfCancellationRequested();
        progress?.Report(new("Reading", 0, 0));
        using DatabaseEngineBase? input = memorySource is null ? (DatabaseEngineBase?)DatabaseEngineFactory.Create(source.DatabaseInfo) : null;
        // With a memory source there is no input engine, and the metadata and schema come from the
        // memory source instead.
        BlockInfo metadata = memorySource is null ? BlkTablesService.ReadBlockInformation(source.DatabaseInfo, true, input!) : Clone(memorySource.Metadata);
        // Each of idx, idy and idz must match exactly one schema column, case-insensitively.
        // SingleOrDefault raises if two columns match one name.
        var schema = memorySource?.Columns ?? input!.GetTableSchema(source.DatabaseInfo.NombreTablaBlks); var keys = new[] { "idx", "idy", "idz" }.Select(name => schema.SingleOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new InvalidDataException("Falta el campo de índices " + name)).ToArray();
        // id1 is always left out because the destination generates its own. id is also left out
        // whenever either side is MDBFREE, because there it is the string key derived from the
        // indices and is rebuilt during the copy.
        var columns = schema.Where(c => !c.Name.Equals("id1", StringComparison.OrdinalIgnoreCase) && !(c.Name.Equals("id", StringComparison.OrdinalIgnoreCase) && (source.DatabaseInfo.TipoDb == BlockDatabaseType.MDBFREE || destination.TipoDb == BlockDatabaseType.MDBFREE))).ToArray();
        // Overrides are applied before validation, so the chosen fields must exist among the
        // columns that will actually be copied.
        metadata.FieldWeight = weightField ?? metadata.FieldWeight; metadata.FieldLithology = lithologyField ?? metadata.FieldLithology; ValidateModelFields(metadata, columns);
        // Destination engines compare names case-insensitively, so Depth and DEPTH count as a
        // clash.
        if (columns.Select(c => c.Name).Distinct(StringComparer.OrdinalIgnoreCase).Count() != columns.Length) throw new InvalidDataException("Hay nombres de campos duplicados.");
        // StorageType is called only for its exceptions: an unsupported type or decimal precision
        // is rejected here, before anything is created. Names may be up to 64 characters for
        // Access and 63 elsewhere.
        foreach (var c in columns) { if (c.Name.Length > (Access(destination.TipoDb) ? 64 : 63)) throw new InvalidDataException("Nombre de campo demasiado largo: " + c.Name); StorageType(c, destination.TipoDb); }
        // The filter is used only for a full database copy with applyFilter set; a node selection
        // or memory source ignores it. table stays empty for a memory source, which is read
        // without SQL.
        string table = input?.EscapeIdentifier(source.DatabaseInfo.NombreTablaBlks) ?? "", expression = memorySource is null && selectedBlocks is null && applyFilter ? PostgreSqlSqlNames.Prepare(input!, source.DatabaseInfo.NombreTablaBlks, source.WhereClause, schema) : null, where = string.IsNullOrWhiteSpace(expression) ? "" : $" WHERE ({expression})";
        // total is the selection size, the memory count, or a COUNT(*) over the filtered table.
        // sourceTotal keeps that number even if truncation later lowers total.
        long total = selectedBlocks?.Count ?? memorySource?.Count ?? System.Convert.ToInt64(input!.ExecuteScalar($"SELECT COUNT(*) FROM {table}{where}")), sourceTotal = total, copied = 0;
        // Only MDBFREE needs a shift plan; it can also change metadata origins and bounds. Other
        // targets get zero shifts and no truncation.
        FreeIndexPlan freeIndices = destination.TipoDb == BlockDatabaseType.MDBFREE
            ? PrepareFreeIndices(input!, table, where, keys, selectedBlocks, total, metadata, cancellation, confirmTruncation, memorySource)
            : new FreeIndexPlan(new long[3], total, false); total = freeIndices.Total;
        // work is the destination as actually written; for a new Access file it points at the
        // temporary file.
        DbBlkInfo work = Clone(destination); string? temporaryAccess = null; bool created = false, transactionStarted = false;
        try
        {
            // A missing Access file is built under a hidden random name in the same folder and
            // renamed at the end, so a failed run never leaves a half-built file under the
            // requested name. An existing file, which ValidateDestination allows only for MDBFREE,
            // is written in place, and only its table is cleaned up.
            if (Access(destination.TipoDb)) { string path = Path.GetFullPath(Path.Combine(destination.Directorio, destination.NombreDbBlks)); if (!File.Exists(path)) { temporaryAccess = Path.Combine(Path.GetDirectoryName(path)!, ".rm-convert-" + Guid.NewGuid().ToString("N") + ".mdb"); work.Directorio = Path.GetDirectoryName(temporaryAccess)!; work.NombreDbBlks = Path.GetFileName(temporaryAccess); CreateAccess(temporaryAccess, work.TipoDb); created = true; } }
            else
            {
                using DbConnection admin = OpenAdmin(destination);
                using (DbCommand exists = admin.CreateCommand())
                {
                    exists.CommandText = Postgres(destination.TipoDb) ? "SELECT COUNT(*) FROM pg_database WHERE datname=@name" : "SELECT COUNT(*) FROM information_schema.SCHEMATA WHERE SCHEMA_NAME=@name";
                    // Existence is checked through the catalog with a parameter, since CREATE
                    // DATABASE cannot take a parameter for the name.
                    var name = exists.CreateParameter(); name.ParameterName = "@name"; name.Value = destination.GeodataDb; exists.Parameters.Add(name); if (System.Convert.ToInt32(exists.ExecuteScalar()) == 0)
                    {
                        using DbCommand create = admin.CreateCommand(); create.CommandText = "CREATE DATABASE " + Quote(destination.GeodataDb, destination.TipoDb) + (Postgres(destination.TipoDb) ? " ENCODING 'UTF8' TEMPLATE template0" : " CHARACTER SET utf8mb4");
                        // If another session creates the database between the check and this
                        // statement, the duplicate-database errors are ignored (SQLSTATE 42P04 for
                        // PostgreSQL, error 1007 for MySQL/MariaDB).
                        try { create.ExecuteNonQuery(); }
                        catch (PostgresException ex) when (ex.SqlState == "42P04") { }
                        catch (MySqlException ex) when (ex.Number == 1007) { }
                    }
                }
            }
            // The output engine is disposed in the finally block below, so the verification step
            // later opens a fresh connection.
            DatabaseEngineBase output = CreateOutput(work);
            try
            {
                string outputTable = output.EscapeIdentifier(work.NombreTablaBlks);
                // For existing files and servers, an existing table or an entry already in the
                // registry (indice for MDBFREE, _blks_index otherwise) stops the run before
                // anything is created. The registry table is then created or extended. A temporary
                // Access file is new, so it skips these checks and gets its registry from
                // WriteMetadata.
                if (temporaryAccess is null) { if (output.TableExists(work.NombreTablaBlks)) throw new IOException("La tabla de destino ya existe: " + work.NombreTablaBlks); string registry = work.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index", nameColumn = work.TipoDb == BlockDatabaseType.MDBFREE ? "id" : "name_table"; if (output.TableExists(registry) && System.Convert.ToInt32(output.ExecuteScalar("SELECT COUNT(*) FROM " + output.EscapeIdentifier(registry) + " WHERE " + output.EscapeIdentifier(nameColumn) + "=" + output.ParameterPlaceholder("@name"), output.CreateParameter("@name", work.NombreTablaBlks))) > 0) throw new IOException("El modelo ya está registrado en " + registry + ": " + work.NombreTablaBlks); EnsureMetadataTable(output, work, metadata); }
                // In MDBFREE, key columns are LONG so the shifted indices fit. A copied id column
                // becomes a plain integer. Key columns are always NOT NULL, and other columns are
                // NOT NULL only when the source column is.
                var definitions = columns.Select(c => output.EscapeIdentifier(c.Name) + " " + (work.TipoDb == BlockDatabaseType.MDBFREE && keys.Contains(c) ? "LONG" : c.Name.Equals("id", StringComparison.OrdinalIgnoreCase) ? Access(work.TipoDb) ? "LONG" : "INTEGER" : StorageType(c, work.TipoDb)) + (!c.IsNullable || keys.Contains(c) ? " NOT NULL" : "")).ToList();
                // MDBFREE stores the 9-character string id produced during the copy. Other engines
                // get an identity column id1 first and an integer id column if the source had
                // none.
                if (work.TipoDb == BlockDatabaseType.MDBFREE) definitions.Add(output.EscapeIdentifier("id") + " VARCHAR(9) NOT NULL"); else { definitions.Insert(0, output.EscapeIdentifier("id1") + " " + IdentityType(work.TipoDb) + " UNIQUE"); if (!columns.Any(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase))) definitions.Add(output.EscapeIdentifier("id") + (Access(work.TipoDb) ? " LONG" : " INTEGER")); }
                // The primary key is the string id for MDBFREE and the three indices elsewhere.
                // created becomes true only once the table exists, so the clean-up has something
                // to drop.
                definitions.Add("PRIMARY KEY (" + (work.TipoDb == BlockDatabaseType.MDBFREE ? output.EscapeIdentifier("id") : string.Join(",", keys.Select(c => output.EscapeIdentifier(c.Name)))) + ")"); output.ExecuteNonQuery($"CREATE TABLE {outputTable} ({string.Join(",", definitions)})" + (work.TipoDb is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb ? " ENGINE=InnoDB" : "")); created = true;
                // A random index name avoids clashes with other block tables in the same database.
                if (work.TipoDb != BlockDatabaseType.MDBFREE) output.ExecuteNonQuery($"CREATE INDEX {output.EscapeIdentifier("rm_id_" + Guid.NewGuid().ToString("N"))} ON {outputTable} ({output.EscapeIdentifier("id")})");
                // Reported before copying starts, so the UI sees the total even if the first batch
                // is slow.
                progress?.Report(new("Copying", 0, total));
                if (memorySource is not null)
                {
                    using IDataReader reader = memorySource.OpenReader(columns);
                    copied = CopyRows(reader, output, work, columns, keys, total, cancellation, progress, selectedBlocks, freeIndices, sourceTotal);
                }
                else
                {
                    // The select uses the input engine's own connection. The token registration
                    // lets a long server query be cancelled while it runs.
                    using (IDbCommand select = input!.WriteConnection.CreateCommand())
                    {
                        // 300 seconds allows slow scans of large tables before the provider times
                        // out.
                        select.CommandTimeout = 300;
                        // The columns are selected explicitly in the order of columns, matching
                        // the ordinals CopyRows relies on.
                        select.CommandText = $"SELECT {string.Join(",", columns.Select(c => input.EscapeIdentifier(c.Name)))} FROM {table}{where}";
                        using CancellationTokenRegistration registration = RegisterCancellation(select, cancellation);
                        using IDataReader reader = select.ExecuteReader();
                        copied = CopyRows(reader, output, work, columns, keys, total, cancellation, progress, selectedBlocks, freeIndices, sourceTotal);
                    }
                }
                // Two checks: the rows written must equal the planned total, and a COUNT(*) on the
                // new table must agree, which catches rows the writer failed to store.
                cancellation.ThrowIfCancellationRequested(); if (copied != total || System.Convert.ToInt64(output.ExecuteScalar("SELECT COUNT(*) FROM " + outputTable)) != copied) throw new InvalidDataException("La cantidad de bloques ha cambiado durante la copia. Repita la conversión sin modificar el origen.");
                // transactionStarted is set before the metadata is written, so a failure from here
                // on also removes any registry row that was added.
                progress?.Report(new("Metadata", copied, total)); transactionStarted = true; WriteMetadata(output, work, metadata); EnsureAuxiliaryTables(output, work, columns);
            }
            finally { output?.Dispose(); }
            BlockInfo written;
            // The metadata is read back through a new connection, so the check sees what was
            // actually stored, not values held in memory.
            using (var verify = CreateOutput(work)) written = BlkTablesService.ReadBlockInformation(work, true, verify);
            // The complete original geometry is required for every engine, not merely MDBFREE output.
            if (written.SizeX != metadata.SizeX || written.SizeY != metadata.SizeY || written.SizeZ != metadata.SizeZ
                || written.OrigenX != metadata.OrigenX || written.OrigenY != metadata.OrigenY || written.OrigenZ != metadata.OrigenZ
                || written.RotationX != metadata.RotationX || written.RotationY != metadata.RotationY || written.RotationZ != metadata.RotationZ
                || written.GiroZ != metadata.GiroZ || written.ZonaUtm != metadata.ZonaUtm || written.Hemi != metadata.Hemi
                || written.IniX != metadata.IniX || written.IniY != metadata.IniY || written.IniZ != metadata.IniZ
                || written.FinX != metadata.FinX || written.FinY != metadata.FinY || written.FinZ != metadata.FinZ
                || written.FieldWeight != metadata.FieldWeight || written.FieldLithology != metadata.FieldLithology
                || written.FieldFactorVolume != metadata.FieldFactorVolume) throw new InvalidDataException("No se ha conservado la geometría del modelo.");
            // A last cancellation point before the Access file is renamed into place.
            cancellation.ThrowIfCancellationRequested();
            // The OLE DB pool is released so no pooled connection keeps the temporary file open
            // during the rename. File.Move does not overwrite, so a file that appeared meanwhile
            // raises an error instead of being replaced.
            if (temporaryAccess is not null) { OleDbConnection.ReleaseObjectPool(); File.Move(temporaryAccess, Path.GetFullPath(Path.Combine(destination.Directorio, destination.NombreDbBlks))); }
            // The destination is now complete, so the clean-up must no longer delete it.
            created = false;
            progress?.Report(new("Completed", copied, total));
            // The third value is the number of source blocks left out, which is non-zero only
            // after a confirmed MDBFREE truncation.
            return new BlockDatabaseConversionResult(destination, copied, sourceTotal - copied);
        }
        catch (Exception error)
        {
            // Nothing is removed unless this run created it, so an existing table or file that
            // caused the failure is left alone.
            if (created)
            {
                try
                {
                    // The pool is released first so the delete is not blocked by a pooled handle
                    // on the temporary file.
                    if (temporaryAccess is not null) { OleDbConnection.ReleaseObjectPool(); File.Delete(temporaryAccess); }
                    else
                    {
                        // Clean-up opens its own connection because the output engine was already
                        // disposed.
                        using var output = CreateOutput(destination); string registry = destination.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index", nameColumn = destination.TipoDb == BlockDatabaseType.MDBFREE ? "id" : "name_table";
                        // The registry row is deleted only if metadata writing had started; before
                        // that, the row, if any, belongs to someone else.
                        if (transactionStarted && output.TableExists(registry)) output.ExecuteNonQuery("DELETE FROM " + output.EscapeIdentifier(registry) + " WHERE " + output.EscapeIdentifier(nameColumn) + "=" + output.ParameterPlaceholder("@name"), output.CreateParameter("@name", destination.NombreTablaBlks));
                        // Dropping the table also removes the rows already copied.
                        output.ExecuteNonQuery("DROP TABLE " + output.EscapeIdentifier(destination.NombreTablaBlks));
                    }
                }
                catch (Exception cleanup) { throw new AggregateException("La conversión falló y no se pudo eliminar el destino incompleto: " + (temporaryAccess ?? destination.GeodataDb + "." + destination.NombreTablaBlks), error, cleanup); }
            }
            // If cancellation was requested, the caller gets OperationCanceledException instead of
            // whatever the cancelled operation threw.
            cancellation.ThrowIfCancellationRequested();
            // throw; keeps the original exception and stack trace.
            throw;
        }
    }
    /// <summary>
    /// Builds a default table name from the block sizes. Sizes 5, 5 and 10 give blks_5x5x10, and
    /// 2.5 becomes 2_5. Any non-finite or non-positive size falls back to plain blks.
    /// </summary>
    public static string SuggestedTableName(BlockInfo metadata)
    {
        float[] steps = [metadata.SizeX, metadata.SizeY, metadata.SizeZ];
        return steps.Any(s => !float.IsFinite(s) || s <= 0) ? "blks" : "blks_" + string.Join("x", steps.Select(s => s.ToString("0.#########", CultureInfo.InvariantCulture).Replace('.', '_')));
    }
    /// <summary>
    /// Rejects destinations the converter cannot create: unsupported types, bad table names,
    /// invalid Access paths, and server targets without a database name, host or user, or with a
    /// port outside 1..65535. These checks run before any connection is opened.
    /// </summary>
    public static void ValidateDestination(DbBlkInfo info)
    {
        // Only these five destination types have storage rules in StorageType and IdentityType.
        if (info.TipoDb is not (BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE or BlockDatabaseType.MySql or BlockDatabaseType.MariaDb or BlockDatabaseType.PostgreSql)) throw new ArgumentException("Formato de destino no admitido."); bool free = info.TipoDb == BlockDatabaseType.MDBFREE;
        // MDBFREE names must start with blk and may contain uppercase letters; other engines allow
        // only lowercase. The pattern allows at most 63 characters, and names of the registry and
        // SQL tables are reserved for every engine.
        if (free && !info.NombreTablaBlks.StartsWith("blk", StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("El nombre de tabla MDBFREE debe empezar por blk (por ejemplo, blks_5x5x10)."); if (!Regex.IsMatch(info.NombreTablaBlks, free ? "^[a-zA-Z][a-zA-Z0-9_]{0,62}$" : "^[a-z][a-z0-9_]{0,62}$") || info.NombreTablaBlks.ToLowerInvariant() is "indice" or "sql" or "_blks_sqls" or "_blks_index" or "blks_index") throw new ArgumentException("El nombre de tabla debe empezar por una letra minúscula y contener letras minúsculas, números o guiones bajos (máximo 63).");
        // The Access file name must be a bare .mdb name in an existing folder. An existing file is
        // accepted only for MDBFREE, and only when the schema reader reports the file as MDBFREE,
        // so another table can be added to it.
        if (Access(info.TipoDb)) { if (Path.GetFileName(info.NombreDbBlks) != info.NombreDbBlks || !info.NombreDbBlks.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) || !Directory.Exists(info.Directorio)) throw new ArgumentException("Seleccione un archivo .mdb nuevo en una carpeta existente."); string path = Path.Combine(info.Directorio, info.NombreDbBlks); if (File.Exists(path) && (info.TipoDb != BlockDatabaseType.MDBFREE || !AccessBlockSchemaReader.GetMdbBlockFormat(path).Equals("MDBFREE", StringComparison.OrdinalIgnoreCase))) throw new IOException("El archivo de destino ya existe. Solo MDBFREE permite añadir otra tabla a un archivo existente."); }
        else { if (string.IsNullOrWhiteSpace(info.GeodataDb) || info.GeodataDb.Any(char.IsControl) || Encoding.UTF8.GetByteCount(info.GeodataDb) > (Postgres(info.TipoDb) ? 63 : 64)) throw new ArgumentException("El yacimiento debe tener un nombre BD_GEODATA válido."); if (string.IsNullOrWhiteSpace(info.Conexion.Host) || string.IsNullOrWhiteSpace(info.Conexion.User)) throw new ArgumentException("Indique servidor y usuario."); if (!string.IsNullOrWhiteSpace(info.Conexion.Port) && (!int.TryParse(info.Conexion.Port, out var port) || port is < 1 or > 65535)) throw new ArgumentException("Puerto inválido."); }
    }
    /// <summary>
    /// Opens a connection not tied to the target database: PostgreSQL connects to the postgres
    /// maintenance database, and MySQL connects with no database set. Pooling is off, so disposing
    /// closes the session.
    /// </summary>
    private static DbConnection OpenAdmin(DbBlkInfo info)
    {
        DbConnection connection;
        if (Postgres(info.TipoDb))
        {
            NpgsqlConnectionStringBuilder builder = new() { Host = info.Conexion.Host, Username = info.Conexion.User, Password = info.Conexion.Password, Database = "postgres", Pooling = false };
            // int.Parse cannot fail here for a destination that passed ValidateDestination's port
            // check.
            if (!string.IsNullOrWhiteSpace(info.Conexion.Port)) builder.Port = int.Parse(info.Conexion.Port);
            connection = new NpgsqlConnection(builder.ConnectionString);
        }
        else
        {
            MySqlConnectionStringBuilder builder = new() { Server = info.Conexion.Host, UserID = info.Conexion.User, Password = info.Conexion.Password, Pooling = false };
            if (!string.IsNullOrWhiteSpace(info.Conexion.Port)) builder.Port = uint.Parse(info.Conexion.Port);
            connection = new MySqlConnection(builder.ConnectionString);
        }
        // The connection is disposed if Open fails, so a failed login does not leak the object.
        try { connection.Open(); return connection; } catch { connection.Dispose(); throw; }
    }
    /// <summary>
    /// Builds the output engine. Access goes through the factory from DbBlkInfo alone. Server
    /// engines get a connection to the target database with pooling off, passed to the factory
    /// through a callback that returns it.
    /// </summary>
    private static DatabaseEngineBase CreateOutput(DbBlkInfo info)
    {
        if (Access(info.TipoDb))
            return (DatabaseEngineBase)DatabaseEngineFactory.Create(info);

        DbConnection connection;
        if (Postgres(info.TipoDb))
        {
            NpgsqlConnectionStringBuilder builder = new()
            {
                Host = info.Conexion.Host,
                Username = info.Conexion.User,
                Password = info.Conexion.Password,
                Database = info.GeodataDb,
                Pooling = false
            };
            if (!string.IsNullOrWhiteSpace(info.Conexion.Port))
                builder.Port = int.Parse(info.Conexion.Port);
            connection = new NpgsqlConnection(builder.ConnectionString);
        }
        else
        {
            MySqlConnectionStringBuilder builder = new()
            {
                Server = info.Conexion.Host,
                UserID = info.Conexion.User,
                Password = info.Conexion.Password,
                Database = info.GeodataDb,
                Pooling = false
            };
            if (!string.IsNullOrWhiteSpace(info.Conexion.Port))
                builder.Port = uint.Parse(info.Conexion.Port);
            connection = new MySqlConnection(builder.ConnectionString);
        }

        // The callback returns the same connection object every time it is called.
        return (DatabaseEngineBase)DatabaseEngineFactory.Create(info, _ => connection);
    }
    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    private static void CreateAccess(string path, BlockDatabaseType type)
    {
        dynamic? catalog = null;
        dynamic? connection = null;

        try
        {
            Type catalogType = Type.GetTypeFromProgID("ADOX.Catalog")
                ?? throw new InvalidOperationException("ADOX no está instalado.");
            catalog = Activator.CreateInstance(catalogType);

            OleDbConnectionStringBuilder text = new()
            {
                Provider = "Microsoft.ACE.OLEDB.12.0",
                DataSource = path
            };

            // The Jet engine type property is set only for MDBFREE; plain MDB files use the
            // provider's default format.
            if (type == BlockDatabaseType.MDBFREE)
                text["Jet OLEDB:Engine Type"] = 5;

            // Create writes the file and leaves a connection open on it; closing that connection
            // releases the file.
            catalog.Create(text.ConnectionString);
            connection = catalog.ActiveConnection;
            connection.Close();
        }
        finally
        {
            // Both COM objects are released even if Create fails, so no RCW keeps the file or the
            // provider loaded.
            if (connection is not null && Marshal.IsComObject(connection))
                Marshal.FinalReleaseComObject(connection);

            if (catalog is not null && Marshal.IsComObject(catalog))
                Marshal.FinalReleaseComObject(catalog);
        }
    }
    /// <summary>
    /// Quotes a database name for CREATE DATABASE by doubling the quote character: a"b becomes
    /// "a""b" on PostgreSQL, and a`b becomes `a``b` on MySQL.
    /// </summary>
    private static string Quote(string value, BlockDatabaseType type) => Postgres(type) ? "\"" + value.Replace("\"", "\"\"") + "\"" : "`" + value.Replace("`", "``") + "`";
    /// <summary>
    /// Maps a column's CLR type to a DDL type for the destination engine. An unsupported type or
    /// decimal precision raises NotSupportedException, which ConvertCore uses to reject the schema
    /// early.
    /// </summary>
    internal static string StorageType(DbColumnInfo c, BlockDatabaseType type)
    { bool a = Access(type), p = Postgres(type); var t = c.DataType;
        // MDBFREE text is always VARCHAR, capped at 255, with 255 used when the length is unknown.
        // Plain Access uses VARCHAR only for lengths from 1 to 255 and LONGTEXT otherwise.
        // PostgreSQL uses TEXT and MySQL uses LONGTEXT.
        if (t == typeof(string) || t == typeof(char)) { if (type == BlockDatabaseType.MDBFREE) return $"VARCHAR({(c.MaxLength is > 0 and <= 255 ? c.MaxLength : 255)})"; return a ? c.MaxLength is > 0 and <= 255 ? $"VARCHAR({c.MaxLength})" : "LONGTEXT" : p ? "TEXT" : "LONGTEXT"; }
        // Access uses DECIMAL(19,0) for 64-bit integers, and ulong needs DECIMAL(20,0) on every
        // engine to hold its full range.
        if (t == typeof(bool)) return a ? "BIT" : "BOOLEAN"; if (t == typeof(byte) || t == typeof(sbyte) || t == typeof(short)) return "SMALLINT"; if (t == typeof(int) || t == typeof(ushort)) return a ? "LONG" : "INTEGER"; if (t == typeof(long) || t == typeof(uint)) return a ? "DECIMAL(19,0)" : "BIGINT"; if (t == typeof(ulong)) return "DECIMAL(20,0)"; if (t == typeof(float)) return a ? "SINGLE" : p ? "REAL" : "FLOAT"; if (t == typeof(double)) return p ? "DOUBLE PRECISION" : "DOUBLE";
        // A decimal column must have a declared precision so values are not rounded. The limit is
        // 28 for Access and 65 elsewhere, and the scale must lie between 0 and the precision; for
        // example, precision 10 with scale 3 gives DECIMAL(10,3).
        if (t == typeof(decimal)) { if (c.NumericPrecision is not > 0) throw new NotSupportedException("El campo decimal necesita una precisión declarada para convertirlo sin redondeos: " + c.Name); int precision = c.NumericPrecision.Value, scale = DecimalScale(c); if (precision > (a ? 28 : 65) || scale < 0 || scale > precision) throw new NotSupportedException("Precisión decimal no admitida: " + c.Name); return $"DECIMAL({precision},{scale})"; }
        // MySQL stores Guid as CHAR(36), which is why ParameterType sends it as a string there.
        if (t == typeof(DateTime)) return a ? "DATETIME" : p ? "TIMESTAMP WITHOUT TIME ZONE" : "DATETIME(6)"; if (t == typeof(Guid)) return a ? "GUID" : p ? "UUID" : "CHAR(36)"; if (t == typeof(byte[])) return a ? "LONGBINARY" : p ? "BYTEA" : "LONGBLOB";
        throw new NotSupportedException("Tipo de campo no admitido para la conversión: " + c.Name + " (" + t.Name + ")");
    }
    /// <summary>
    /// A missing scale counts as 0, so the column is treated as an integer decimal.
    /// </summary>
    private static int DecimalScale(DbColumnInfo column) => column.NumericScale ?? 0;
    /// <summary>
    /// Returns how far to move one axis so its indices fit in 1..999. When the range already fits
    /// it returns 0. Otherwise it centres the range: minimum 0 and maximum 998 give (1000 - 998) /
    /// 2 - 0 = 1, so the indices span 1..999. A range wider than 998 raises an error.
    /// </summary>
    private static long FreeIndexShift(long minimum, long maximum)
    {
        if (maximum - minimum > 998) throw new InvalidDataException("No se puede exportar a MDBFREE: los índices de cada eje deben caber entre 1 y 999 (máximo − mínimo ≤ 998). No se ha creado el destino."); return minimum < 1 || maximum > 999 ? (1000 - (maximum - minimum)) / 2 - minimum : 0;
    }
    /// <summary>
    /// Scans the source keys to find each axis's minimum and maximum, then derives the per-axis
    /// shifts. When an axis is too wide it counts the blocks that would survive and asks
    /// confirmTruncation. It also rewrites the metadata origin and bounds so the moved indices
    /// still map to the same coordinates.
    /// </summary>
    private static FreeIndexPlan PrepareFreeIndices(DatabaseEngineBase input, string table, string where, DbColumnInfo[] keys, HashSet<BlockDatabaseKey>? selected, long total, BlockInfo metadata, CancellationToken cancellation, Func<BlockDatabaseTruncation, bool>? confirmTruncation, BlockDatabaseMemorySource? memorySource = null)
    {
        // Nothing to copy, so no shift and no scan.
        if (total == 0) return new FreeIndexPlan(new long[3], 0, false);
        long[] minimum = [long.MaxValue, long.MaxValue, long.MaxValue], maximum = [long.MinValue, long.MinValue, long.MinValue]; long count = 0;
        var remaining = selected is null ? null : new HashSet<BlockDatabaseKey>(selected);
        // The keys come from the same filtered query, or from the memory source, as the copy will
        // use. Each key must be a whole number and not null. The selection and duplicate rules
        // match CopyRows, so count here equals expected there when the source has not changed.
        using (IDbCommand? select = input?.WriteConnection.CreateCommand()) { if (select is not null) { select.CommandTimeout = 300; select.CommandText = $"SELECT {string.Join(",", keys.Select(c => input!.EscapeIdentifier(c.Name)))} FROM {table}{where}"; } using CancellationTokenRegistration registration = RegisterCancellation(select, cancellation); using IDataReader reader = memorySource?.OpenReader(keys) ?? select!.ExecuteReader(); while (reader.Read()) { cancellation.ThrowIfCancellationRequested(); int[] values = new int[3]; for (int i = 0; i < 3; i++) { if (reader.IsDBNull(i)) throw new InvalidDataException("Índice de bloque nulo."); var number = System.Convert.ToDecimal(reader.GetValue(i), CultureInfo.InvariantCulture); if (number != decimal.Truncate(number)) throw new InvalidDataException("Índice de bloque no entero."); values[i] = (int)number; } var key = new BlockDatabaseKey(values[0], values[1], values[2]); if (selected is not null) { if (!selected.Contains(key)) continue; if (!remaining!.Remove(key)) throw new InvalidDataException("Hay índices de bloque duplicados en la tabla de origen."); } count++; for (int a = 0; a < 3; a++) { minimum[a] = Math.Min(minimum[a], values[a]); maximum[a] = Math.Max(maximum[a], values[a]); }
            }
        }
        // If the key scan finds a different count than the earlier COUNT or selection size, the
        // source changed or some selected blocks are missing from it.
        if (count != total) throw new InvalidDataException("La cantidad de bloques ha cambiado o faltan bloques del nodo. Repita la conversión sin modificar el origen.");
        if (count == 0) return new FreeIndexPlan(new long[3], 0, false); bool truncate = Enumerable.Range(0, 3).Any(axis => maximum[axis] - minimum[axis] > 998);
        // Without a callback truncation cannot be confirmed, so FreeIndexShift is called only to
        // raise its range error for the too-wide axis.
        if (truncate && confirmTruncation is null) for (int a = 0; a < 3; a++) FreeIndexShift(minimum[a], maximum[a]);
        // A too-wide axis is centred on 500: minimum 0 and maximum 1999 give 500 - (0 + 999) =
        // -499, so source indices 500 through 1498 land on 1..999 and the rest are cut.
        long[] shifts = [.. Enumerable.Range(0, 3).Select(axis => maximum[axis] - minimum[axis] > 998 ? 500 - (minimum[axis] + (maximum[axis] - minimum[axis]) / 2) : FreeIndexShift(minimum[axis], maximum[axis]))]; long retained = total;
        // A second pass counts how many selected blocks fall inside 1..999 on all three axes after
        // shifting. The callback gets the total and that count, and a false reply cancels the
        // export as an OperationCanceledException.
        if (truncate) { retained = 0; using (IDbCommand? count_command = input?.WriteConnection.CreateCommand()) { if (count_command is not null) { count_command.CommandTimeout = 300; count_command.CommandText = $"SELECT {string.Join(",", keys.Select(c => input!.EscapeIdentifier(c.Name)))} FROM {table}{where}"; } using CancellationTokenRegistration registration = RegisterCancellation(count_command, cancellation); using IDataReader counter = memorySource?.OpenReader(keys) ?? count_command!.ExecuteReader(); while (counter.Read()) { cancellation.ThrowIfCancellationRequested(); var source = new BlockDatabaseKey(System.Convert.ToInt32(counter[0]), System.Convert.ToInt32(counter[1]), System.Convert.ToInt32(counter[2])); if (selected is null || selected.Contains(source)) if (new[] { source.X + shifts[0], source.Y + shifts[1], source.Z + shifts[2] }.All(value => value is >= 1 and <= 999)) retained++; } } if (!confirmTruncation!(new BlockDatabaseTruncation(total, retained))) throw new OperationCanceledException("Exportación truncada cancelada."); cancellation.ThrowIfCancellationRequested(); }
        float[] origin = [metadata.OrigenX, metadata.OrigenY, metadata.OrigenZ], sizes = [metadata.SizeX, metadata.SizeY, metadata.SizeZ]; double[] ini = [metadata.IniX, metadata.IniY, metadata.IniZ], end = [metadata.FinX, metadata.FinY, metadata.FinZ];
        // Axes with no shift are left as they are. Elsewhere the origin moves back by shift ×
        // block size, so a shifted index still points at the same world coordinate, and the bounds
        // become the new index range clamped to 1..999.
        for (int axis = 0; axis < 3; axis++) { if (shifts[axis] == 0 && maximum[axis] - minimum[axis] <= 998) continue; origin[axis] = (float)(origin[axis] - (double)shifts[axis] * sizes[axis]); if (!float.IsFinite(origin[axis])) throw new InvalidDataException("El origen ajustado no se puede representar en MDBFREE."); ini[axis] = Math.Max(1, minimum[axis] + shifts[axis]); end[axis] = Math.Min(999, maximum[axis] + shifts[axis]); }
        // The metadata object is changed in place; it is ConvertCore's clone, and WriteMetadata
        // later stores these adjusted values.
        metadata.OrigenX = origin[0]; metadata.OrigenY = origin[1]; metadata.OrigenZ = origin[2]; metadata.IniX = ini[0]; metadata.IniY = ini[1]; metadata.IniZ = ini[2]; metadata.FinX = end[0]; metadata.FinY = end[1]; metadata.FinZ = end[2]; return new FreeIndexPlan(shifts, retained, truncate);
    }
    /// <summary>
    /// Gives the writer a DbType that matches StorageType for each column: 64-bit integers are sent
    /// as Decimal to Access, and Guid is sent as a string to MySQL/MariaDB.
    /// </summary>
    private static DbType ParameterType(Type type, BlockDatabaseType target) => type == typeof(string) || type == typeof(char) ? DbType.String : type == typeof(bool) ? DbType.Boolean : type == typeof(byte) ? DbType.Byte : type == typeof(sbyte) || type == typeof(short) ? DbType.Int16 : type == typeof(int) || type == typeof(ushort) ? DbType.Int32 : type == typeof(long) || type == typeof(uint) ? Access(target) ? DbType.Decimal : DbType.Int64 : type == typeof(decimal) || type == typeof(ulong) ? DbType.Decimal : type == typeof(float) ? DbType.Single : type == typeof(double) ? DbType.Double : type == typeof(DateTime) ? DbType.DateTime : type == typeof(Guid) ? target is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb ? DbType.String : DbType.Guid : DbType.Binary;
    /// <summary>
    /// Lists the registry fields for one table. MDBFREE uses its legacy names, some with spaces,
    /// and the table name goes under id; other engines use underscore names. The rotation, turn,
    /// UTM zone and hemisphere fields share one name on every engine.
    /// </summary>
    private static List<(string Name, object Value)> MetadataFields(DbBlkInfo destination, BlockInfo m)
    { bool free = destination.TipoDb == BlockDatabaseType.MDBFREE; List<(string Name, object Value)> fields = [(free ? "id" : "name_table", destination.NombreTablaBlks), (free ? "origenx" : "origen_x", m.OrigenX), (free ? "origeny" : "origen_y", m.OrigenY), (free ? "origenz" : "origen_z", m.OrigenZ), (free ? "sizex" : "size_x", m.SizeX), (free ? "sizey" : "size_y", m.SizeY), (free ? "sizez" : "size_z", m.SizeZ), (free ? "campo peso" : "campo_peso", m.FieldWeight), (free ? "factor volumen" : "factor_volumen", m.FieldFactorVolume), (free ? "campo lito" : "campo_lito", m.FieldLithology), (free ? "ini blkx" : "inix", m.IniX), (free ? "ini blky" : "iniy", m.IniY), (free ? "ini blkz" : "iniz", m.IniZ), (free ? "fin blkx" : "finx", m.FinX), (free ? "fin blky" : "finy", m.FinY), (free ? "fin blkz" : "finz", m.FinZ), ("rotation_x", m.RotationX), ("rotation_y", m.RotationY), ("rotation_z", m.RotationZ), ("giroz", m.GiroZ), ("zonautm", m.ZonaUtm), ("hemi", m.Hemi)]; return fields; }
    /// <summary>
    /// The auto-numbered column type for each engine. The UNIQUE or PRIMARY KEY clause is added by
    /// the caller.
    /// </summary>
    private static string IdentityType(BlockDatabaseType type) => Access(type) ? "COUNTER" : Postgres(type) ? "SERIAL NOT NULL" : "INTEGER NOT NULL AUTO_INCREMENT";
    /// <summary>
    /// The full column set of the _blks_index registry for non-MDBFREE targets. Missing columns are
    /// added to older registries, so new columns must be added here.
    /// </summary>
    private static List<(string Name, string Type)> ModernMetadataColumns(BlockDatabaseType type)
    {
        string real = Access(type) ? "SINGLE" : Postgres(type) ? "REAL" : "FLOAT", number = Access(type) ? "LONG" : "INTEGER";
        string precise = Postgres(type) ? "DOUBLE PRECISION" : "DOUBLE";
        List<(string, string)> columns = [("id", IdentityType(type)), ("name_table", "VARCHAR(100)"), ("type", "SMALLINT")];
        columns.AddRange(new[] { "origen_x", "origen_y", "origen_z", "size_x", "size_y", "size_z", "rotation_x", "rotation_y", "rotation_z" }.Select(n => (n, real)));
        columns.AddRange(new[] { "ini_blk_x", "ini_blk_y", "ini_blk_z", "fin_blk_x", "fin_blk_y", "fin_blk_z" }.Select(n => (n, number)));
        columns.AddRange(new[] { "inix", "iniy", "iniz", "finx", "finy", "finz" }.Select(n => (n, precise))); columns.AddRange(new[] { ("giroz", real), ("zonautm", "SMALLINT"), ("hemi", "VARCHAR(1)"), ("campo_peso", "VARCHAR(100)"), ("campo_txt", "VARCHAR(100)"), ("campo_lito", "VARCHAR(100)"), ("factor_volumen", "VARCHAR(100)") }); return columns;
    }
    /// <summary>
    /// Creates the companion tables expected next to a block table if they are missing: SQL for
    /// MDBFREE, _blks_sqls for the other engines, and also _descriptions for plain MDB. An existing
    /// table is never changed.
    /// </summary>
    private static void EnsureAuxiliaryTables(IDatabaseEngine engine, DbBlkInfo destination, DbColumnInfo[] columns)
    { string c(string name) => engine.EscapeIdentifier(name);
        if (destination.TipoDb == BlockDatabaseType.MDBFREE) { if (!engine.TableExists("SQL")) engine.ExecuteNonQuery($"CREATE TABLE {c("SQL")} ({c("ID")} COUNTER PRIMARY KEY,{c("BLKNOMBRE")} VARCHAR(100),{c("NOMBRE")} VARCHAR(100),{c("SQL")} VARCHAR(255))"); return; }
        if (!engine.TableExists("_blks_sqls")) engine.ExecuteNonQuery($"CREATE TABLE {c("_blks_sqls")} ({c("id")} {IdentityType(destination.TipoDb)} PRIMARY KEY,{c("name_table")} VARCHAR(100),{c("name_sql")} VARCHAR(100),{c("sql_text")} {(Postgres(destination.TipoDb)?"TEXT":"LONGTEXT")})");
        // _descriptions has one VARCHAR(250) column per copied field other than the keys, id and
        // name_table. It gets one row holding this table's name, but only when the table is
        // created here.
        if (destination.TipoDb == BlockDatabaseType.MDB && !engine.TableExists("_descriptions"))
        { var fields = new List<string> { c("id") + " COUNTER PRIMARY KEY", c("name_table") + " VARCHAR(250)" }; fields.AddRange(columns.Where(column => !new[] { "id", "idx", "idy", "idz", "name_table" }.Contains(column.Name, StringComparer.OrdinalIgnoreCase)).Select(column => c(column.Name) + " VARCHAR(250)")); engine.ExecuteNonQuery($"CREATE TABLE {c("_descriptions")} ({string.Join(",", fields)})"); engine.ExecuteNonQuery($"INSERT INTO {c("_descriptions")} ({c("name_table")}) VALUES (?)", engine.CreateParameter("@table", destination.NombreTablaBlks)); }
    }
    /// <summary>
    /// Makes sure the registry table exists with every expected column. It adds missing columns,
    /// does not drop any, and accepts the older campo_factor_volumen in place of factor_volumen.
    /// </summary>
    private static void EnsureMetadataTable(IDatabaseEngine engine, DbBlkInfo destination, BlockInfo m)
    {
        if (destination.TipoDb != BlockDatabaseType.MDBFREE)
        {
            List<(string Name, string Type)> columns = ModernMetadataColumns(destination.TipoDb);
            // On an existing registry only columns that are missing are added; an added id column
            // gets UNIQUE, since ADD COLUMN cannot declare a second primary key.
            if (engine.TableExists("_blks_index")) { var current = engine.GetTableSchema("_blks_index"); foreach (var field in columns) if (!current.Any(c => c.Name.Equals(field.Item1, StringComparison.OrdinalIgnoreCase))) { if (field.Item1 == "factor_volumen" && current.Any(c => c.Name.Equals("campo_factor_volumen", StringComparison.OrdinalIgnoreCase))) continue; engine.ExecuteNonQuery($"ALTER TABLE {engine.EscapeIdentifier("_blks_index")} ADD COLUMN {engine.EscapeIdentifier(field.Item1)} {field.Item2}" + (field.Item1 == "id" ? " UNIQUE" : "")); } }
            else
            {
                string names = string.Join(",", columns.Select(f => engine.EscapeIdentifier(f.Item1) + " " + f.Item2 + (f.Item1 == "id" ? " PRIMARY KEY" : "")));
                engine.ExecuteNonQuery($"CREATE TABLE {engine.EscapeIdentifier("_blks_index")} ({names})");
            }
            // Non-MDBFREE targets are done; from here on the destination is MDBFREE, so the
            // registry is the indice table.
            return;
        }
        // MDBFREE registry columns get their types from the runtime type of each metadata value
        // through StorageType, with strings limited to 255 characters.
        var fields = MetadataFields(destination, m); string table = engine.EscapeIdentifier(destination.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index");
        // An existing indice table gains only the fields it does not have yet.
        if (engine.TableExists(destination.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index"))
        { var current = engine.GetTableSchema(destination.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index"); foreach (var field in fields) if (!current.Any(c => c.Name.Equals(field.Name, StringComparison.OrdinalIgnoreCase))) { if (field.Name == "factor_volumen" && current.Any(c => c.Name.Equals("campo_factor_volumen", StringComparison.OrdinalIgnoreCase))) continue; engine.ExecuteNonQuery($"ALTER TABLE {table} ADD COLUMN {engine.EscapeIdentifier(field.Name)} " + StorageType(new DbColumnInfo { Name = field.Name, DataType = field.Value.GetType(), MaxLength = 255 }, destination.TipoDb)); } }
        else { var definitions = string.Join(",", fields.Select(f => engine.EscapeIdentifier(f.Name) + " " + (f.Name == "name_table" && !Access(destination.TipoDb) ? "VARCHAR(63) NOT NULL PRIMARY KEY" : StorageType(new DbColumnInfo { Name = f.Name, DataType = f.Value.GetType(), MaxLength = 255 }, destination.TipoDb)))); engine.ExecuteNonQuery($"CREATE TABLE {(Access(destination.TipoDb) ? "" : "IF NOT EXISTS ")}{table} ({definitions})"); }
    }
    /// <summary>
    /// Inserts one registry row for the new table. For Access it first ensures the registry table
    /// itself exists, which covers a newly created temporary file.
    /// </summary>
    private static void WriteMetadata(IDatabaseEngine engine, DbBlkInfo destination, BlockInfo m)
    { bool free = destination.TipoDb == BlockDatabaseType.MDBFREE; if (Access(destination.TipoDb)) EnsureMetadataTable(engine, destination, m); var fields = MetadataFields(destination, m);
        if (!free)
        {
            // A stored type of 0 is written as 1.
            fields.Add(("type", m.Type == 0 ? (short)1 : m.Type));
            using IDataReader bounds = engine.ExecuteReader($"SELECT MIN({engine.EscapeIdentifier("idx")}),MIN({engine.EscapeIdentifier("idy")}),MIN({engine.EscapeIdentifier("idz")})," +
                $"MAX({engine.EscapeIdentifier("idx")}),MAX({engine.EscapeIdentifier("idy")}),MAX({engine.EscapeIdentifier("idz")}) FROM {engine.EscapeIdentifier(destination.NombreTablaBlks)}");
            if (bounds.Read()) { string[] names = ["ini_blk_x", "ini_blk_y", "ini_blk_z", "fin_blk_x", "fin_blk_y", "fin_blk_z"]; for (int i = 0; i < names.Length; i++) fields.Add((names[i], bounds.IsDBNull(i) ? DBNull.Value : bounds.GetValue(i))); }
        }
        // Each field name is replaced by the registry column's exact spelling, so the insert
        // matches the existing case, and factor_volumen goes to campo_factor_volumen when only the
        // older column exists.
        if (!Access(destination.TipoDb))
        { var schema = engine.GetTableSchema("_blks_index"); fields = [.. fields.Select(f => { DbColumnInfo? column = schema.SingleOrDefault(c => c.Name.Equals(f.Name, StringComparison.OrdinalIgnoreCase)); if (column is null && f.Name == "factor_volumen") column = schema.SingleOrDefault(c => c.Name.Equals("campo_factor_volumen", StringComparison.OrdinalIgnoreCase)); return (column?.Name ?? f.Name, f.Value); })]; }
        // Every value is passed as a parameter, and only the column names are part of the SQL
        // text.
        string table = engine.EscapeIdentifier(free ? "indice" : "_blks_index"); engine.ExecuteNonQuery($"INSERT INTO {table} ({string.Join(",", fields.Select(f => engine.EscapeIdentifier(f.Name)))}) VALUES ({string.Join(",", fields.Select((_, i) => engine.ParameterPlaceholder("@p" + i)))})", fields.Select((f, i) => engine.CreateParameter("@p" + i, f.Value)));
    }
    /// <summary>
    /// Result of MDBFREE planning: per-axis index shifts, the number of blocks that will be
    /// written, and whether out-of-range blocks must be dropped.
    /// </summary>
    private sealed record FreeIndexPlan(long[] Shifts, long Total, bool Truncated);
    /// <summary>
    /// Creates an empty block table from a plan, with its registry row, auxiliary tables and
    /// indexes. It follows the same temporary-file and drop-on-failure pattern as ConvertCore and
    /// returns a result with zero rows.
    /// </summary>
    internal static BlockDatabaseConversionResult CreateEmpty(BlockTablePlan plan, DbBlkInfo destination, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        ValidateDestination(destination);
        // Validation returns the final column list for the target engine; every name used below
        // comes from it.
        var columns = BlockTableDefinition.Validate(plan, destination.TipoDb, true);
        var source = plan.Original;
        var work = Clone(destination);
        bool access = Access(destination.TipoDb);
        // committed is true only while a new table exists on a server or in an existing file that
        // the catch block must drop.
        bool committed = false;
        string? temporary = null;
        try
        {
            if (access)
            {
                // A missing Access file is built under a hidden name in the destination folder.
                // Only the file name changes in work, because the folder is the same.
                if (!File.Exists(Path.Combine(destination.Directorio, destination.NombreDbBlks)))
                {
                    temporary = Path.Combine(destination.Directorio, ".rm_empty_" + Guid.NewGuid().ToString("N") + ".mdb");
                    work.NombreDbBlks = Path.GetFileName(temporary);
                    CreateAccess(temporary, destination.TipoDb);
                }
            }
            else
            {
                // Same database existence check and creation as ConvertCore. Here a
                // duplicate-database error from a concurrent creation is not ignored.
                using var admin = OpenAdmin(destination);
                using var exists = admin.CreateCommand();
                exists.CommandText = Postgres(destination.TipoDb)
                    ? "SELECT COUNT(*) FROM pg_database WHERE datname=@name"
                    : "SELECT COUNT(*) FROM information_schema.SCHEMATA WHERE SCHEMA_NAME=@name";
                var name = exists.CreateParameter();
                name.ParameterName = "@name";
                name.Value = destination.GeodataDb;
                exists.Parameters.Add(name);
                if (System.Convert.ToInt64(exists.ExecuteScalar()) == 0)
                {
                    // The name parameter is removed because CREATE DATABASE takes the name inline
                    // through Quote.
                    exists.Parameters.Clear();
                    exists.CommandText = "CREATE DATABASE " + Quote(destination.GeodataDb, destination.TipoDb) +
                        (Postgres(destination.TipoDb) ? " ENCODING 'UTF8' TEMPLATE template0" : " CHARACTER SET utf8mb4");
                    exists.ExecuteNonQuery();
                }
            }

            // All DDL and checks share one output connection, which is disposed before the
            // temporary file is moved.
            using (var output = CreateOutput(work))
            {
                string q(string s) => output.EscapeIdentifier(s);
                string outputTable = q(work.NombreTablaBlks);
                // The error messages in this method are resource-style keys, not display text.
                if (output.TableExists(work.NombreTablaBlks)) throw new ArgumentException("TableDestinationExists");
                string registry = work.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index";
                string nameColumn = work.TipoDb == BlockDatabaseType.MDBFREE ? "id" : "name_table";
                // The registry lookup uses BlockTableManager.Match to build the name comparison
                // for the engine and column.
                if (output.TableExists(registry) && System.Convert.ToInt64(output.ExecuteScalar(
                        "SELECT COUNT(*) FROM " + q(registry) + " WHERE " + BlockTableManager.Match(output, work.TipoDb, nameColumn, "@name"),
                        output.CreateParameter("@name", work.NombreTablaBlks))) > 0)
                    throw new ArgumentException("TableDestinationExists");

                var definitions = new List<string>();
                bool free = work.TipoDb == BlockDatabaseType.MDBFREE;
                // When the source and destination engines are the same, native column types and
                // native index definitions can be reused as they are.
                bool sameTable = work.TipoDb == source.Source.TipoDb;
                var actual = new List<DbColumnInfo>();
                foreach (var column in columns)
                {
                    token.ThrowIfCancellationRequested();
                    // MDBFREE has no identity column, so id1 is left out.
                    if (free && column.Name.Equals("id1", StringComparison.OrdinalIgnoreCase)) continue;
                    // Single raises unless exactly one non-deleted plan field matches the column
                    // name.
                    var field = plan.Fields.Single(f => !f.Delete && f.Name == column.Name);
                    string type;
                    // A field marked Keep on the same engine keeps its exact native type,
                    // including any engine-specific options.
                    if (sameTable && field.Type == "Keep" &&
                        source.NativeColumns.TryGetValue(column.Name, out string? native))
                        type = native;
                    else
                    {
                        // A read-only column that is not auto-increment cannot be recreated
                        // portably.
                        if (column.IsReadOnly && !column.IsAutoIncrement) throw new ArgumentException("TableGeneratedNotPortable");
                        // The id column follows the target's convention: the MDBFREE string key,
                        // or a plain integer when the source was MDBFREE.
                        if (free && column.Name.Equals("id", StringComparison.OrdinalIgnoreCase)) type = "VARCHAR(9) NOT NULL";
                        else if (!free && column.Name.Equals("id", StringComparison.OrdinalIgnoreCase) && source.Source.TipoDb == BlockDatabaseType.MDBFREE) type = access ? "LONG" : "INTEGER";
                        else if (column.IsAutoIncrement) type = IdentityType(work.TipoDb);
                        else type = BlockTableDefinition.StorageType(column, work.TipoDb) + (column.IsNullable ? "" : " NOT NULL");
                    }
                    // Auto-increment columns on non-MDBFREE targets are also declared UNIQUE; this
                    // is why matching unique indexes are skipped further down.
                    if (column.IsAutoIncrement && !free) type += " UNIQUE";
                    // actual records the columns that were really created; the auxiliary tables
                    // and index checks below use it.
                    definitions.Add(q(column.Name) + " " + type); actual.Add(column);
                }
                // MDBFREE always needs the string id column for its primary key.
                if (free && !columns.Any(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase)))
                    definitions.Add(q("id") + " VARCHAR(9) NOT NULL");
                // The key names are taken from the column list, so the primary key uses their
                // stored spelling.
                string[] keys = new[] { "idx", "idy", "idz" }.Select(n => columns.Single(c => c.Name.Equals(n, StringComparison.OrdinalIgnoreCase)).Name).ToArray();
                definitions.Add("PRIMARY KEY (" + (free ? q(columns.FirstOrDefault(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase))?.Name ?? "id") : string.Join(",", keys.Select(q))) + ")");
                output.ExecuteNonQuery($"CREATE TABLE {outputTable} ({string.Join(",", definitions)})" + (work.TipoDb is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb ? " ENGINE=InnoDB" : ""));
                // Set right after CREATE TABLE so any later failure drops the new table.
                committed = true;

                // Registry and metadata are written while the table is still empty, and
                // WriteMetadata stores NULL bounds.
                EnsureMetadataTable(output, work, plan.Metadata);
                WriteMetadata(output, work, plan.Metadata);
                EnsureAuxiliaryTables(output, work, actual.ToArray());

                // Copies the source's non-primary indexes that still apply.
                foreach (var index in source.Indexes.Where(i => !i.Primary))
                {
                    token.ThrowIfCancellationRequested();
                    // A single-column unique index on an auto-increment column would repeat the
                    // UNIQUE clause added above.
                    if (index.Unique && index.Columns.Length == 1 && actual.Any(c => c.Name == index.Columns[0] && c.IsAutoIncrement)) continue;
                    // Indexes that use a column not in the new table are dropped.
                    if (index.Columns.Any(n => !actual.Any(c => c.Name == n))) continue;
                    bool simple = index.Simple && index.Columns.Length == 1;
                    // A simple single-column index is kept only if the plan still marks its field
                    // as indexed.
                    if (simple && !plan.Fields.Single(f => !f.Delete && f.Name == index.Columns[0]).Indexed) continue;
                    // Composite or special indexes are kept only if the plan asks for it.
                    if (!index.Simple && !plan.KeepComplexIndexes) continue;
                    // Across engines only portable indexes are allowed: B-tree or simple indexes
                    // with columns and no partial WHERE or INCLUDE clause. Anything else stops the
                    // run instead of being recreated differently.
                    if (!sameTable && (!index.Simple && index.Method.ToUpperInvariant() != "BTREE" || index.Columns.Length == 0 || index.NativeDefinition.Contains(" WHERE ", StringComparison.OrdinalIgnoreCase) || index.NativeDefinition.Contains(" INCLUDE ", StringComparison.OrdinalIgnoreCase))) throw new ArgumentException("TableIndexNotPortable");
                    // Each recreated index gets a new random name, since index names must be
                    // unique.
                    string name = q("rm_clone_" + Guid.NewGuid().ToString("N"));
                    string unique = index.Unique ? "UNIQUE " : "";
                    // For a PostgreSQL-to-PostgreSQL copy, the native definition from " USING "
                    // onward is reused, so "CREATE INDEX x ON t USING btree (a)" becomes "... ON
                    // new_table USING btree (a)".
                    if (sameTable && Postgres(work.TipoDb) && index.NativeDefinition.Contains(" USING ", StringComparison.Ordinal))
                    {
                        int position = index.NativeDefinition.IndexOf(" USING ", StringComparison.Ordinal) + 1;
                        output.ExecuteNonQuery("CREATE " + unique + "INDEX " + name + " ON " + outputTable + " " + index.NativeDefinition[position..]);
                        continue;
                    }
                    // On MySQL/MariaDB with the same engine, the native definition is used as the
                    // column list, which keeps prefixes and ordering; otherwise the columns are
                    // simply listed.
                    string columns_sql = sameTable && !access && !Postgres(work.TipoDb) && index.NativeDefinition.Length > 0
                        ? index.NativeDefinition : string.Join(",", index.Columns.Select(q));
                    // FULLTEXT and SPATIAL are reused only between MySQL-family engines of the
                    // same type.
                    string method = sameTable && !access && !Postgres(work.TipoDb) &&
                        index.Method.ToUpperInvariant() is "FULLTEXT" or "SPATIAL"
                        ? index.Method.ToUpperInvariant() + " " : "";
                    output.ExecuteNonQuery("CREATE " + method + unique + "INDEX " + name + " ON " + outputTable + " (" + columns_sql + ")");
                }

                // Create new requested lookup indexes on a still-empty table, not after rows are copied.
                foreach (var field in plan.Fields.Where(f => f.Indexed && !f.Delete && !BlockTableDefinition.Protected(f.Name)
                    && !source.Indexes.Any(i => i.Columns.Length == 1 && i.Columns[0] == f.Name)))
                {
                    // Single finds the created column for each newly requested lookup index.
                    DbColumnInfo actualColumn = actual.Single(c => c.Name == field.Name);
                    // On MySQL/MariaDB, a string column whose maximum length is unknown or above
                    // 768 is indexed on its first 191 characters.
                    string prefix = !access && !Postgres(work.TipoDb) && actualColumn.DataType == typeof(string) && actualColumn.MaxLength is not (> 0 and <= 768) ? "(191)" : "";
                    output.ExecuteNonQuery("CREATE INDEX " + q("rm_lookup_" + Guid.NewGuid().ToString("N")) + " ON " + outputTable + " (" + q(field.Name) + prefix + ")");
                }

                // A final check that the new table is really empty before the result is returned.
                if (System.Convert.ToInt64(output.ExecuteScalar("SELECT COUNT(*) FROM " + outputTable)) != 0) throw new ArgumentException("TableVerifyFailed");
            }
            if (temporary is not null)
            {
                // Pooled OLE DB handles are released before the rename so the temporary file is
                // not locked.
                OleDbConnection.ReleaseObjectPool();
                token.ThrowIfCancellationRequested();
                // Move without overwrite fails if a file with that name appeared in the meantime.
                File.Move(temporary, Path.Combine(destination.Directorio, destination.NombreDbBlks), false);
            }
            // Success: nothing may be dropped from here on.
            committed = false;
            return new BlockDatabaseConversionResult(destination, 0, 0);
        }
        catch
        {
            // A temporary file is not cleaned here: the finally block deletes it, which also
            // removes the table inside it.
            if (committed && temporary is null)
            {
                using var output = CreateOutput(work);
                string registry = work.TipoDb == BlockDatabaseType.MDBFREE ? "indice" : "_blks_index";
                string nameColumn = work.TipoDb == BlockDatabaseType.MDBFREE ? "id" : "name_table";
                // The table is dropped first and then any registry row for it; both steps use a
                // new connection.
                output.ExecuteNonQuery("DROP TABLE " + output.EscapeIdentifier(work.NombreTablaBlks));
                if (output.TableExists(registry))
                    output.ExecuteNonQuery("DELETE FROM " + output.EscapeIdentifier(registry) + " WHERE " + BlockTableManager.Match(output, work.TipoDb, nameColumn, "@name"),
                        output.CreateParameter("@name", work.NombreTablaBlks));
            }
            // Rethrows the original failure unchanged; an error during clean-up would replace it.
            throw;
        }
        finally
        {
            // Runs on success and failure. After a successful move the temporary file no longer
            // exists, so this deletes only files left by a failed run.
            if (temporary is not null)
            {
                OleDbConnection.ReleaseObjectPool();
                if (File.Exists(temporary)) File.Delete(temporary);
            }
        }
    }
}
