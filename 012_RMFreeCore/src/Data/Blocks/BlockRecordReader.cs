/*
 * Looks up a single block row by its integer idx, idy and idz coordinates in an Access,
 * MySQL/MariaDB or PostgreSQL table. One open connection and one prepared command are kept across
 * calls. Read checks the data source context, builds the command through EnsureCommand when
 * needed, fills its three parameters by position and copies the first matching row into a
 * BlockRow. Switching to a different context object, any of the listed database errors, or Dispose
 * tears the connection down through CloseConnection. After an error, reads return null for five
 * seconds instead of reconnecting on every call.
 */
using RMFreeCore.Models;
using System.Data;
using System.Data.OleDb;
using MySqlConnector;
using Npgsql;

namespace RMFreeCore.Data.Blocks;

public sealed class BlockRecordReader : IDisposable
{
    /// <summary>
    /// Builds an unopened connection for a source. EnsureCommand opens it and CloseConnection
    /// disposes it, so the reader owns every connection the factory returns.
    /// </summary>
    private readonly Func<DbBlkInfo, IDbConnection> _connectionFactory;
    private BlockDataSourceContext? _context;
    private IDbConnection? _connection;
    private IDbCommand? _command;
    /// <summary>
    /// TickCount64 value before which Read returns null without touching the database; the initial
    /// 0 means there is no backoff.
    /// </summary>
    private long _retryAfter;
    private bool _disposed;

    public BlockRecordReader(Func<DbBlkInfo, IDbConnection>? connectionFactory = null) =>
        _connectionFactory = connectionFactory ?? CreateConnection;

