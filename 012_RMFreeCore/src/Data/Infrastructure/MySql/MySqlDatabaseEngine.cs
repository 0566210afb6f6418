/*
 * MySQL and MariaDB engine over MySqlConnector. Unless a connection is supplied, it builds one
 * from the host, user, password, optional port and database name. It adds backtick quoting,
 * MySqlParameter creation, a date-only field parameter, and a check that tables written in a
 * transaction use InnoDB. Schema reading, table listing and existence checks come from
 * ServerDatabaseEngineBase.
 */
using MySqlConnector;
using System.Data;
using System.Data.Common;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Infrastructure.MySql;

public sealed class MySqlDatabaseEngine : Server.ServerDatabaseEngineBase
{
    public MySqlDatabaseEngine(ConnectionInfo connInfo, string databaseName)
        : this(connInfo, databaseName, null)
    {
    }

    public MySqlDatabaseEngine(ConnectionInfo connInfo, string databaseName,
        IDbConnection? connection)
        : base(connInfo, databaseName,
            connection ?? CreateConnection(connInfo, databaseName))
    {
    }

    private static IDbConnection CreateConnection(ConnectionInfo info,
        string databaseName)
    {
        var builder = new MySqlConnectionStringBuilder
        {
            Server = info.Host,
            UserID = info.User,
            Password = info.Password,
            Database = databaseName
        };
        // A blank port leaves the driver's default, and non-numeric text makes uint.Parse throw.
        if (!string.IsNullOrWhiteSpace(info.Port))
            builder.Port = uint.Parse(info.Port);
        return new MySqlConnection(builder.ConnectionString);
    }

    public override string EscapeIdentifier(string name)
    {
        // Embedded backticks are doubled, so a`b becomes `a``b`.
        return "`" + name.Replace("`", "``") + "`";
    }

    public override IDataParameter CreateParameter(string name, object? value)
    {
        // A null value is sent as DBNull.Value, meaning SQL NULL.
        return new MySqlParameter(name, value ?? DBNull.Value);
    }

    public override IDataParameter CreateFieldParameter(string name,
        DbColumnInfo column, object? value)
    {
        // DATE columns (matched case-insensitively) get an explicit Date parameter holding only
        // the date part, so a value at 14:30 is sent as midnight of that day. Any non-DateTime
        // value, null included, becomes NULL.
        if (column.DataType == typeof(DateTime) &&
            string.Equals(column.SqlTypeName, "date",
                StringComparison.OrdinalIgnoreCase))
        {
            var date = new MySqlParameter(name, MySqlDbType.Date);
            date.Value = value is DateTime instant ? instant.Date : DBNull.Value;
            return date;
        }
        return base.CreateFieldParameter(name, column, value);
    }

    protected override void ValidateWriteTable(string tableName)
    {
        var parameter = CreateParameter("@table", tableName);
        var engineName = Convert.ToString(ExecuteScalar(
            "SELECT ENGINE FROM information_schema.TABLES " +
            "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @table",
            new[] { parameter }));
        // Only InnoDB passes. Another engine, or a missing table whose lookup yields no name,
        // throws NonTransactionalTable.
        if (!string.Equals(engineName, "InnoDB", StringComparison.OrdinalIgnoreCase))
            throw new ArgumentException("NonTransactionalTable");
    }
}
