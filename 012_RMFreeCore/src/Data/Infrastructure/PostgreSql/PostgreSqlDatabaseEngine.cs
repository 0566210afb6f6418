/*
 * PostgreSQL engine over Npgsql. It builds its connection like the MySQL engine and quotes
 * identifiers with double quotes. Its schema reading also marks generated columns read-only, and
 * its field parameters use explicit Npgsql types for dates, timestamps, times and intervals. It
 * also hosts AccessLiteral, a static helper that formats a value as Access SQL text without using
 * any connection.
 */
using Npgsql;
using NpgsqlTypes;
using System.Data;
using System.Data.Common;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Infrastructure.PostgreSql;

public sealed class PostgreSqlDatabaseEngine : Server.ServerDatabaseEngineBase
{
    public PostgreSqlDatabaseEngine(ConnectionInfo connInfo, string databaseName)
        : this(connInfo, databaseName, null)
    {
    }

    public PostgreSqlDatabaseEngine(ConnectionInfo connInfo, string databaseName,
        IDbConnection? connection)
        : base(connInfo, databaseName,
            connection ?? CreateConnection(connInfo, databaseName))
    {
    }

    private static IDbConnection CreateConnection(ConnectionInfo info,
        string databaseName)
    {
        var builder = new NpgsqlConnectionStringBuilder
        {
            Host = info.Host,
            Username = info.User,
            Password = info.Password,
            Database = databaseName
        };
        // A blank port keeps the driver default, and non-numeric text makes int.Parse throw.
        if (!string.IsNullOrWhiteSpace(info.Port))
            builder.Port = int.Parse(info.Port);
        return new NpgsqlConnection(builder.ConnectionString);
    }

    public override string EscapeIdentifier(string name)
    {
        // Embedded double quotes are doubled, so a"b becomes "a""b".
        return "\"" + name.Replace("\"", "\"\"") + "\"";
    }

    public override List<DbColumnInfo> GetTableSchema(string tableName)
    {
        var columns = base.GetTableSchema(tableName);
        // The table name is passed quoted and cast to regclass, so the server resolves it as an
        // exact-case identifier through its search path. Columns marked ALWAYS generated are then
        // flagged read-only, on top of the base flags, so Validate refuses writes to them. Names
        // match ordinally.
        using var reader = ExecuteReader(
            "SELECT c.column_name\r\n" +
            "FROM information_schema.columns c\r\n" +
            "JOIN pg_catalog.pg_namespace n ON n.nspname = c.table_schema\r\n" +
            "JOIN pg_catalog.pg_class t ON t.relnamespace = n.oid AND t.relname = c.table_name\r\n" +
            "WHERE t.oid = CAST(@table AS regclass) AND c.is_generated = 'ALWAYS'",
            new[] { CreateParameter("@table", EscapeIdentifier(tableName)) });
        var readOnly = new HashSet<string>(StringComparer.Ordinal);
        while (reader.Read())
            readOnly.Add(reader.GetString(0));
        foreach (var column in columns)
            if (readOnly.Contains(column.Name))
                column.IsReadOnly = true;
        return columns;
    }

    public override IDataParameter CreateParameter(string name, object? value)
    {
        return new NpgsqlParameter(name, value ?? DBNull.Value);
    }

    public override IDataParameter CreateFieldParameter(string name,
        DbColumnInfo column, object? value)
    {
        if (column.DataType == typeof(DateTime))
        {
            // Type names are compared exactly, so only the lowercase spellings select date or
            // timestamptz handling.
            var withTimeZone = column.SqlTypeName is
                "timestamp with time zone" or "timestamptz";
            var domain = column.SqlTypeName == "date";
            var date = new NpgsqlParameter(name, domain ? NpgsqlDbType.Date :
                withTimeZone ? NpgsqlDbType.TimestampTz : NpgsqlDbType.Timestamp);
            // A date column sends only the date part. A timestamptz column converts to UTC. A
            // plain timestamp keeps the clock time with Kind set to Unspecified. For example, a
            // local 10:00 in UTC+2 is sent as 08:00 UTC to timestamptz but as 10:00 to timestamp.
            date.Value = value is DateTime instant ? domain ? instant.Date :
                withTimeZone ? instant.ToUniversalTime() :
                DateTime.SpecifyKind(instant, DateTimeKind.Unspecified) :
                DBNull.Value;
            return date;
        }
        // A TimeSpan goes to an interval when the column type is "interval" and to a time of day
        // otherwise.
        if (column.DataType == typeof(TimeSpan))
            return new NpgsqlParameter(name,
                column.SqlTypeName == "interval" ? NpgsqlDbType.Interval :
                NpgsqlDbType.Time)
            {
                Value = value ?? DBNull.Value
            };
        if (column.DataType == typeof(DateTimeOffset))
        {
            var instant = new NpgsqlParameter(name, NpgsqlDbType.TimestampTz);
            // A DateTimeOffset is always sent in UTC, so 10:00+02:00 becomes 08:00+00:00.
            instant.Value = value is DateTimeOffset offset ?
                offset.ToUniversalTime() : DBNull.Value;
            return instant;
        }

        return base.CreateFieldParameter(name, column, value);
    }

    /// <summary>
    /// The value, converted to the column's type, as an Access SQL literal; the Access calculation
    /// copy in BlockDatabaseUpdater writes its UPDATE statements with these.
    /// </summary>
    public static string AccessLiteral(DbColumnInfo column, object? value)
    {
        // A convertible value whose type differs from the column's is first converted to that
        // type, so an int 5 for a double column becomes 5.0 and prints as "5". Strings are never
        // converted and always become quoted text.
        if (value is IConvertible && value is not string && column.DataType != typeof(object) && value.GetType() != column.DataType)
            value = Convert.ChangeType(value, Nullable.GetUnderlyingType(column.DataType) ?? column.DataType, System.Globalization.CultureInfo.InvariantCulture);
        // Single quotes are doubled in text and char values, and booleans print as True or False.
        // Dates use #yyyy-MM-dd HH:mm:ss# and GUIDs the {guid {...}} form. Doubles and floats use
        // the round-trip "R" format, and all numbers use the invariant culture, so 1.5 prints as
        // "1.5" in every locale.
        return value switch
        {
            null or DBNull => "NULL",
            string text => "'" + text.Replace("'", "''") + "'",
            char character => "'" + (character == '\'' ? "''" : character.ToString()) + "'",
            bool flag => flag ? "True" : "False",
            DateTime date => "#" + date.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "#",
            Guid guid => "{guid {" + guid.ToString("D") + "}}",
            double or float => ((IFormattable)value).ToString("R", System.Globalization.CultureInfo.InvariantCulture),
            IFormattable number => number.ToString(null, System.Globalization.CultureInfo.InvariantCulture),
            _ => throw new ArgumentException("UnsupportedField")
        };
    }
}
