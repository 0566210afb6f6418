/*
 * Changes rows of a block table, either for rows that match a caller's SQL condition or for rows
 * picked by their idx, idy and idz keys, through the database engine that Open builds from the
 * context. WriteSql deletes the matching rows, or sets one column to a value or a numeric
 * expression. UpdateFields sets several columns on keyed rows, in one transaction of key batches
 * or by handing large sets to staged paths. Both read the live table schema first and reject
 * columns that no longer match what the caller holds. Commit or rollback failures come back
 * wrapped in BlockDatabaseDeleteException.
 */
using System;
using System.Collections.Generic;
using System.Data;

using System.Data.OleDb;
using System.Threading;

using RMFreeCore.Models;

using System.Linq;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Data.Infrastructure.PostgreSql;


namespace RMFreeCore.Data.Blocks
{
    public sealed partial class BlockDatabaseUpdater
    {
        /// <summary>
        /// With a null field the statement is a DELETE of every row matching sqlText. Otherwise it
        /// is an UPDATE restricted to rows whose value would really change. The result pairs the
        /// count of matching rows with the count of rows written: if 10 rows match and 3 already
        /// hold the value, it returns 10 and 7.
        /// </summary>
        private BlockDatabaseSqlResult WriteSql(BlockDataSourceContext context, string sqlText, DbColumnInfo field, object value, string expression = null)
        {
            var sql = RequireSqlCondition(sqlText);
            using var engine = Open(context);
            sql = PostgreSqlSqlNames.Prepare(engine, context.DatabaseInfo.NombreTablaBlks, sql, null);
            if (field != null)
            {
                var columns = engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks);
                var prepared = columns.SingleOrDefault(c => c.Name.Equals(field.Name, StringComparison.Ordinal));
                // An exact name match is tried first. The case-insensitive fallback is accepted
                // only when exactly one column matches, which is why Take(2) is enough.
                if (prepared == null && !(engine is PostgreSqlDatabaseEngine))
                {
                    var matches = columns.Where(c => c.Name.Equals(field.Name, StringComparison.OrdinalIgnoreCase)).Take(2).ToArray();
                    if (matches.Length == 1) prepared = matches[0];
                }
                if (prepared == null || !CanUpdateSqlField(prepared) || !SameField(field, prepared)) throw new ArgumentException("FieldChanged");
                field = prepared;
                // A literal value is validated against the live column. An expression is instead
                // parsed against the schema and replaced by its engine-specific SQL.
                if (expression == null) DatabaseFieldValue.Validate(field, value);
                else expression = BlockSqlNumericExpression.Parse(expression, columns, engine.EscapeIdentifier, engine is PostgreSqlDatabaseEngine);
            }
            var table = engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks);
            var countSql = "SELECT COUNT(*) FROM " + table + " WHERE " + sql;
            var updateSql = "DELETE FROM " + table + " WHERE " + sql;
            var parameters = new List<IDataParameter>();
            if (field != null)
            {
                var escapedField = engine.EscapeIdentifier(field.Name);
                // @newValue is added before @compareValue, the same order their placeholders
                // appear in the UPDATE (SET before WHERE), so position-bound providers line them
                // up.
                if (expression == null) parameters.Add(engine.CreateFieldParameter("@newValue", field, value));
                // Without the change predicate, rows already holding the target would be counted
                // as affected. Setting null only touches non-null rows. The expression form spells
                // out null on each side, because a plain <> is never true when either side is
                // null.
                var change = $"{escapedField} IS NOT NULL";
                if (expression != null) change = $"({escapedField} <> ({expression}) OR ({escapedField} IS NULL AND ({expression}) IS NOT NULL) OR ({escapedField} IS NOT NULL AND ({expression}) IS NULL))";
                else if (value != null) { parameters.Add(engine.CreateFieldParameter("@compareValue", field, value)); change = $"({escapedField} <> {engine.ParameterPlaceholder("@compareValue")} OR {escapedField} IS NULL)"; }
                var replacement = expression == null ? engine.ParameterPlaceholder("@newValue") : "(" + expression + ")";
                updateSql = $"UPDATE {table} SET {escapedField} = {replacement} WHERE ({sql}) AND ({change})";
            }
            AccessBulkWriteSession bulk = null; DatabaseWriteTransaction transaction = null; var restore = false;
            try
            {
                if (engine is AccessDatabaseEngine access && access.WriteConnection is OleDbConnection bulkConnection)
                {
                    // This first count runs outside any transaction and only sizes the lock count
                    // for the bulk session. The count in the result is taken again inside the
                    // session. The write connection is closed so the session can open its own
                    // connection from the same connection string.
                    var matching = Convert.ToInt64(engine.ExecuteScalar(countSql, null));
                    bulkConnection.Close();
                    bulk = new AccessBulkWriteSession(bulkConnection.ConnectionString, AccessBulkWriteSession.RequiredLocks(
                        (int)Math.Min(matching, int.MaxValue)));
                    bulk.Begin();
                }
                else transaction = engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);
                long matched;
                if (bulk != null) matched = Convert.ToInt64(bulk.First(countSql)[0]);
                else using (var count = transaction.CreateCommand())
                {
                    // A timeout of zero lets the count and update run for as long as the table
                    // needs.
                    count.CommandTimeout = 0;
                    count.CommandText = countSql;
                    using var reader = count.ExecuteReader(); reader.Read(); matched = Convert.ToInt64(reader[0]);
                }
                int affected;
                if (bulk != null) affected = parameters.Count == 0
                    ? bulk.Execute(updateSql) : bulk.ExecuteParameterized(updateSql, parameters, CancellationToken.None);
                else using (var update = transaction.CreateCommand())
                {
                    update.CommandTimeout = 0;
                    update.CommandText = updateSql;
                    foreach (var parameter in parameters) update.Parameters.Add(parameter);
                    affected = update.ExecuteNonQuery();
                }
                if (affected < 0) throw new InvalidOperationException("Invalid affected row count.");
                // Once restore is set, a failure can only come from Commit. That failure is rolled
                // back and wrapped rather than rethrown bare.
                restore = true;
                if (bulk != null) bulk.Commit(); else transaction.Commit();
                return new BlockDatabaseSqlResult(matched, affected);
            }
            catch (Exception original)
            {
                // If the rollback itself fails, both exceptions travel together inside an
                // AggregateException.
                try { if (bulk != null) bulk.Rollback(); else transaction?.Rollback(); }
                catch (Exception restoreFailure)
                { throw new BlockDatabaseDeleteException(new AggregateException(original, restoreFailure)); }
                if (restore) throw new BlockDatabaseDeleteException(original);
                throw;
            }
            finally { bulk?.Dispose(); transaction?.Dispose(); }
        }

        /// <summary>
        /// Expressions are refused here; this path takes literal values only. Duplicate keys in
        /// blocks are counted as repeated and handled once. Rows whose columns already equal all
        /// new values are counted but not rewritten.
        /// </summary>
        public BlockDatabaseUpdateResult UpdateFields(BlockDataSourceContext context, IReadOnlyCollection<BlockDatabaseKey> blocks, IReadOnlyList<BlockDatabaseFieldUpdate> updates, CancellationToken cancellation = default, IProgress<int> progress = null)
        {
            if (!HasSource(context)) throw new ArgumentException("NoDatabaseSource");
            if (updates.Any(u => u.Expression != null)) throw new ArgumentException("InvalidFieldValue");
            // Column names must be distinct ignoring case, so two entries differing only in case
            // are rejected as FieldChanged.
            if (updates.Count == 0 || updates.Select(u => u.Column.Name).Distinct(StringComparer.OrdinalIgnoreCase).Count() != updates.Count) throw new ArgumentException("FieldChanged");
            cancellation.ThrowIfCancellationRequested();
            using var engine = Open(context);
            var schema = engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks);
            var updated = updates.Select(u =>
            {
                var current = schema.SingleOrDefault(c => c.Name.Equals(u.Column.Name, StringComparison.Ordinal));
                // Unlike WriteSql, the case-insensitive fallback here applies only on PostgreSql,
                // and again only for a single unambiguous match.
                if (current == null && engine is PostgreSqlDatabaseEngine)
                {
                    var matches = schema.Where(c => c.Name.Equals(u.Column.Name, StringComparison.OrdinalIgnoreCase)).Take(2).ToArray();
                    if (matches.Length == 1) current = matches[0];
                }
                if (current == null || !CanUpdateField(current) || !SameField(u.Column, current)) throw new ArgumentException("FieldChanged");
                DatabaseFieldValue.Validate(current, u.Value);
                return new BlockDatabaseFieldUpdate(current, u.Value);
            }).ToArray();
            // Deduplicating first means repeated keys never reach SQL. The repeated count is the
            // difference, for example 5 keys with one duplicate give 4 selected and 1 repeated.
            var selected = blocks.ToHashSet(); if (selected.Count == 0) return new BlockDatabaseUpdateResult(0, 0, 0, 0, 0);
            // From 256 distinct keys on Access, the first update becomes the primary column and
            // the rest are passed along as extra updates.
            if (selected.Count >= 256 && engine is AccessDatabaseEngine access &&
                access.WriteConnection is OleDbConnection connection)
                return ExecuteAccessStaged(access, connection, context, selected, blocks.Count - selected.Count,
                    updated[0].Column, updated[0].Value, null, cancellation, progress, null, updated.Skip(1).ToArray(), true);
            var table = engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks); var names = new[] { "idx", "idy", "idz" }.Select(n => n.ToLower()).Select(engine.EscapeIdentifier).ToArray();
            var whereClause = PostgreSqlSqlNames.Prepare(engine, context.DatabaseInfo.NombreTablaBlks, context.WhereClause, schema);
            if (ServerBatch(engine, selected.Count)) return ExecuteServerStaged(engine, context, selected, blocks.Count - selected.Count, updated, null, whereClause, true, cancellation, progress, null, null);
            using var transaction = engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);
            var transactionComplete = false;
            try
            {
                var updated_count = 0; var areas = 0; var checkedCount = 0;
                // Batches hold at least 1 and at most 100 keys, and never exceed the engine's
                // KeyBatchSize.
                foreach (var batch in selected.Chunk(Math.Max(1, Math.Min(100, engine.KeyBatchSize))))
                {
                    cancellation.ThrowIfCancellationRequested();
                    using var select = transaction.CreateCommand(cancellation); var filter = KeyPredicate(engine, select, names, batch, whereClause);
                    select.CommandText = $"SELECT {string.Join(",", names.Concat(updated.Select(static u => u.Column.Name).Select(engine.EscapeIdentifier)))} FROM {table} WHERE {filter}";
                    var found = new HashSet<BlockDatabaseKey>(); var different = new HashSet<BlockDatabaseKey>(); var requested = batch.ToHashSet();
                    // Each returned row must be a requested key seen once, otherwise the keys are
                    // ambiguous. Updated columns start at reader index 3, after the three key
                    // columns. A DBNull reads as null before Equals compares it. Boxed values of
                    // different types never compare equal, so such rows are treated as different
                    // and rewritten.
                    using (var reader = select.ExecuteReader()) while (reader.Read()) { var key = new BlockDatabaseKey(Convert.ToInt32(reader[0]), Convert.ToInt32(reader[1]), Convert.ToInt32(reader[2])); if (!requested.Contains(key) || !found.Add(key)) throw new ArgumentException("AmbiguousKeys"); if (updated.Select((u, i) => !Equals(reader.IsDBNull(i + 3) ? null : reader.GetValue(i + 3), u.Value)).Any(diff => diff)) different.Add(key); }
                    // A requested key that was not returned, whether deleted or excluded by the
                    // where clause, fails the whole batch.
                    if (found.Count != batch.Length) throw new ArgumentException("DatabaseChanged"); areas += found.Count - different.Count;
                    // The select command is reused. Value parameters @v0, @v1 and so on are added
                    // before KeyPredicate appends the key parameters, matching SET-before-WHERE
                    // order. An update touching any count other than the differing rows means the
                    // table changed underneath and aborts.
                    if (different.Count > 0) { select.Parameters.Clear(); var assignments = new List<string>(); foreach (var update in updated) { var parameter = engine.CreateFieldParameter("@v" + select.Parameters.Count.ToString(), update.Column, update.Value); select.Parameters.Add(parameter); assignments.Add(engine.EscapeIdentifier(update.Column.Name) + "=" + engine.ParameterPlaceholder(parameter.ParameterName)); } filter = KeyPredicate(engine, select, names, different, whereClause); select.CommandText = $"UPDATE {table} SET {string.Join(",", assignments)} WHERE {filter}"; var batchUpdated = select.ExecuteNonQuery(); if (batchUpdated != different.Count) throw new ArgumentException("DatabaseChanged"); updated_count += batchUpdated; }
                    // The product is taken in long, so large counts cannot overflow: 150 of 400
                    // keys reports 37.
                    checkedCount += batch.Length; progress?.Report((int)(checkedCount * 100L / selected.Count));
                }
                // transactionComplete is set before Commit, so a commit failure is wrapped rather
                // than rethrown as is.
                cancellation.ThrowIfCancellationRequested(); transactionComplete = true; transaction.Commit(); return new BlockDatabaseUpdateResult(selected.Count, updated_count, areas, 0, blocks.Count - selected.Count);
            }
            catch (Exception original)
            {
                try { transaction.Rollback(); }
                catch (Exception restoreFailure) { throw new BlockDatabaseDeleteException(new AggregateException(original, restoreFailure)); }
                if (transactionComplete) throw new BlockDatabaseDeleteException(original);
                // A failure during a cancelled run surfaces as OperationCanceledException rather
                // than the original error.
                cancellation.ThrowIfCancellationRequested();
                throw;
            }
        }

        /// <summary>
        /// A null factory makes Open fall back to DatabaseEngineFactory.Create. A supplied factory
        /// must return engines deriving from DatabaseEngineBase, because Open casts to it.
        /// </summary>
        public BlockDatabaseUpdater(Func<DbBlkInfo, IDatabaseEngine> engineFactory = null)
        {
            _engineFactory = engineFactory;
        }

        /// <summary>
        /// A missing context, a Borrada record or a blank table name fails at once. File databases
        /// then need NombreDbBlks, server databases need GeodataDb and a host, and any other type
        /// is rejected.
        /// </summary>
        public static bool HasSource(BlockDataSourceContext context)
        {
            var info = context?.DatabaseInfo;
            if (info == null || info.Borrada || string.IsNullOrWhiteSpace(info.NombreTablaBlks))
                return false;
            return info.TipoDb switch
            {
                BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE => !string.IsNullOrWhiteSpace(info.NombreDbBlks),
                BlockDatabaseType.MySql or BlockDatabaseType.MariaDb or BlockDatabaseType.PostgreSql =>
                    !string.IsNullOrWhiteSpace(info.GeodataDb) &&
                    !string.IsNullOrWhiteSpace(info.Conexion?.Host),
                _ => false
            };
        }

        /// <summary>
        /// The caller owns the returned engine and disposes it. Every public operation here opens
        /// its own engine.
        /// </summary>
        private DatabaseEngineBase Open(BlockDataSourceContext context)
        {
            if (!HasSource(context)) throw new ArgumentException("NoDatabaseSource");
            return (DatabaseEngineBase)(_engineFactory ?? (info => DatabaseEngineFactory.Create(info)))(context.DatabaseInfo);
        }

        /// <summary>
        /// Cancellation is checked on both sides of the schema read, so a cancel during the read
        /// still throws before the columns are returned.
        /// </summary>
        public List<DbColumnInfo> ReadFields(BlockDataSourceContext context, CancellationToken cancellation = default)
        {
            cancellation.ThrowIfCancellationRequested();
            using var engine = Open(context);
            var columns = engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks);
            cancellation.ThrowIfCancellationRequested();
            return columns;
        }

        /// <summary>
        /// The key columns id, idx, idy and idz are excluded in any letter case. Read-only columns,
        /// auto-increment columns and columns of unsupported kinds are excluded too.
        /// </summary>
        public static bool CanUpdateField(DbColumnInfo column) =>
            !new[] { "id", "idx", "idy", "idz" }.Contains(column.Name, StringComparer.OrdinalIgnoreCase) &&
            !column.IsReadOnly && !column.IsAutoIncrement &&
            DatabaseFieldValue.Kind(column) != DatabaseFieldKind.Unsupported;

        /// <summary>
        /// Runs the shared Execute path with no field, which deletes the keyed rows. Only the
        /// requested, deleted, not-found and repeated counts are copied into the delete result.
        /// </summary>
        public BlockDatabaseDeleteResult Delete(BlockDataSourceContext context,
            IReadOnlyCollection<BlockDatabaseKey> blocks, CancellationToken cancellation = default,
            IProgress<int> progress = null, IProgress<BlockDatabaseDeleteProgress> detailedProgress = null)
        { var result = Execute(context, blocks, null, null, cancellation, progress, null, detailedProgress, false, null); return new BlockDatabaseDeleteResult(result.Requested, result.Updated, result.NotFound, result.Repeated); }

        public BlockDatabaseUpdateResult UpdateField(BlockDataSourceContext context, IReadOnlyCollection<BlockDatabaseKey> blocks,
            DbColumnInfo field, object value, CancellationToken cancellation = default, IProgress<int> progress = null) =>
            UpdateField(context, blocks, field, value, cancellation, progress, null);

        /// <summary>
        /// The field and value are checked against the caller's column description, before any
        /// database is opened.
        /// </summary>
        public BlockDatabaseUpdateResult UpdateField(BlockDataSourceContext context, IReadOnlyCollection<BlockDatabaseKey> blocks,
            DbColumnInfo field, object value, CancellationToken cancellation, IProgress<int> progress,
            IProgress<BlockDatabaseDeleteProgress> detailedProgress)
        {
            if (!CanUpdateField(field)) throw new ArgumentException("ReadOnlyField");
            DatabaseFieldValue.Validate(field, value);
            return Execute(context, blocks, field, value, cancellation, progress, null, detailedProgress, false, null);
        }
    }
}
