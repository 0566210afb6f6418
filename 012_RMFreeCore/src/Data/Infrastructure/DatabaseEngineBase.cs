using System.Data;

namespace RMFreeCore.Data.Infrastructure;

public abstract class DatabaseEngineBase : IDatabaseEngine, IDisposable
{
    protected readonly IDbConnection Connection;

    /// <summary>Exposes the engine's open connection to providers that build write plans
    /// (e.g. pk-preserving differential import). Callers must not close or dispose it.</summary>
    internal IDbConnection WriteConnection => Connection;

    /// <summary>
    /// Takes ownership of the connection: it is opened if needed and disposed when opening fails,
    /// so the caller must not reuse it after an exception.
    /// </summary>
    protected DatabaseEngineBase(IDbConnection connection)
    {
        Connection = connection;
        try
        {
            if (Connection.State != ConnectionState.Open)
            {
                Connection.Open();
            }
        }
        catch
        {
            Connection.Dispose();
            throw;
        }
    }

    /// <summary>Engine-safe chunk size for primary-key equality probes handling arbitrary
    /// client keys. Capped well below the smallest engine placeholder budget (MDB,
    /// ~2,000); engines without a cap (SQLite/MySQL/PostgreSQL) do not need to override.</summary>
    public virtual int KeyBatchSize => 512;

    /// <summary>Engine parameter-placeholder syntax for a zero-based logical name.
    /// Positional engines (MDB, MySQL) ignore the name and return their own token.</summary>
    public virtual string ParameterPlaceholder(string name) => name;

    /// <summary>
    /// Writes default to Serializable; engines may lower it.
    /// </summary>
    protected virtual IsolationLevel WriteIsolation => IsolationLevel.Serializable;
    protected virtual void ValidateWriteTable(string tableName) { }

    public DatabaseWriteTransaction BeginWriteTransaction(string tableName)
    {
        if (string.IsNullOrWhiteSpace(tableName)) throw new ArgumentException("A table name is required.");
        // Runs after the blank check, so overrides never see an empty name.
        ValidateWriteTable(tableName);
        return new DatabaseWriteTransaction(Connection, WriteIsolation);
    }

    private IDbCommand CreateCommand(string sql, IEnumerable<IDataParameter>? parameters)
    {
        // The command is disposed if setting text or parameters fails, so nothing leaks before it
        // is returned.
        var command = Connection.CreateCommand();
        try
        {
            command.CommandText = sql;
            if (parameters is not null)
            {
                foreach (var p in parameters) command.Parameters.Add(p);
            }
            return command;
        }
        catch
        {
            command.Dispose();
            throw;
        }
    }

    public IDataReader ExecuteReader(string sql, IEnumerable<IDataParameter>? parameters = null)
    {
        // CommandDataReader owns and disposes the command, including early/transitive reader disposal.
        var command = CreateCommand(sql, parameters);
        try
        {
            // If ExecuteReader throws, the command is disposed here; once wrapped, the reader owns
            // it.
            return new CommandDataReader(command.ExecuteReader(), command);
        }
        catch
        {
            command.Dispose();
            throw;
        }
    }

    public DataTable ExecuteQuery(string sql, IEnumerable<IDataParameter>? parameters = null)
    {
        // Load reads all rows before disposal, which also frees the command.
        using var reader = ExecuteReader(sql, parameters);
        var table = new DataTable();
        table.Load(reader);
        return table;
    }

    public int ExecuteNonQuery(string sql, IEnumerable<IDataParameter>? parameters = null)
    {
        using var cmd = CreateCommand(sql, parameters);
        return cmd.ExecuteNonQuery();
    }

    public object? ExecuteScalar(string sql, IEnumerable<IDataParameter>? parameters = null)
    {
        using var cmd = CreateCommand(sql, parameters);
        return cmd.ExecuteScalar();
    }

    public abstract IDataParameter CreateParameter(string name, object? value);

    public virtual IDataParameter CreateFieldParameter(string name, DbColumnInfo column, object? value)
    {
        IDataParameter p = CreateParameter(name, value);
        p.DbType = DatabaseFieldValue.ParameterType(column);
        // A char value is sent as a one-character string.
        if (value is char character) p.Value = character.ToString();
        if (p is IDbDataParameter textParameter && p.DbType == DbType.String)
            textParameter.Size = Math.Max(1, value as string is { } s ? s.Length : 1);
        if (p is IDbDataParameter decimalParameter && column.DataType == typeof(decimal))
        {
            // Provider decimal parameters have byte precision/scale.
            if (column.NumericPrecision is > 0 and <= byte.MaxValue) decimalParameter.Precision = (byte)column.NumericPrecision;
            // Scale is limited to 0 through 28, the range System.Decimal can hold.
            if (column.NumericScale is >= 0 and <= 28) decimalParameter.Scale = (byte)column.NumericScale;
        }
        return p;
    }

    public abstract string EscapeIdentifier(string name);
    public abstract List<DbColumnInfo> GetTableSchema(string tableName);
    public abstract bool TableExists(string tableName);
    public abstract List<string> ListTableNames();

    /// <summary>
    /// Disposes the connection handed out through WriteConnection too.
    /// </summary>
    public void Dispose() => Connection.Dispose();
}
