/*
 * Streams rows into a table, using binary COPY through Npgsql for PostgreSQL and multi-row
 * parameterized INSERT statements for the other database kinds. Callers pass each row to Add,
 * which normalizes its values and queues them either in an open importer or in a reusable grid of
 * parameters. Flush sends the queued rows and checks the copied count, and Commit ends the owned
 * transaction once enough rows have accumulated. The counters pending, bytes and inTransaction are
 * shared across these calls and reset as each stage completes. Complete must follow the last row
 * so the remainder is sent and committed, and Dispose then releases the importer, command and
 * owned transaction.
 */
using Npgsql;
using NpgsqlTypes;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
namespace RMFreeCore.Data.Blocks;
internal sealed class BlockConversionRowWriter : IDisposable
{
    private readonly IDbConnection connection;
    private readonly BlockDatabaseType kind;
    private readonly DbType[] types;
    private readonly CancellationToken cancellation;
    private readonly string prefix;
    private readonly string fullSql;
    private readonly int batchSize;
    private readonly int transactionSize;
    private readonly long packetBudget;
    private readonly long hardPacketLimit;
    private readonly IDbCommand command;
    private readonly IDataParameter[] parameters;
    private readonly CancellationTokenRegistration registration;
    private readonly NpgsqlDbType[] pgTypes;
    private readonly bool ownsTransaction;
    private readonly bool preserveStorageTypes;
    private IDbTransaction transaction;
    private NpgsqlBinaryImporter importer;
    private int pending;
    private int inTransaction;
    private long bytes;
    internal BlockConversionRowWriter(IDbConnection connection, BlockDatabaseType kind, string table, string[] names,
        DbColumnInfo[] columns, DbType[] types, CancellationToken cancellation,
        IDbTransaction existingTransaction = null, bool preserveStorageTypes = false)
    {
        this.connection = connection; this.kind = kind; this.types = types;
        this.cancellation = cancellation;
        transaction = existingTransaction;
        // When the caller supplies a transaction, Commit only resets the row counter, and Dispose
        // leaves that transaction alone.
        ownsTransaction = existingTransaction == null;
        this.preserveStorageTypes = preserveStorageTypes;
        var sqlite = kind is BlockDatabaseType.SQLite;
        // A commit is a transaction boundary and must not wait for an
        // unrelated full-width parameter batch to become due.
        transactionSize = sqlite ? 1000 : 8192;
        prefix = kind == BlockDatabaseType.PostgreSql
            ? $"COPY {table} ({String.Join(",", names)}) FROM STDIN (FORMAT BINARY)"
            : $"INSERT INTO {table} ({String.Join(",", names)}) VALUES ";
        // Types without a listed mapping fall back to Bytea.
        pgTypes = types.Select(t => t switch
        {
            DbType.Byte or DbType.Int16 => NpgsqlDbType.Smallint,
            DbType.Int32 => NpgsqlDbType.Integer,
            DbType.Int64 => NpgsqlDbType.Bigint,
            DbType.Decimal => NpgsqlDbType.Numeric,
            DbType.Single => NpgsqlDbType.Real,
            DbType.Double => NpgsqlDbType.Double,
            DbType.Boolean => NpgsqlDbType.Boolean,
            DbType.String => NpgsqlDbType.Text,
            DbType.DateTime => NpgsqlDbType.Timestamp,
            DbType.Guid => NpgsqlDbType.Uuid, _ => NpgsqlDbType.Bytea
        }).ToArray();
        // This runs only when storage types are preserved for PostgreSQL. It overrides the DbType
        // mapping with timestamptz, date, interval or time, taken from the column's CLR type or
        // SQL type name.
        if (preserveStorageTypes && kind == BlockDatabaseType.PostgreSql)
            for (var i = 0; i < columns.Length; i++)
            {
                var c = columns[i];
                if (c.DataType == typeof(DateTimeOffset)
                    || c.SqlTypeName is "timestamp with time zone" or "timestamptz")
                    pgTypes[i] = NpgsqlDbType.TimestampTz;
                else if (c.DataType == typeof(DateOnly) || c.SqlTypeName == "date") pgTypes[i] = NpgsqlDbType.Date;
                else if (c.DataType == typeof(TimeSpan))
                    pgTypes[i] = c.SqlTypeName == "interval" ? NpgsqlDbType.Interval : NpgsqlDbType.Time;
            }
        // This keeps each statement near 4000 placeholders. With 10 columns, 4000/10 gives 400
        // rows per batch; with 3 columns, 1333 is capped at 512; with over 4000 columns, it floors
        // at 1 row.
        batchSize = sqlite ? 1 : Math.Max(1, Math.Min(512, 4000 / names.Length));
        parameters = kind == BlockDatabaseType.PostgreSql
            ? [] : new IDataParameter[batchSize * names.Length];
        fullSql = "";
        try
        {
            // PostgreSQL needs no command or parameters, because its importer is opened lazily by
            // Add.
            if (kind == BlockDatabaseType.PostgreSql) return;
            if (!sqlite)
                using (var query = connection.CreateCommand())
                {
                    query.CommandText = "SELECT @@max_allowed_packet"; query.Transaction = existingTransaction;
                    var configured = Convert.ToInt64(query.ExecuteScalar());
                    // With a 64 MiB server setting, the soft budget is min(4 MiB, 32 MiB) = 4 MiB,
                    // and the hard limit is 64 MiB minus 512 bytes.
                    packetBudget = Math.Min(4L << 20, configured / 2);
                    hardPacketLimit = configured - 512;
                }
            command = connection.CreateCommand(); command.CommandTimeout = 300;
            for (var row = 0; row < batchSize; row++)
                for (var col = 0; col < names.Length; col++)
                {
                    // Slot numbering is row-major, so row 2, column 3 of a 10-column table is
                    // @p23; Add and Sql rely on the same formula.
                    var index = row * names.Length + col;
                    var parameter = command.CreateParameter();
                    parameter.ParameterName = "@p" + index; parameter.DbType = types[col];
                    parameter.Value = DBNull.Value;
                    if (parameter is IDbDataParameter typed)
                    {
                        // Size starts at 1 and is reset per value by Add for strings and binaries.
                        // Decimal columns default to precision 28 and scale 0 when the schema
                        // leaves them unset.
                        typed.Size = 1;
                        if (col < columns.Length && columns[col].DataType == typeof(decimal))
                        {
                            typed.Precision = (byte)(columns[col].NumericPrecision ?? 28);
                            typed.Scale = (byte)(columns[col].NumericScale ?? 0);
                        }
                    }
                    command.Parameters.Add(parameter); parameters[index] = parameter;
                }
            fullSql = Sql(batchSize);
            command.CommandText = fullSql;
            // Cancelling the token aborts a running statement on this path, and any exception from
            // Cancel is swallowed inside the callback.
            if (!sqlite) registration = cancellation.Register(() => { try { command.Cancel(); } catch { } });
        }
        catch
        {
            command?.Dispose(); throw;
        }
    }
    private string Sql(int rows) => prefix + String.Join(",",
        Enumerable.Range(0, rows).Select(row => "(" + String.Join(",",
            Enumerable.Range(0, types.Length).Select(col =>
                kind is BlockDatabaseType.SQLite
                    ? "?" : "@p" + (row * types.Length + col))) + ")"));
    /// <summary>
    /// DateTimes become UTC only for preserved timestamptz columns, and otherwise lose their kind.
    /// Guids become strings on MySQL and MariaDB, bytes widen to Int16 for Smallint, and chars
    /// become strings.
    /// </summary>
    private object Normalize(object value, int col)
    {
        if (value is DBNull) return value;
        if (value is DateTime date)
            return preserveStorageTypes && pgTypes[col] == NpgsqlDbType.TimestampTz
                ? date.ToUniversalTime()
                : DateTime.SpecifyKind(date, DateTimeKind.Unspecified);
        if (value is Guid id && kind is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb) return id.ToString();
        return types[col] switch
        {
            DbType.Int16 => Convert.ToInt16(value),
            DbType.Int32 => Convert.ToInt32(value),
            DbType.Int64 => Convert.ToInt64(value),
            DbType.Decimal => Convert.ToDecimal(value),
            DbType.Byte when kind == BlockDatabaseType.PostgreSql => Convert.ToInt16(value),
            DbType.String when value is char cc => cc.ToString(), _ => value
        };
    }
    internal void Add(object[] values)
    {
        cancellation.ThrowIfCancellationRequested();
        if (kind == BlockDatabaseType.PostgreSql)
        {
            // Each flush completes and disposes the importer, so the next row opens a fresh COPY.
            importer ??= ((NpgsqlConnection)connection).BeginBinaryImport(prefix);
            importer.Timeout = TimeSpan.FromSeconds(300); importer.StartRow();
            for (var i = 0; i < types.Length; i++)
            {
                var value = Normalize(values[i], i);
                if (value is DBNull) importer.WriteNull(); else importer.Write(value, pgTypes[i]);
            }
            // PostgreSQL has no packet estimate, so a COPY is closed after every transactionSize
            // (8192) rows.
            if (++pending == transactionSize) Flush(); return;
        }
        // This is a rough size in bytes: 32 per row, plus UTF-8 length + 16 for strings, length +
        // 16 for byte arrays, and 32 for any other value.
        var size = 32L;
        if (packetBudget > 0)
        {
            foreach (var value in values) size += value is string text
                ? Encoding.UTF8.GetByteCount(text) + 16L
                : value is byte[] binary ? binary.Length + 16L : 32L;
            if (size > hardPacketLimit) throw new InvalidDataException("Un bloque supera el tamaño de paquete admitido por el servidor.");
            // The queued rows are flushed before the new row is added. For example, with a 4 MiB
            // budget, 4,000,000 queued bytes plus a 300,000-byte row exceed the budget, so the new
            // row starts a fresh batch.
            if (pending > 0 && bytes + size > packetBudget) Flush();
        }
        // The owned transaction is opened on the first row after each commit.
        if (transaction == null) transaction = connection.BeginTransaction(IsolationLevel.ReadCommitted);
        command.Transaction = transaction;
        for (var i = 0; i < types.Length; i++)
        {
            var value = Normalize(values[i], i);
            var parameter = parameters[pending * types.Length + i]; parameter.Value = value;
            if (parameter is IDbDataParameter d)
            {
                if (types[i] == DbType.String) d.Size = Math.Max(1, value is string s ? s.Length : 1);
                if (types[i] == DbType.Binary) d.Size = Math.Max(1, value is byte[] b ? b.Length : 1);
            }
        }
            pending++; bytes += size;
        // The second condition flushes a partial batch at the transaction boundary. With 400-row
        // batches and 8192 rows per transaction, 8000 rows are already sent, so the flush happens
        // after 192 more rows instead of 400.
        if (pending == batchSize || inTransaction + pending >= transactionSize) Flush();
    }
    private void Flush()
    {
        if (pending == 0) return; cancellation.ThrowIfCancellationRequested();
        if (importer != null)
        {
            if ((long)importer.Complete() != pending) throw new InvalidDataException("La carga PostgreSQL no ha copiado todos los bloques.");
            importer.Dispose(); importer = null; pending = 0;
            return;
        }
        // A partial batch gets a shorter statement that references only the first pending ×
        // columns placeholders.
        command.CommandText = pending == batchSize ? fullSql : Sql(pending);
        if (kind is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb) command.Prepare();
        if (command.ExecuteNonQuery() != pending) throw new InvalidDataException("No se han copiado todos los bloques del lote.");
        inTransaction += pending;
        // Used slots are cleared back to DBNull so that values from earlier rows are not held.
        for (var i = 0; i < pending * types.Length; i++) parameters[i].Value = DBNull.Value;
        pending = 0; bytes = 0;
        // Commit once the configured target has been reached.
        if (inTransaction >= transactionSize) Commit();
    }
    private void Commit()
    {
        // A caller-supplied transaction is committed by its owner, so only the counter is reset
        // here.
        if (!ownsTransaction) { inTransaction = 0; return; }
        if (transaction == null) return;
        cancellation.ThrowIfCancellationRequested();
        transaction.Commit(); command.Transaction = null; transaction.Dispose();
        transaction = null; inTransaction = 0;
    }
    /// <summary>
    /// Flushing first ensures the final partial batch is inside the commit.
    /// </summary>
    internal void Complete() { Flush(); Commit(); }
    /// <summary>
    /// The nested finally blocks make sure each resource is disposed even when an earlier disposal
    /// throws. An owned transaction still open here is disposed without a commit.
    /// </summary>
    public void Dispose() { registration.Dispose(); try { importer?.Dispose(); } finally { try { command?.Dispose(); } finally { if (ownsTransaction) transaction?.Dispose(); } } }
}