    public BlockRow? Read(BlockDataSourceContext context, int idx, int idy, int idz)
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        // Contexts are compared by reference, so a new context object with equal settings still
        // forces a reconnect and clears any pending backoff.
        if (!ReferenceEquals(_context, context))
        {
            CloseConnection();
            _context = context;
            _retryAfter = 0;
        }
        // Example: a failure at tick 100000 sets _retryAfter to 105000, so calls up to tick 104999
        // return null at once.
        if (Environment.TickCount64 < _retryAfter) return null;
        try
        {
            // EnsureCommand adds the parameters in idx, idy, idz order, and the assignments below
            // rely on that order. With OleDb's positional "?" markers, the same order must also
            // match the WHERE predicates.
            EnsureCommand(context);
            ((IDataParameter)_command!.Parameters[0]).Value = idx;
            ((IDataParameter)_command.Parameters[1]).Value = idy;
            ((IDataParameter)_command.Parameters[2]).Value = idz;
            // SingleRow asks the provider for just the first row, matching the TOP 1 or LIMIT 1 in
            // the SQL.
            using var reader = _command.ExecuteReader(CommandBehavior.SingleRow);
            if (!reader.Read()) return null;
            var row = new BlockRow();
            // Each column is stored under the name the reader reports, and DBNull becomes a null
            // value.
            for (var i = 0; i < reader.FieldCount; i++)
                row.Values.Add(reader.GetName(i), reader.IsDBNull(i) ? null : reader.GetValue(i));
            return row;
        }
        catch (Exception ex) when (ex is System.Data.Common.DbException or IOException or InvalidOperationException
                                       or ArgumentException or NotSupportedException or UnauthorizedAccessException
                                       or FormatException or OverflowException)
        {
            // Discarding the connection makes the first attempt after the backoff rebuild the
            // command from scratch. FormatException and OverflowException also cover a port string
            // rejected in CreateConnection.
            CloseConnection();
            _retryAfter = Environment.TickCount64 + 5000;
            return null;
        }
    }


    private void EnsureCommand(BlockDataSourceContext context)
    {
        // An existing command is reused only while its connection is still open; any other state
        // rebuilds both.
        if (_command is not null && _connection?.State == ConnectionState.Open) return;
        CloseConnection();
        var info = context.DatabaseInfo;
        if (string.IsNullOrWhiteSpace(info.NombreTablaBlks)) throw new ArgumentException("No block source table configured.");
        _connection = _connectionFactory(info);
        _connection.Open();
        var columns = new List<string>();
        var where = context.WhereClause;
        // For PostgreSQL, the real column names are read with a zero-row schema query, so quoted
        // identifiers match the table's actual case and the where clause fields can be quoted
        // against them. Other types leave columns empty.
        if (info.TipoDb == BlockDatabaseType.PostgreSql)
        {
            using var schema = _connection.CreateCommand();
            schema.CommandTimeout = 3;
            schema.CommandText = $"SELECT * FROM {Escape(info.TipoDb, info.NombreTablaBlks)} LIMIT 0";
            using var fields = schema.ExecuteReader(CommandBehavior.SchemaOnly);
            for (var i = 0; i < fields.FieldCount; i++) columns.Add(fields.GetName(i));
            if (!string.IsNullOrWhiteSpace(where)) where = Infrastructure.PostgreSql.PostgreSqlSqlNames.QuoteFields(where, columns);
        }
        _command = _connection.CreateCommand();
        _command.CommandTimeout = 3;
        // True only for the two OleDb-backed MDB types, which take positional "?" markers and TOP
        // 1 instead of named parameters and LIMIT 1.
        var sqlServer = info.TipoDb is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;
        var predicates = new List<string>();
        foreach (var key in new[] { "idx", "idy", "idz" })
        {
            var parameter = _command.CreateParameter();
            parameter.ParameterName = "@" + key;
            parameter.DbType = DbType.Int32;
            parameter.Value = 0;
            _command.Parameters.Add(parameter);
            // Falls back to the lowercase key when no schema was read or no column matches
            // case-insensitively; for example, a PostgreSQL column IDX yields "IDX" = @idx.
            var column = columns.FirstOrDefault(name => name.Equals(key, StringComparison.OrdinalIgnoreCase)) ?? key;
            predicates.Add($"{Escape(info.TipoDb, column)} = {(sqlServer ? "?" : parameter.ParameterName)}");
        }
        // Example for MySQL and a table named blocks: SELECT * FROM `blocks` WHERE `idx` = @idx
        // AND `idy` = @idy AND `idz` = @idz, then the context's where clause in parentheses, then
        // LIMIT 1.
        _command.CommandText = $"SELECT {(sqlServer ? "TOP 1 " : "")}* FROM {Escape(info.TipoDb, info.NombreTablaBlks)} " +
            $"WHERE {string.Join(" AND ", predicates)}";
        if (!string.IsNullOrWhiteSpace(where)) _command.CommandText += " AND (" + where + ")";
        if (!sqlServer) _command.CommandText += " LIMIT 1";
        // Providers that cannot prepare commands throw NotSupportedException, which is ignored so
        // the command still runs unprepared.
        try { _command.Prepare(); } catch (NotSupportedException) { }
    }


    /// <summary>
    /// Wraps an identifier in the quote characters of the database type and doubles any embedded
    /// closing quote; for example, a]b becomes [a]]b] for MDB.
    /// </summary>
    private static string Escape(BlockDatabaseType type, string identifier) => type switch
    {
        BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE => "[" + identifier.Replace("]", "]]") + "]",
        BlockDatabaseType.MySql or BlockDatabaseType.MariaDb => "`" + identifier.Replace("`", "``") + "`",
        BlockDatabaseType.PostgreSql => "\"" + identifier.Replace("\"", "\"\"") + "\"",
        _ => throw new NotSupportedException("Unsupported block database type.")
    };


    /// <summary>
    /// Builds an unopened connection from the source's settings. MDB files go through the ACE OLEDB
    /// provider, using the directory plus the file name. Server types get a three-second connect
    /// and command timeout, plus an optional port that uint.Parse or int.Parse may reject.
    /// </summary>
    private static IDbConnection CreateConnection(DbBlkInfo info)
    {
        var c = info.Conexion;
        switch (info.TipoDb)
        {
            case BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE:
                return new OleDbConnection(new OleDbConnectionStringBuilder
                {
                    Provider = "Microsoft.ACE.OLEDB.12.0",
                    DataSource = Path.Combine(info.Directorio, info.NombreDbBlks),
                    PersistSecurityInfo = false
                }.ConnectionString);
            case BlockDatabaseType.MySql or BlockDatabaseType.MariaDb:
                var my = new MySqlConnectionStringBuilder
                {
                    Server = c.Host, UserID = c.User, Password = c.Password,
                    Database = info.GeodataDb, ConnectionTimeout = 3u, DefaultCommandTimeout = 3u
                };
                if (!string.IsNullOrWhiteSpace(c.Port)) my.Port = uint.Parse(c.Port);
                return new MySqlConnection(my.ConnectionString);
            case BlockDatabaseType.PostgreSql:
                var pg = new NpgsqlConnectionStringBuilder
                {
                    Host = c.Host, Username = c.User, Password = c.Password,
                    Database = info.GeodataDb, Timeout = 3, CommandTimeout = 3
                };
                if (!string.IsNullOrWhiteSpace(c.Port)) pg.Port = int.Parse(c.Port);
                return new NpgsqlConnection(pg.ConnectionString);
            default: throw new NotSupportedException("Unsupported block database type.");
        }
    }
    /// <summary>
    /// The finally block still disposes the connection and clears both fields even if disposing the
    /// command throws.
    /// </summary>
    private void CloseConnection()
    {
        try { _command?.Dispose(); }
        finally { _command = null; _connection?.Dispose(); _connection = null; }
    }
    /// <summary>
    /// Repeated calls do nothing; any later Read call throws ObjectDisposedException.
    /// </summary>
    public void Dispose()
    {
        if (_disposed) return;
        _disposed = true;
        CloseConnection();
        _context = null;
    }
}
