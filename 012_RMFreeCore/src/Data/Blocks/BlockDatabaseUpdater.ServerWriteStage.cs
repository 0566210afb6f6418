/*
 * Stages block writes on the server through two temporary tables whose names share a fresh GUID
 * prefix. One holds requested coordinates; the other holds coordinates plus one column per field
 * value. The constructor creates both tables empty from the block table's idx/idy/idz columns,
 * cast to integers, and keys them on the coordinates. LoadKeys and LoadActions bulk-insert rows
 * into them. TargetJoin and LockSuffix supply SQL for joining the block table to a stage table and
 * locking matched rows. Dispose drops both tables, and the constructor also calls it when setup
 * fails.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

public sealed partial class BlockDatabaseUpdater
{
    private sealed class ServerWriteStage : IDisposable
    {
        internal readonly DatabaseEngineBase Engine;
        internal readonly BlockDatabaseType Kind;
        internal readonly string Table, Requested, Actions;
        internal readonly string[] Axes, Values, TargetAxes;
        internal readonly DbColumnInfo[] ActionSchema;
        private readonly string requestedName, actionsName;
        internal string Q(string name) => Engine.EscapeIdentifier(name);
        internal bool Pg => Kind == BlockDatabaseType.PostgreSql;
        /// <summary>
        /// Pairs the names by position, so rightNames needs at least as many entries as leftNames;
        /// for example, left "t" with ["idx"] and right "s" with ["a"] gives t.idx=s.a, with each
        /// name escaped.
        /// </summary>
        internal string Join(string left, string[] leftNames, string right, string[] rightNames) =>
            string.Join(" AND ", leftNames.Select((name, i) => left + "." + Q(name) + "=" + right + "." + Q(rightNames[i])));
        internal ServerWriteStage(DatabaseEngineBase engine, BlockDataSourceContext context, DbColumnInfo[] fields)
        {
            Engine = engine;
            Kind = context.DatabaseInfo.TipoDb;
            Table = Q(context.DatabaseInfo.NombreTablaBlks);
            var schema = engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks);
            // Single throws if a coordinate column is missing or matches twice ignoring case; the
            // schema's own spelling is kept for later SQL.
            TargetAxes = new[] { "idx", "idy", "idz" }.Select(name => schema.Single(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)).Name).ToArray();
            // The GUID makes table and column names unique per instance, so stage columns cannot
            // clash with the copied field names.
            var id = "rmw_" + Guid.NewGuid().ToString("N");
            requestedName = id + "_keys"; actionsName = id + "_values";
            Requested = Q(requestedName); Actions = Q(actionsName);
            Axes = [id + "x", id + "y", id + "z"];
            Values = fields.Select((_, i) => id + "v" + i).ToArray();
            var cast = $"{string.Join(",", TargetAxes.Select((name, i) => $"CAST({Q(name)} AS {(Pg ? "INTEGER" : "SIGNED")}) AS {Q(Axes[i])}"))}";
            try
            {
                // WHERE 1=0 copies the column types but no rows.
                engine.ExecuteNonQuery($"CREATE TEMPORARY TABLE {Requested} AS SELECT {cast} FROM {Table} WHERE 1=0");
                // The primary key makes a repeated coordinate fail on insert.
                engine.ExecuteNonQuery($"ALTER TABLE {Requested} ADD PRIMARY KEY ({string.Join(",", Axes.Select(Q))})");
                var values = string.Concat(fields.Select((field, i) => "," + Q(field.Name) + " AS " + Q(Values[i])));
                engine.ExecuteNonQuery($"CREATE TEMPORARY TABLE {Actions} AS SELECT {cast}{values} FROM {Table} WHERE 1=0");
                engine.ExecuteNonQuery($"ALTER TABLE {Actions} ADD PRIMARY KEY ({string.Join(",", Axes.Select(Q))})");
                // Read back so the row writer gets the columns' actual types for its parameters.
                ActionSchema = engine.GetTableSchema(actionsName).ToArray();
            }
            catch { Dispose(); throw; }
        }
        internal void LoadKeys(IEnumerable<BlockDatabaseKey> keys, CancellationToken token, Action<int>? progress = null)
        {
            var requestedSchema = Engine.GetTableSchema(requestedName).ToArray();
            using var writer = new BlockConversionRowWriter(Engine.WriteConnection, Kind, Requested, Axes.Select(Q).ToArray(),
                requestedSchema, requestedSchema.Select(DatabaseFieldValue.ParameterType).ToArray(), token, null, true);
            int done = 0; var watch = System.Diagnostics.Stopwatch.StartNew();
            foreach (var key in keys)
            {
                token.ThrowIfCancellationRequested(); writer.Add([key.X, key.Y, key.Z]); done++;
                // Progress fires at most every 200 ms, plus once with the final count.
                if (watch.ElapsedMilliseconds >= 200) { progress?.Invoke(done); watch.Restart(); }
            }
            writer.Complete(); progress?.Invoke(done);
        }
        internal void LoadActions(IEnumerable<BlockDatabaseKey> keys, Func<BlockDatabaseKey, object?[]> values,
            DatabaseWriteTransaction transaction, CancellationToken token, Action<int>? progress = null)
        {
            // Only collections can be checked for emptiness up front; an empty collection reports
            // 0 without opening a writer.
            if (keys is ICollection<BlockDatabaseKey> collection && collection.Count == 0) { progress?.Invoke(0); return; }
            using var writer = new BlockConversionRowWriter(Engine.WriteConnection, Kind, Actions, Axes.Concat(Values).Select(Q).ToArray(),
                ActionSchema, ActionSchema.Select(DatabaseFieldValue.ParameterType).ToArray(), token, transaction.NativeTransaction, true);
            // The row buffer is reused: slots 0 to 2 take X, Y and Z, and later slots take the
            // field values in order, with null stored as DBNull.
            var row = new object?[ActionSchema.Length]; int done = 0; var watch = System.Diagnostics.Stopwatch.StartNew();
            foreach (var key in keys)
            {
                token.ThrowIfCancellationRequested(); row[0] = key.X; row[1] = key.Y; row[2] = key.Z;
                var entries = values(key);
                for (int i = 0; i < entries.Length; i++) row[i + 3] = entries[i] ?? DBNull.Value;
                writer.Add(row); done++;
                if (watch.ElapsedMilliseconds >= 200) { progress?.Invoke(done); watch.Restart(); }
            }
            writer.Complete(); progress?.Invoke(done);
        }
        internal string TargetJoin(string stage) => Join(Table, TargetAxes, stage, Axes);
        /// <summary>
        /// On PostgreSQL the lock is limited to the block table; other engines get plain FOR
        /// UPDATE.
        /// </summary>
        internal string LockSuffix => Pg ? " FOR UPDATE OF " + Table : " FOR UPDATE";
        public void Dispose()
        {
            // Drop errors are swallowed, and IF EXISTS covers tables that were never created, so
            // Dispose also works after a partial setup.
            foreach (var table in new[] { Actions, Requested })
                try { Engine.ExecuteNonQuery("DROP TABLE IF EXISTS " + table); } catch (Exception) { }
        }
    }
}
