/*
 * Wraps a connection's transaction so that every command it creates is bound to it, starts with a
 * 60-second timeout and honours a cancellation token. A transaction is only created internally,
 * and it begins at construction. The caller creates and runs commands, then calls Commit or
 * Rollback; after either one, CreateCommand refuses.
 */
using System.Data;
using System.Threading;

namespace RMFreeCore.Data.Infrastructure;

public sealed class DatabaseWriteTransaction : IDisposable
{
    private readonly IDbConnection _connection;
    private readonly IDbTransaction _transaction;
    /// <summary>
    /// Set only once Commit or Rollback returns without throwing; CreateCommand is the only member
    /// that checks it.
    /// </summary>
    private bool _finished;

    internal IDbTransaction NativeTransaction => _transaction;

    internal DatabaseWriteTransaction(IDbConnection connection, IsolationLevel isolation)
    {
        _connection = connection;
        _transaction = connection.BeginTransaction(isolation);
    }

    public DatabaseWriteCommand CreateCommand(CancellationToken cancellation = default)
    {
        if (_finished)
            throw new InvalidOperationException("The transaction has finished.");
        // The token is checked when the command is created and again before each execution.
        cancellation.ThrowIfCancellationRequested();
        return new DatabaseWriteCommand(_connection, _transaction, cancellation);
    }

    public void Commit()
    {
        _transaction.Commit();
        _finished = true;
    }

    public void Rollback()
    {
        _transaction.Rollback();
        _finished = true;
    }

    /// <summary>
    /// Disposes only the transaction; the connection it was started on is not closed here.
    /// </summary>
    public void Dispose() => _transaction.Dispose();
}

public sealed class DatabaseWriteCommand : IDisposable
{
    private readonly IDbCommand _command;
    private readonly CancellationToken _cancellation;
    private readonly CancellationTokenRegistration _registration;

    internal DatabaseWriteCommand(IDbConnection connection, IDbTransaction transaction,
        CancellationToken cancellation)
    {
        _command = connection.CreateCommand();
        try
        {
            _command.Transaction = transaction;
            _command.CommandTimeout = 60;
            _cancellation = cancellation;
            // For OleDbCommand no callback is registered, so the token is only checked before
            // execution. For every other command, cancellation calls Cancel on it, and exceptions
            // from Cancel are swallowed so the token's callback never throws.
            _registration = _command is System.Data.OleDb.OleDbCommand
                ? default
                : cancellation.Register(() =>
                {
                    try { _command.Cancel(); }
                    catch (Exception) { }
                });
        }
        catch
        {
            // If setup fails, the command is disposed before the exception is rethrown.
            _command.Dispose();
            throw;
        }
    }

    public string CommandText
    {
        get => _command.CommandText;
        set => _command.CommandText = value;
    }

    public int CommandTimeout
    {
        get => _command.CommandTimeout;
        set => _command.CommandTimeout = value;
    }

    public IDataParameterCollection Parameters => _command.Parameters;

    public IDataReader ExecuteReader()
    {
        _cancellation.ThrowIfCancellationRequested();
        return _command.ExecuteReader();
    }

    public int ExecuteNonQuery()
    {
        _cancellation.ThrowIfCancellationRequested();
        return _command.ExecuteNonQuery();
    }

    public void Dispose()
    {
        // The registration is removed first, so a late cancellation cannot call Cancel on a
        // command that has already been disposed.
        _registration.Dispose();
        _command.Dispose();
    }
}
