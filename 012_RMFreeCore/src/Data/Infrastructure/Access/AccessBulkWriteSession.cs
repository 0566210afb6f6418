/*
 * Keeps one late-bound ADODB connection open so a caller can run many SQL statements in a single
 * transaction against an Access database, with the per-file lock limit raised first and restored
 * on disposal. The constructor creates a log file in the temp folder, connects, raises the lock
 * limit and sets the isolation level; if any step fails, it disposes what was built and rethrows.
 * Begin, Commit, Rollback, Execute, ExecuteParameterized and First all pass through Run, which
 * times each call, writes START/END lines and tags exceptions. Dispose rolls back an open
 * transaction, restores the lock limit, closes and releases the connection, then closes the log.
 */
using System.Data;
using System.Data.OleDb;
using System.Collections.Generic;
using System.Diagnostics;

namespace RMFreeCore.Data.Infrastructure.Access;

/// <summary>
/// Keeps one Access/ACE connection open for a large transactional write.
/// </summary>
internal sealed class AccessBulkWriteSession : IDisposable
{
    /// <summary>
    /// Applied both to the connection and to each ADODB.Command built in ExecuteParameterized.
    /// </summary>
    private const int CommandTimeoutSeconds = 300;
    private object? _connection;
    /// <summary>
    /// Becomes true only after BeginTrans succeeds, because Run rethrows before the assignment.
    /// Rollback checks it, so Dispose issues no rollback when no transaction is open.
    /// </summary>
    private bool _transaction;
    /// <summary>
    /// Stays null if the constructor fails before reading the limit, so Dispose restores only a
    /// value it actually captured.
    /// </summary>
    private int? _originalLimit;
    /// <summary>
    /// Null when the log file could not be created; Log then writes nothing.
    /// </summary>
    private StreamWriter? _diagnostics;

    internal string? DiagnosticsPath { get; private set; }

    /// <summary>
    /// Allows eight locks per row, with a floor of 1,000,000 and a cap of int.MaxValue. The value
    /// is widened to long before multiplying so it cannot overflow. For example, 50,000 rows gives
    /// 400,000, which is clamped up to 1,000,000, and 300,000,000 rows gives 2.4 billion, which is
    /// clamped to int.MaxValue.
    /// </summary>
    internal static int RequiredLocks(int rows)
    {
        return (int)Math.Clamp((long)rows * 8, 1_000_000, int.MaxValue);
    }

    internal AccessBulkWriteSession(string connectionString, int lockLimit)
    {
        try
        {
            // Only IO and access errors are ignored here, so the session still runs without a log;
            // any other exception reaches the outer catch.
            try
            {
                var directory = Path.Combine(Path.GetTempPath(), "RecMinX", "AccessWrites");
                Directory.CreateDirectory(directory);
                DiagnosticsPath = Path.Combine(
                    directory,
                    $"{DateTime.UtcNow:yyyyMMdd-HHmmss}-{Guid.NewGuid():N}.log");
                // CreateNew together with the timestamp-and-GUID name keeps concurrent sessions
                // apart. ReadWrite sharing lets the log be read while open, and AutoFlush puts
                // each line on disk as soon as it is written.
                _diagnostics = new StreamWriter(new FileStream(
                    DiagnosticsPath,
                    FileMode.CreateNew,
                    FileAccess.Write,
                    FileShare.ReadWrite))
                { AutoFlush = true };
                Log("Writer v2; assembly=" + typeof(AccessBulkWriteSession).Assembly.Location
                    + "; MVID=" + typeof(AccessBulkWriteSession).Module.ModuleVersionId
                    + "; PID=" + Environment.ProcessId);
            }
            catch (Exception exception) when (exception is IOException
                or UnauthorizedAccessException)
            {
            }

            // ADODB is resolved by ProgID at run time. If it is not registered, this throws and
            // the outer catch disposes the partial session.
            var comType = Type.GetTypeFromProgID("ADODB.Connection")
                ?? throw new InvalidOperationException("ADODB.Connection is unavailable.");
            _connection = Activator.CreateInstance(comType);
            dynamic connection = _connection!;
            connection.ConnectionTimeout = 30;
            connection.CommandTimeout = CommandTimeoutSeconds;
            connection.Open(connectionString);
            Log("Connected; database=" + new OleDbConnectionStringBuilder(connectionString).DataSource);
            // The original limit is read before it is changed, so Dispose can put it back.
            _originalLimit = LockLimit;
            SetLockLimit(lockLimit);
            // The limit is read back after setting it, and the constructor refuses to continue if
            // the stored value is below what was requested.
            if (LockLimit < lockLimit)
                throw new InvalidOperationException("Access did not accept the transaction lock limit.");
            Log("MaxLocksPerFile=" + LockLimit);

            // ADODB isolation level enum value.
            const int adXactReadCommitted = 4096;
            connection.IsolationLevel = adXactReadCommitted;
        }
        catch
        {
            Dispose();
            throw;
        }
    }

