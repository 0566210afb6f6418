/*
 * Writes block rows to a server table through staging tables inside one write transaction, and
 * reads and saves mining values. InsertServerStaged loads the requested keys into a stage, and a
 * joined read sorts existing rows into skipped, filtered-out, unchanged and changed. It then
 * inserts missing rows and updates changed ones from staged actions, and re-reads every requested
 * key before committing. ReadMining loads every column of the rows inside an inclusive key box
 * into a snapshot keyed by block. SaveMining checks the assignments and passes them to
 * SaveMiningCore, running it on a shadow copy for file databases when no engine factory was
 * injected.
 */
using System.Data;
using System.Data.Common;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using DalleTo;

namespace RMFreeCore.Data.Blocks;

public sealed partial class BlockDatabaseUpdater
{
    /// <summary>
    /// Any count that differs from what the first read predicts throws DatabaseChanged, so the
    /// whole batch rolls back rather than half-applying.
    /// </summary>
    private static BlockDatabaseInsertResult InsertServerStaged(DatabaseEngineBase engine, BlockDataSourceContext context, Dictionary<BlockDatabaseKey, BlockDatabaseInsertRow> rows, int repeated,
        DbColumnInfo[] keyFields, DbColumnInfo[] fields, bool overwrite, string filter, CancellationToken token, IProgress<int> progress, IProgress<BlockDatabaseInsertProgress> detailed)
    {
        // Converts a row's values to each column's type, in the order of fields, so index i lines
        // up with reader column i + 3 and with stage.Values[i].
        object?[] ValuesOf(BlockDatabaseKey key) => fields.Select(f => ConvertFor(f, Value(rows[key], f.Name), key)).ToArray();

        using var stage = new ServerWriteStage(engine, context, fields);
        // The requested keys must be staged before the joined selects below, which read them back
        // through stage.Requested.
        stage.LoadKeys(rows.Keys, token, value => detailed?.Report(new BlockDatabaseInsertProgress("StagingTargets", value, 0, 0)));
        using var transaction = engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);
        var committed = false;
        try
        {
            // Keys found in the table are removed from this set as they are read, so after the
            // loop it holds only the keys that must be inserted.
            var remaining = rows.Keys.ToHashSet();
            var changed = new List<BlockDatabaseKey>();
            var skippedExisting = 0;
            var skippedFilter = 0;
            var unchanged = 0;
            using (var select = transaction.CreateCommand(token))
            {
                select.CommandTimeout = 300;
                // The three key columns come first, then the field columns only when overwriting,
                // then one match column.
                var columns = string.Join(",", stage.TargetAxes.Concat(overwrite ? fields.Select(c => c.Name) : Array.Empty<string>()).Select(stage.Q));
                // The filter is evaluated only when overwriting; otherwise every row gets 1 and
                // the match column is never read.
                var match = !overwrite || string.IsNullOrWhiteSpace(filter) ? "1" : $"CASE WHEN ({filter}) THEN 1 ELSE 0 END";
                select.CommandText = $"SELECT {columns},{match} FROM {stage.Table} INNER JOIN {stage.Requested} ON {stage.TargetJoin(stage.Requested)} ORDER BY {string.Join(",", stage.TargetAxes.Select(stage.Q))}{stage.LockSuffix}";
                using var reader = select.ExecuteReader();
                while (reader.Read())
                {
                    token.ThrowIfCancellationRequested();
                    var current = new BlockDatabaseKey(Convert.ToInt32(reader[0]), Convert.ToInt32(reader[1]), Convert.ToInt32(reader[2]));
                    // A key that was never requested, or that is read a second time, means the
                    // three key columns do not pick out single rows, so the write is refused.
                    if (!remaining.Remove(current))
                        throw new ArgumentException("AmbiguousKeys");
                    if (!overwrite)
                    {
                        skippedExisting++;
                        continue;
                    }
                    // The match column sits after the three keys and all fields, e.g. index 5 with
                    // two fields.
                    if (Convert.ToInt32(reader[fields.Length + 3]) == 0)
                    {
                        skippedFilter++;
                        continue;
                    }
                    var original = ValuesOf(current);
                    var differs = false;
                    // A row is changed if any one stored value differs from its converted value;
                    // NULL is read as null so it compares equal only to a null value.
                    for (var i = 0; i < fields.Length; i++)
                        if (!Equals(reader.IsDBNull(i + 3) ? null : reader.GetValue(i + 3), original[i]))
                            differs = true;
                    if (differs) changed.Add(current);
                    else unchanged++;
                }
            }
            foreach (var key in remaining)
            {
                token.ThrowIfCancellationRequested();
                var values = new[] { key.X, key.Y, key.Z };
                // Each missing key's coordinate must survive conversion to its key column's type
                // unchanged, otherwise the inserted row would carry a different key.
                for (var i = 0; i < 3; i++)
                    if (Convert.ToDecimal(ConvertFor(keyFields[i], values[i], key)) != values[i])
                        throw new ArgumentException("InvalidKeyFields");
            }
            var inserted = 0;
            var updated = 0;
            // Missing rows are staged into stage.Actions, which the INSERT copies in a single
            // statement.
            stage.LoadActions(remaining, ValuesOf, transaction, token, value => detailed?.Report(new BlockDatabaseInsertProgress("StagingMissingRows", value, remaining.Count, 0)));
            if (remaining.Count > 0)
            {
                using (var action = transaction.CreateCommand(token))
                {
                    action.CommandTimeout = 300;
                    var insertColumns = string.Join(",", keyFields.Concat(fields).Select(c => engine.EscapeIdentifier(c.Name)));
                    var selectValues = string.Join(",", stage.Axes.Concat(stage.Values).Select(stage.Q));
                    action.CommandText = $"INSERT INTO {stage.Table} ({insertColumns}) SELECT {selectValues} FROM {stage.Actions}";
                    inserted = action.ExecuteNonQuery();
                    // Every staged row must be inserted exactly once.
                    if (inserted != remaining.Count) throw new ArgumentException("DatabaseChanged");
                }
            }
            // The actions table is emptied so it can be reused for the updates without
            // re-inserting the new rows.
            using (var delete = transaction.CreateCommand(token)) { delete.CommandText = "DELETE FROM " + stage.Actions; delete.CommandTimeout = 300; delete.ExecuteNonQuery(); }
            stage.LoadActions(changed, ValuesOf, transaction, token, value => detailed?.Report(new BlockDatabaseInsertProgress("StagingSelectedUpdates", value, changed.Count, 0)));
            if (changed.Count > 0)
            {
                using var action = transaction.CreateCommand(token);
                action.CommandTimeout = 300;
                // When stage.Pg is true the SET targets stay unqualified and the UPDATE ... FROM
                // form is used; otherwise the table-qualified INNER JOIN form is used.
                var assignments = string.Join(",", fields.Select((f, i) => $"{(stage.Pg ? "" : stage.Table + ".")}{engine.EscapeIdentifier(f.Name)}={stage.Actions}.{stage.Q(stage.Values[i])}"));
                var join = stage.TargetJoin(stage.Actions);
                // The filter is applied again at write time, so a row that stopped matching after
                // the first read lowers the count and fails the batch.
                var extra = string.IsNullOrWhiteSpace(filter) ? "" : $" AND ({filter})";
                action.CommandText = stage.Pg
                    ? $"UPDATE {stage.Table} SET {assignments} FROM {stage.Actions} WHERE {join}{extra}"
                    : $"UPDATE {stage.Table} INNER JOIN {stage.Actions} ON {join} SET {assignments} WHERE 1=1{extra}";
                updated = action.ExecuteNonQuery();
                if (updated != changed.Count) throw new ArgumentException("DatabaseChanged");
            }
            using (var verify = transaction.CreateCommand(token))
            {
                verify.CommandTimeout = 300;
                // A final read of all requested keys confirms that each one now exists exactly
                // once before commit.
                verify.CommandText = $"SELECT {string.Join(",", stage.TargetAxes.Select(stage.Q))} FROM {stage.Table} INNER JOIN {stage.Requested} ON {stage.TargetJoin(stage.Requested)}";
                remaining.Clear();
                using var reader = verify.ExecuteReader();
                while (reader.Read())
                {
                    token.ThrowIfCancellationRequested();
                    var current = new BlockDatabaseKey(Convert.ToInt32(reader[0]), Convert.ToInt32(reader[1]), Convert.ToInt32(reader[2]));
                    if (!rows.ContainsKey(current) || !remaining.Add(current)) throw new ArgumentException("AmbiguousKeys");
                }
                // For example, with 10 rows requested, 7 found and 3 inserted, exactly 10 distinct
                // keys must come back.
                if (remaining.Count != rows.Count) throw new ArgumentException("DatabaseChanged");
            }
            detailed?.Report(new BlockDatabaseInsertProgress("Committing", rows.Count, rows.Count, 99));
            token.ThrowIfCancellationRequested();
            // The flag is set before Commit, so a failure during the commit itself is wrapped
            // rather than rethrown as it was.
            committed = true;
            transaction.Commit();
            detailed?.Report(new BlockDatabaseInsertProgress("Completed", rows.Count, rows.Count, 100));
            return new BlockDatabaseInsertResult(rows.Count, inserted, updated, skippedExisting, skippedFilter, unchanged, repeated);
        }
        catch (Exception ex)
        {
            // A rollback failure is wrapped with the first error; otherwise a cancelled token
            // surfaces as OperationCanceledException before the original error is rethrown.
            try { transaction.Rollback(); }
            catch (Exception rollback) { throw new BlockDatabaseDeleteException(new AggregateException(ex, rollback)); }
            if (committed) throw new BlockDatabaseDeleteException(ex);
            token.ThrowIfCancellationRequested();
            throw;
        }
    }

    /// <summary>
    /// Matches the table's idx, idy and idz columns ignoring case, and throws InvalidKeyFields when
    /// one is absent.
    /// </summary>
    public BlockMiningSnapshot ReadMining(BlockDataSourceContext context, BlockMiningBounds bounds, CancellationToken token = default)
    {
        token.ThrowIfCancellationRequested();
        using var engine = Open(context);
        var columns = engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks).ToArray();
        var keys = new[] { "idx", "idy", "idz" };
        var parameters = new List<IDataParameter>();
        var filters = new List<string>();
        var minimum = new[] { bounds.Minimum.X, bounds.Minimum.Y, bounds.Minimum.Z };
        var maximum = new[] { bounds.Maximum.X, bounds.Maximum.Y, bounds.Maximum.Z };
        for (var i = 0; i < 3; i++)
        {
            var key = columns.SingleOrDefault(c => c.Name.Equals(keys[i], StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("InvalidKeyFields");
            var low = "@lo" + i;
            var high = "@hi" + i;
            // BETWEEN is inclusive, so a bound of 0 to 9 on each axis covers up to 1000 blocks,
            // edges included.
            filters.Add($"{engine.EscapeIdentifier(key.Name)} BETWEEN {engine.ParameterPlaceholder(low)} AND {engine.ParameterPlaceholder(high)}");
            parameters.Add(engine.CreateParameter(low, minimum[i]));
            parameters.Add(engine.CreateParameter(high, maximum[i]));
        }
        var query = $"SELECT {string.Join(",", columns.Select(c => engine.EscapeIdentifier(c.Name)))} FROM {engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks)} WHERE {string.Join(" AND ", filters)}";
        using var reader = engine.ExecuteReader(query, parameters);
        var result = new Dictionary<BlockDatabaseKey, Dictionary<string, object>>();
        while (reader.Read())
        {
            token.ThrowIfCancellationRequested();
            // Each row maps the exact schema column name to its value, with NULL stored as null.
            var row = columns.Select((c, i) => (c.Name, reader.IsDBNull(i) ? null : reader.GetValue(i))).ToDictionary(p => p.Name, p => p.Item2, StringComparer.Ordinal);
            var key = new BlockDatabaseKey(Convert.ToInt32(row[columns.Single(c => c.Name.Equals("idx", StringComparison.OrdinalIgnoreCase)).Name]),
                Convert.ToInt32(row[columns.Single(c => c.Name.Equals("idy", StringComparison.OrdinalIgnoreCase)).Name]),
                Convert.ToInt32(row[columns.Single(c => c.Name.Equals("idz", StringComparison.OrdinalIgnoreCase)).Name]));
            // Two rows with the same key coordinates are refused rather than one overwriting the
            // other.
            if (!result.TryAdd(key, row)) throw new ArgumentException("AmbiguousKeys");
        }
        return new(context, columns, result);
    }

    /// <summary>
    /// A writable, non-key column of text, number or integer kind can hold a mining value.
    /// </summary>
    public static bool CanStoreMining(DbColumnInfo column) =>
        CanUpdateField(column) && !column.IsKey && DatabaseFieldValue.Kind(column) is DatabaseFieldKind.Text or DatabaseFieldKind.Number or DatabaseFieldKind.Integer;

    /// <summary>A project block field that can hold a box number, as BlockMiningNodePlan.Materialize checks it: text
    /// or numeric, and not an id column.</summary>
    public static bool CanStoreMining(GarmeRen.BlockFieldDef field) =>
        !new[] { "id", "id1", "idx", "idy", "idz" }.Contains(field.Name, StringComparer.OrdinalIgnoreCase) &&
        field.DataType is GarmeRen.BlockFieldType.String or GarmeRen.BlockFieldType.Integer or GarmeRen.BlockFieldType.Single or GarmeRen.BlockFieldType.Double;

    /// <summary>
    /// The target, grade and weight names and the progress reporter are passed unchanged to
    /// SaveMiningCore on every path.
    /// </summary>
    public BlockMiningWriteResult SaveMining(BlockMiningSnapshot snapshot, IReadOnlyList<BlockMiningAssignment> assignments, string targetName, string gradeName, string weightName, CancellationToken token = default, IProgress<int> progress = null)
    {
        // Duplicates are checked before the empty case, and an empty list returns a zero result
        // without opening anything.
        if (assignments.Select(a => a.Key).Distinct().Count() != assignments.Count) throw new ArgumentException("ConflictingBlocks");
        if (assignments.Count == 0) return new(0, 0, 0, new());
        var context = snapshot.Context;
        // When IsRecMinFree holds, RecMinFreeId is called for every assigned key that is missing
        // from the snapshot, before any write starts.
        if (IsRecMinFree(context)) foreach (var item in assignments) if (!snapshot.Rows.ContainsKey(item.Key)) RecMinFreeId(item.Key);
        switch (context.DatabaseInfo.TipoDb)
        {
            case BlockDatabaseType.DBase: case BlockDatabaseType.MDB: case BlockDatabaseType.MDBFREE:
                if (_engineFactory is null)
                {
                    BlockMiningWriteResult result = null;
                    // The write runs against the shadow DatabaseInfo from AtomicAccess through a
                    // copied context, while the caller's snapshot and context stay unchanged.
                    BlockTableManager.AtomicAccess(context.DatabaseInfo, shadow => { var shadowContext = BlockTableDefinition.Copy(context); shadowContext.DatabaseInfo = shadow; result = SaveMiningCore(snapshot with { Context = shadowContext }, assignments, targetName, gradeName, weightName, token, progress); }, token);
                    return result;
                }
                return SaveMiningCore(snapshot, assignments, targetName, gradeName, weightName, token, progress);
        }
        return SaveMiningCore(snapshot, assignments, targetName, gradeName, weightName, token, progress);
    }
}
