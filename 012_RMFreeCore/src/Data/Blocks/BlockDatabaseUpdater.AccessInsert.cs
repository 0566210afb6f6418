/*
 * Writes a dictionary of block rows into an Access table through a temporary staging table. Rows
 * are first loaded into the staging table over a separate connection. UPDATE statements then tag
 * each staged row with an action code by comparing it to the destination. The rows are finally
 * applied package by package inside one bulk-write transaction. The action codes are 0 for a new
 * row, 1 for an existing row left untouched, 2 for a row to overwrite, and 3 for an overwrite
 * candidate whose data already matches.
 */
using System.Data.OleDb;
using System.Diagnostics;
using System.Globalization;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

public sealed partial class BlockDatabaseUpdater
{
    /// <summary>
    /// Returns null before anything is written when the staging table would need too many columns,
    /// or when a stored legacy id disagrees with the id built from its key. Otherwise it returns
    /// the run's counts. The keys array is read as X, Y and Z in that order, since keys 0 to 2 are
    /// indexed directly.
    /// </summary>
    private static BlockDatabaseInsertResult? InsertAccessStaged(AccessDatabaseEngine engine, OleDbConnection connection,
        BlockDataSourceContext context, Dictionary<BlockDatabaseKey, BlockDatabaseInsertRow> rows, int repeated, DbColumnInfo[] keys,
        DbColumnInfo[] dataColumns, DbColumnInfo? legacyId, bool overwrite, CancellationToken cancellation, IProgress<int>? progress, IProgress<BlockDatabaseInsertProgress>? detailed)
    {
        // Access tables allow at most 255 columns, and staging needs every key and data column
        // plus four helper columns. For example, 3 keys and 249 data columns reach 256 and return
        // null.
        if (keys.Length + dataColumns.Length + 4 > 255)
            return null;
        string destinationTable = Quote(context.DatabaseInfo.NombreTablaBlks);
        bool legacy = legacyId != null;
        Stopwatch reportTimer = Stopwatch.StartNew();
        // current numbers the staged rows and also drives batch numbers. Report captures inserted
        // and updated, so every progress message carries the running totals.
        int current = 0, inserted = 0, updated = 0;
        void Report(string stage, int processed, int percent)
        {
            detailed?.Report(new BlockDatabaseInsertProgress(stage, processed, rows.Count, inserted, updated));
            progress?.Report(percent);
        }
        if (legacy)
        {
            Report("CheckingIds", 0, 0);
            using var command = connection.CreateCommand();
            command.CommandTimeout = 0;
            // Reads every destination row's keys and legacy id, so that for each incoming key
            // already present, the stored id can be compared with the id this method would write.
            command.CommandText = $"SELECT {string.Join(", ", keys.Select(Quote))}, {Quote(legacyId!.Name)}" +
                $" FROM {destinationTable}";
            cancellation.ThrowIfCancellationRequested();
            using var reader = command.ExecuteReader();
            int checkedRows = 0;
            while (reader.Read())
            {
                cancellation.ThrowIfCancellationRequested();
                checkedRows++;
                if (reportTimer.ElapsedMilliseconds >= 200)
                {
                    detailed?.Report(new BlockDatabaseInsertProgress("CheckingIds", checkedRows, 0, 0, 0));
                    reportTimer.Restart();
                }
                // A destination row with any missing key component cannot match an incoming key.
                if (reader.IsDBNull(0) || reader.IsDBNull(1) || reader.IsDBNull(2))
                    continue;
                var key = new BlockDatabaseKey(Convert.ToInt32(reader[0]), Convert.ToInt32(reader[1]), Convert.ToInt32(reader[2]));
                if (rows.ContainsKey(key))
                {
                    object? expected = ConvertFor(legacyId, RecMinFreeId(key), key);
                    // A null or differing id aborts with null before any staging table exists.
                    // This includes an equal number stored under a different boxed type, because
                    // object equality also compares the type.
                    if (!Equals(reader.IsDBNull(3) ? null : reader[3], expected)) return null;
                }
            }
        }
        cancellation.ThrowIfCancellationRequested();

        // Random names keep the staging table and its helper columns from colliding with existing
        // tables or data columns. The four helper columns share one eight-character suffix.
        string stagingTable = "rm_stage_" + Guid.NewGuid().ToString("N");
        string suffix = Guid.NewGuid().ToString("N")[..8];
        string batch = "rm_batch_" + suffix; string action = "rm_action_" + suffix;
        string error = "rm_error_" + suffix; string reason = "rm_reason_" + suffix;
        var insertColumns = keys.Concat(dataColumns).ToArray();
        string quotedStaging = Quote(stagingTable); string s = "[rm_s]";
        string from = $"{quotedStaging} AS {s} INNER JOIN {destinationTable} ON {Join()}";
        string flag = s + "." + Quote(action); string cb = s + "." + Quote(batch);
        // Staged rows pair with destination rows by the legacy id when there is one, else by X, Y, Z.
        string PairSql(DbColumnInfo key) => Column(destinationTable, key) + " = " + Column(s, key);
        string Join() => legacy ? PairSql(legacyId!) : string.Join(" AND ", keys.Select(PairSql));
        string SelSql(DbColumnInfo column) => Column(s, column);
        string SetSql(DbColumnInfo column) => Column(destinationTable, column) + " = " + Column(s, column);
        // Two nulls count as equal here, whereas a plain = involving a null is never true. Without
        // this, a null value would always look changed.
        string DataEqualSql(DbColumnInfo column) => "(" + Column(destinationTable, column) + " = " + Column(s, column) +
            " OR (" + Column(destinationTable, column) + " IS NULL AND " + Column(s, column) + " IS NULL))";
        OleDbConnection? local = null;
        try
        {
            Report("Loading", 0, 0);
            var localBuilder = new OleDbConnectionStringBuilder(connection.ConnectionString);
            // The staging load uses its own connection built from the same connection string, so
            // the per-package transactions below stay apart from the caller's connection.
            local = new OleDbConnection(localBuilder.ConnectionString); local.Open();
            Execute(local, $"CREATE TABLE {quotedStaging} ({string.Join(", ", insertColumns.Select(DeclarationSql))})");
            // The helper columns hold the package number, the action code, the index of the first
            // data column that failed conversion (-1 for none), and that failure's message.
            Execute(local, $"ALTER TABLE {quotedStaging} ADD COLUMN {Quote(batch)} LONG");
            Execute(local, $"ALTER TABLE {quotedStaging} ADD COLUMN {Quote(action)} LONG");
            Execute(local, $"ALTER TABLE {quotedStaging} ADD COLUMN {Quote(error)} LONG");
            Execute(local, $"ALTER TABLE {quotedStaging} ADD COLUMN {Quote(reason)} TEXT(128)");
            using (var command = local.CreateCommand())
            {
                command.CommandTimeout = 0; string[] names = insertColumns.Select(c => Quote(c.Name))
                    .Concat([Quote(batch), Quote(action), Quote(error), Quote(reason)]).ToArray();
                command.CommandText = $"INSERT INTO {quotedStaging} ({string.Join(", ", names)}) VALUES ({string.Join(", ", names.Select(_ => "?"))})";
                foreach (var column in insertColumns) command.Parameters.Add(engine.CreateFieldParameter("@v" + command.Parameters.Count, column, null));
                command.Parameters.Add(new OleDbParameter("@batch", OleDbType.Integer));
                command.Parameters.Add(new OleDbParameter("@action", OleDbType.Integer));
                command.Parameters.Add(new OleDbParameter("@error", OleDbType.Integer));
                command.Parameters.Add(new OleDbParameter("@reason", OleDbType.VarWChar, 128));
                cancellation.ThrowIfCancellationRequested();
                // Each package of AccessInsertPackageSize rows is inserted and committed in its
                // own transaction.
                foreach (var partition in rows.Values.Chunk(AccessInsertPackageSize))
                {
                    using var transaction = local.BeginTransaction(); command.Transaction = transaction;
                    foreach (var row in partition)
                    {
                        cancellation.ThrowIfCancellationRequested();
                        int field = -1; string message = ""; object?[] values = new object?[insertColumns.Length];
                        int[] index = [row.Key.X, row.Key.Y, row.Key.Z];
                        for (int i = 0; i < 3; i++)
                        {
                            values[i] = ConvertFor(keys[i], index[i], row.Key);
                            // A key that no longer equals its integer after conversion, compared
                            // as decimals, stops the whole operation instead of being recorded as
                            // a row error.
                            if (Convert.ToDecimal(values[i]!, CultureInfo.InvariantCulture) != index[i])
                                throw new ArgumentException("InvalidKeyFields");
                        }
                        // A failed data conversion does not stop loading. The value is staged as
                        // null, and only the first failing column and its message are kept. These
                        // matter later only if the row is going to be written.
                        for (int i = 0; i < dataColumns.Length; i++)
                        {
                            try
                            {
                                // The legacy id column always receives the id built from the key,
                                // never the row's own value. A numeric id must equal the parsed
                                // nine-digit string.
                                values[i + 3] = ConvertFor(dataColumns[i], dataColumns[i] == legacyId ? RecMinFreeId(row.Key) : Value(row, dataColumns[i].Name), row.Key);
                                if (dataColumns[i] == legacyId && legacyId!.DataType != typeof(string) &&
                                    Convert.ToDecimal(values[i + 3], CultureInfo.InvariantCulture) != decimal.Parse(RecMinFreeId(row.Key), CultureInfo.InvariantCulture))
                                    throw new ArgumentException("InvalidLegacyId");
                            }
                            catch (BlockDatabaseInsertValueException exception) { if (field < 0) { field = i; message = exception.Message; } values[i + 3] = null; }
                        }
                        // Chars are staged as one-character strings. Each string parameter's size
                        // follows its text length, with a floor of 1 so an empty string still has
                        // a valid size.
                        for (int i = 0; i < values.Length; i++) { object? value = values[i] is char c ? c.ToString() : values[i]; if (value is string text) command.Parameters[i].Size = Math.Max(1, text.Length); command.Parameters[i].Value = value ?? DBNull.Value; }
                        // The batch number equals the package index because rows are numbered in
                        // chunk order. With a package size of 500, row 1234 gets batch 2.
                        command.Parameters[insertColumns.Length].Value = current / AccessInsertPackageSize;
                        // Every row starts as new (0) until the comparison reclassifies it.
                        command.Parameters[insertColumns.Length + 1].Value = 0;
                        command.Parameters[insertColumns.Length + 2].Value = field;
                        command.Parameters[insertColumns.Length + 3].Value = field < 0 ? DBNull.Value : message;
                        command.ExecuteNonQuery(); current++;
                        if (reportTimer.ElapsedMilliseconds >= 200)
                            Report("Loading", current, (int)(current * 65L / rows.Count));
                    }
                    transaction.Commit(); command.Transaction = null;
                }
            }
            Report("Indexing", current, 65); local.Close(); local.Dispose(); local = null;
            // The staging connection and the caller's connection are both closed before the bulk
            // session opens on the same connection string.
            connection.Close(); cancellation.ThrowIfCancellationRequested();
            using var target = new AccessBulkWriteSession(new OleDbConnectionStringBuilder(connection.ConnectionString).ConnectionString,
                AccessBulkWriteSession.RequiredLocks(rows.Count));
            // The unique index makes staging fail when two incoming rows share an identity,
            // meaning the same legacy id, or the same X, Y and Z when there is no legacy id.
            target.Execute($"CREATE UNIQUE INDEX [rm_identity] ON {quotedStaging} ({string.Join(", ", (legacy ? new[] { legacyId! } : keys).Select(Quote))})", cancellation);
            // Every package step filters on the batch column, so this index serves those
            // per-package queries.
            target.Execute($"CREATE INDEX [rm_packages] ON {quotedStaging} ({Quote(batch)})", cancellation);
            target.Begin(); bool committing = false;
            try
            {
                int Execute(string sql) => target.Execute(sql, cancellation);
                int Count(string where) => Convert.ToInt32(target.First($"SELECT COUNT(*) FROM {quotedStaging} AS {s} WHERE {where}", cancellation)![0], CultureInfo.InvariantCulture);
                // Marks staged rows that have a destination row (and meet the condition) with an action.
                void Classify(int value, string? where) => Execute($"UPDATE {from} SET {flag} = {value}" + (where is null ? "" : " WHERE " + where));
                // This is ceiling division. For example, 1001 rows in packages of 500 gives 3
                // packages.
                int totalPackages = (rows.Count + AccessInsertPackageSize - 1) / AccessInsertPackageSize;
                Report("Comparing", current, 70);
                RefreshStatistics(target);
                // In legacy mode, a legacy id that pairs with a destination row having a different
                // X, Y or Z is a conflict.
                if (legacy && target.First($"SELECT {Column(s, keys[0])} FROM {from} WHERE {string.Join(" OR ", keys.Select(source => Column(destinationTable, source) + " <> " + Column(s, source)))}", cancellation) != null)
                    throw new ArgumentException("LegacyIdConflict");
                // Every staged row with a destination match becomes 1, and unmatched rows stay 0.
                Classify(1, null); string predicate = "";
                // The user's where clause is applied to the matched destination row: by legacy id
                // through IN, or by keys through EXISTS.
                if (!string.IsNullOrWhiteSpace(context.WhereClause))
                    predicate = legacy ? $"{Column(destinationTable, legacyId!)} IN (SELECT {Quote(legacyId!.Name)} FROM {destinationTable} WHERE ({context.WhereClause}))"
                        : $"EXISTS (SELECT * FROM {destinationTable} WHERE {string.Join(" AND ", keys.Select(PairSql))} AND ({context.WhereClause}))";
                // With overwrite, existing rows inside the filter move to 2, and those outside
                // stay at 1.
                if (overwrite) Classify(2, flag + " = 1" + (predicate.Length == 0 ? "" : " AND (" + predicate + ")"));
                // overwritable counts the existing rows left untouched. The 0 count is the number
                // of rows expected to be inserted, and it is checked again after writing.
                int overwritable = Count(flag + " = 1"); int skippedDifferent = Count(flag + " = 0");
                // Only rows about to be written (0 or 2) fail on a recorded conversion error, and
                // the stored index maps back to the data column's name. Errors on rows left at 1
                // are ignored.
                var errorRow = target.First($"SELECT {string.Join(", ", keys.Select(SelSql))}, {s}.{Quote(error)}, {s}.{Quote(reason)} FROM {quotedStaging} AS {s} WHERE {flag} IN (0,2) AND {s}.{Quote(error)} >= 0", cancellation);
                if (errorRow != null) { var key = new BlockDatabaseKey(Convert.ToInt32(errorRow[0]), Convert.ToInt32(errorRow[1]), Convert.ToInt32(errorRow[2])); throw new BlockDatabaseInsertValueException(dataColumns[Convert.ToInt32(errorRow[3])].Name, key, Convert.ToString(errorRow[4]), null); }
                // With no data columns, every overwrite candidate counts as identical.
                string dataValueEqual = dataColumns.Length == 0 ? "1=1" : string.Join(" AND ", dataColumns.Select(DataEqualSql));
                // Identical candidates become 3 and are never updated, while matching counts them
                // for the result.
                if (overwrite) Classify(3, flag + " = 2 AND (" + dataValueEqual + ")");
                int matching = Count(flag + " = 3"); int matchingUpdate = Count(flag + " = 2");
                Report("Writing", 0, 75);
                for (int package = 0; package < totalPackages; package++)
                {
                    cancellation.ThrowIfCancellationRequested();
                    string packageWhere = cb + " = " + package.ToString(CultureInfo.InvariantCulture);
                    // Each package's expected update and insert counts are taken before writing,
                    // so the affected-row counts can be verified.
                    int packageUpdates = Count(packageWhere + " AND " + flag + " = 2"); int packageInserts = Count(packageWhere + " AND " + flag + " = 0");
                    if (packageUpdates > 0)
                    {
                        string set = string.Join(", ", dataColumns.Select(SetSql));
                        // The predicate is repeated so that a destination row that left the filter
                        // after classification is not written.
                        string command = $"UPDATE {from} SET {set} WHERE {packageWhere} AND {flag} = 2{(predicate.Length == 0 ? "" : " AND (" + predicate + ")")}";
                        // Any difference between affected and expected rows means the data changed
                        // during the run. The exception triggers the rollback below.
                        if (Execute(command) != packageUpdates) throw new ArgumentException("DatabaseChanged");
                        updated += packageUpdates;
                    }
                    if (packageInserts > 0)
                    {
                        string values = string.Join(", ", insertColumns.Select(SelSql));
                        string destinationIdentityKey = Column(destinationTable, keys[0]);
                        // The LEFT JOIN with an IS NULL test inserts only rows that still have no
                        // destination match. A row that gained one since classification is left
                        // out, and the count check then fails.
                        string command = $"INSERT INTO {destinationTable} ({string.Join(", ", insertColumns.Select(Quote))}) SELECT {values} FROM {quotedStaging} AS {s} LEFT JOIN {destinationTable} ON {Join()} WHERE {destinationIdentityKey} IS NULL AND {packageWhere} AND {flag} = 0";
                        if (Execute(command) != packageInserts) throw new ArgumentException("DatabaseChanged");
                        inserted += packageInserts;
                    }
                    // For example, package 1 of 1001 rows in packages of 500 reports 1000
                    // processed and 98 percent.
                    int processed = (int)Math.Min(rows.Count, (package + 1L) * AccessInsertPackageSize);
                    Report("Writing", processed, 75 + (int)(processed * 24L / rows.Count));
                }
                // The totals across all packages must equal the counts taken during comparison.
                if (inserted != skippedDifferent || updated != matchingUpdate)
                    throw new ArgumentException("DatabaseChanged");
                RefreshStatistics(target);
                cancellation.ThrowIfCancellationRequested();
                Report("Committing", rows.Count, 99);
                cancellation.ThrowIfCancellationRequested();
                // From here on, a failure may have happened during Commit itself, so it is
                // reported differently below.
                committing = true;
                target.Commit();
                Report("Completed", rows.Count, 100);
                // Without overwrite, rows that already exist are reported as skipped. With
                // overwrite, existing rows left outside the where clause are reported as outside the filter.
                return new BlockDatabaseInsertResult(rows.Count, inserted, updated, overwrite ? 0 : overwritable, overwrite ? overwritable : 0, matching, repeated);
            }
            catch (Exception exception)
            {
                detailed?.Report(new BlockDatabaseInsertProgress("RollingBack", 0, rows.Count, 0, 0));
                // If the rollback fails too, both exceptions are wrapped together.
                try { target.Rollback(); } catch (Exception rollbackException) { throw new BlockDatabaseDeleteException(new AggregateException(exception, rollbackException)); }
                // A failure during Commit is wrapped after the rollback attempt.
                if (committing) throw new BlockDatabaseDeleteException(exception);
                // A requested cancellation replaces the original exception with an
                // OperationCanceledException.
                cancellation.ThrowIfCancellationRequested();
                throw;
            }
        }
        finally
        {
            try { local?.Dispose(); } catch (Exception) { }
            // The caller's connection, closed before the bulk session, is reopened here and left
            // open while the staging table is dropped. Failures in this step are swallowed so they
            // cannot hide the outcome.
            try { connection.Close(); connection.Open(); using var drop = connection.CreateCommand(); drop.CommandTimeout = 0; drop.CommandText = "DROP TABLE " + quotedStaging; drop.ExecuteNonQuery(); }
            catch (Exception) { }
        }
    }
    /// <summary>
    /// Only the MDBFREE database type counts as the legacy format.
    /// </summary>
    public static bool IsRecMinFree(BlockDataSourceContext context)
        => context.DatabaseInfo.TipoDb == BlockDatabaseType.MDBFREE;

    public static string RecMinFreeId(BlockDatabaseKey key)
    {
        // Each component must fit three digits and be at least 1, so key components of 0 or 1000
        // are rejected.
        if (key.X is < 1 or > 999 || key.Y is < 1 or > 999 || key.Z is < 1 or > 999)
            throw new ArgumentException("LegacyIndexRange");
        // Each component is zero-padded to three digits. For example, key 1, 23, 456 gives
        // "001023456".
        return key.X.ToString("D3", CultureInfo.InvariantCulture) +
               key.Y.ToString("D3", CultureInfo.InvariantCulture) +
               key.Z.ToString("D3", CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// A field is insertable when it can be updated, except that the id column, matched
    /// case-insensitively, is excluded in the legacy database type.
    /// </summary>
    public static bool CanInsertField(BlockDataSourceContext context, DbColumnInfo column)
        => CanUpdateField(column) && (!IsRecMinFree(context) || !column.Name.Equals("id", StringComparison.OrdinalIgnoreCase));
}