    /// <summary>
    /// Queries the provider property on every read rather than caching it. The Properties
    /// collection and the property object are released even if the conversion throws.
    /// </summary>
    internal int LockLimit
    {
        get
        {
            dynamic? properties = null;
            dynamic? value = null;
            try
            {
                dynamic connection = _connection!;
                properties = connection.Properties;
                value = properties.Item["Jet OLEDB:Max Locks Per File"];
                return Convert.ToInt32(value.Value);
            }
            finally
            {
                Release(value);
                Release(properties);
            }
        }
    }

    private void SetLockLimit(int value)
    {
        SetProperty("Jet OLEDB:Max Locks Per File", value);
    }

    private void SetProperty(string name, object value)
    {
        dynamic? properties = null;
        dynamic? property = null;
        try
        {
            dynamic connection = _connection!;
            properties = connection.Properties;
            property = properties.Item[name];
            property.Value = value;
        }
        finally
        {
            Release(property);
            Release(properties);
        }
    }

    /// <summary>
    /// Swallows IO and disposed-writer errors so that logging never interrupts database work.
    /// </summary>
    private void Log(string message)
    {
        try
        {
            _diagnostics?.WriteLine($"{DateTime.UtcNow:O} {message}");
        }
        catch (IOException)
        {
        }
        catch (ObjectDisposedException)
        {
        }
    }

    internal void Note(string message)
    {
        Log(message);
    }

    /// <summary>
    /// On failure, adds the SQL text, elapsed seconds and, if present, the log path to
    /// exception.Data, then rethrows the original exception. The finally block writes the END line
    /// on both paths.
    /// </summary>
    private T Run<T>(string operation, string sql, Func<T> action)
    {
        var stopwatch = Stopwatch.StartNew();
        Log($"START {operation} {sql}");
        try
        {
            return action();
        }
        catch (Exception exception)
        {
            exception.Data["Access.CommandText"] = sql;
            exception.Data["Access.ElapsedSeconds"] = stopwatch.Elapsed.TotalSeconds;
            if (DiagnosticsPath is not null)
                exception.Data["Access.DiagnosticsPath"] = DiagnosticsPath;
            Log($"ERROR {operation} {exception.GetType().Name} 0x{exception.HResult:X8} {exception.Message}");
            throw;
        }
        finally
        {
            Log($"END {operation} {stopwatch.Elapsed.TotalSeconds:F3} s");
        }
    }

    internal void Begin()
    {
        // Transaction calls have no SQL, so an empty string is logged and attached.
        Run(nameof(Begin), "", () =>
        {
            dynamic connection = _connection!;
            connection.BeginTrans();
            return 0;
        });
        _transaction = true;
    }

    internal void Commit()
    {
        Run(nameof(Commit), "", () =>
        {
            dynamic connection = _connection!;
            connection.CommitTrans();
            return 0;
        });
        _transaction = false;
    }

    internal void Rollback()
    {
        if (!_transaction)
            return;
        Run(nameof(Rollback), "", () =>
        {
            dynamic connection = _connection!;
            connection.RollbackTrans();
            return 0;
        });
        _transaction = false;
    }

    /// <summary>
    /// Cancellation is checked only before the statement starts; a statement already running is not
    /// interrupted. The affected-row count arrives through the out argument and is converted to
    /// int.
    /// </summary>
    internal int Execute(string sql, CancellationToken cancellation = default)
    {
        cancellation.ThrowIfCancellationRequested();
        object affected = 0;
        dynamic? result = null;
        try
        {
            result = Run(nameof(Execute), sql, () =>
            {
                dynamic connection = _connection!;

                // ADODB adCmdText | adExecuteNoRecords.
                return connection.Execute(sql, out affected, 1 | 128);
            });
            Log("Affected=" + affected);
            return Convert.ToInt32(affected);
        }
        finally
        {
            Release(result);
        }
    }

    internal int ExecuteParameterized(
        string sql,
        IReadOnlyList<IDataParameter> values,
        CancellationToken cancellation)
    {
        cancellation.ThrowIfCancellationRequested();
        dynamic? command = null;
        dynamic? parameters = null;
        dynamic? result = null;
        try
        {
            // Every entry in values must be an OleDbParameter, or the casts below throw
            // InvalidCastException. Each ADO parameter is created with direction 1, a size of at
            // least 1, and DBNull in place of null.
            command = Activator.CreateInstance(Type.GetTypeFromProgID("ADODB.Command")!);
            dynamic activeCommand = command!;
            activeCommand.ActiveConnection = _connection!;
            activeCommand.CommandType = 1;
            activeCommand.CommandTimeout = CommandTimeoutSeconds;
            activeCommand.CommandText = sql;
            parameters = activeCommand.Parameters;
            foreach (var value in values)
            {
                dynamic? parameter = null;
                try
                {
                    parameter = activeCommand.CreateParameter(
                        value.ParameterName,
                        (int)((OleDbParameter)value).OleDbType,
                        1,
                        Math.Max(1, ((OleDbParameter)value).Size),
                        value.Value ?? DBNull.Value);
                    if (((OleDbParameter)value).Precision > 0)
                        parameter.Precision = ((OleDbParameter)value).Precision;
                    if (((OleDbParameter)value).OleDbType
                        is OleDbType.Decimal or OleDbType.Numeric)
                    {
                        parameter.NumericScale = ((OleDbParameter)value).Scale;
                    }
                    parameter.Value = value.Value ?? DBNull.Value;
                    parameters.Append(parameter);
                }
                finally
                {
                    // The local reference is released once the parameter has been appended to the
                    // command's collection.
                    Release(parameter);
                }
            }

            object affected = 0;
            // Type.Missing is passed for the parameters argument, so the command uses the
            // collection appended above.
            result = Run(nameof(ExecuteParameterized), sql,
                () => activeCommand.Execute(
                    out affected,
                    Type.Missing,
                    1 | 128));
            Log("Affected=" + affected);
            return Convert.ToInt32(affected);
        }
        finally
        {
            Release(result);
            Release(parameters);
            Release(command);
        }
    }

    /// <summary>
    /// Returns the first row's field values in column order, with DBNull mapped to null, or null
    /// when the query yields no rows. Unlike Execute, only option 1 is passed, so a recordset comes
    /// back; a single COUNT query, for example, returns a one-element array.
    /// </summary>
    internal object?[]? First(string sql, CancellationToken cancellation = default)
    {
        cancellation.ThrowIfCancellationRequested();
        object affected = 0;
        dynamic? recordSet = null;
        dynamic? fields = null;
        try
        {
            recordSet = Run(nameof(First), sql, () =>
            {
                dynamic connection = _connection!;
                return connection.Execute(sql, out affected, 1);
            });
            if ((bool)recordSet.EOF)
                return null;
            fields = recordSet.Fields;
            var values = new object?[(int)fields.Count];
            for (var i = 0; i < values.Length; i++)
            {
                dynamic? field = null;
                try
                {
                    field = fields.Item[i];
                    var raw = field.Value;
                    values[i] = raw is DBNull ? null : raw;
                }
                finally
                {
                    Release(field);
                }
            }
            return values;
        }
        finally
        {
            Release(fields);
            if (recordSet is not null)
            {
                // The recordset is closed before its reference is released, and Release still runs
                // if Close throws.
                try { recordSet.Close(); }
                finally { Release(recordSet); }
            }
        }
    }

    /// <summary>
    /// FinalReleaseComObject drops every reference the runtime wrapper holds. Nulls and non-COM
    /// values are ignored.
    /// </summary>
    private static void Release(object? value)
    {
        if (value is not null && System.Runtime.InteropServices.Marshal.IsComObject(value))
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(value);
    }

    private void CloseDiagnostics()
    {
        try { _diagnostics?.Dispose(); }
        catch (IOException) { }
        finally { _diagnostics = null; }
    }

    /// <summary>
    /// Each cleanup step has its own try, so one failure does not skip the steps after it. A null
    /// connection means construction failed before the COM object existed or Dispose already ran,
    /// so a repeated call only closes the log.
    /// </summary>
    public void Dispose()
    {
        if (_connection is null)
        {
            CloseDiagnostics();
            return;
        }
        try
        {
            Rollback();
        }
        catch (Exception)
        {
        }
        try
        {
            if (_originalLimit is { } limit)
                SetLockLimit(limit);
        }
        catch (Exception)
        {
        }
        try
        {
            dynamic connection = _connection;
            // ADO state 0 means closed, so Close is called only on a connection that is not
            // closed.
            if ((int)connection.State != 0)
                connection.Close();
        }
        catch (Exception)
        {
        }
        try
        {
            Release(_connection);
        }
        catch (Exception)
        {
        }
        _connection = null;
        // Logged before CloseDiagnostics, while the writer is still open.
        Log("Disposed");
        CloseDiagnostics();
    }
}
