/*
 * Shared base for the PostgreSQL and MySQL engines. It keeps the connection settings and database
 * name, and reads a table's column schema from an empty result set. It checks table existence and
 * lists tables with information_schema queries chosen by the concrete engine type. Subclasses
 * supply identifier quoting and parameter creation, which this class uses to build its SQL.
 */
using System.Data;
using System.Data.Common;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Infrastructure.Server;

public abstract class ServerDatabaseEngineBase : DatabaseEngineBase
{
    protected readonly ConnectionInfo ConnInfo;
    protected readonly string DatabaseName;

    protected ServerDatabaseEngineBase(ConnectionInfo connInfo, string databaseName,
        IDbConnection connection) : base(connection)
    {
        ConnInfo = connInfo;
        DatabaseName = databaseName;
    }

    public override List<DbColumnInfo> GetTableSchema(string tableName)
    {
        var columns = new List<DbColumnInfo>();

        using (var cmd = Connection.CreateCommand())
        {
            // LIMIT 0 together with SchemaOnly and KeyInfo returns column metadata without any
            // rows. The name goes through the engine's quoting, so it must match the stored case
            // exactly.
            cmd.CommandText = "SELECT * FROM " +
                              EscapeIdentifier(tableName) + " LIMIT 0";

            using var reader = cmd.ExecuteReader(
                CommandBehavior.SchemaOnly | CommandBehavior.KeyInfo);
            // Only a DbDataReader exposes GetColumnSchema.
            if (reader is not DbDataReader dbReader)
                throw new InvalidOperationException(
                    "Reader does not support schema retrieval.");

            foreach (var schema in dbReader.GetColumnSchema())
            {
                // Missing metadata falls back to type object, nullable, not a key, not read-only
                // and not auto-increment. A type of object makes DatabaseFieldValue.Kind report
                // Unsupported, so Validate refuses writes to such a column.
                columns.Add(new DbColumnInfo
                {
                    Name = schema.ColumnName,
                    DataType = schema.DataType ?? typeof(object),
                    IsNullable = schema.AllowDBNull ?? true,
                    MaxLength = schema.ColumnSize,
                    SqlTypeName = schema.DataTypeName,
                    IsKey = schema.IsKey ?? false,
                    IsReadOnly = schema.IsReadOnly ?? false,
                    IsAutoIncrement = schema.IsAutoIncrement ?? false,
                    NumericPrecision = schema.NumericPrecision,
                    NumericScale = schema.NumericScale
                });
            }
        }

        return columns;
    }

    public abstract override string EscapeIdentifier(string name);

    public abstract override IDataParameter CreateParameter(string name, object? value);

    public override bool TableExists(string tableName)
    {
        _ = DatabaseName;
        // PostgreSQL's query checks every schema visible to the user, while MySQL's is limited to
        // the current database. Engine types other than these two throw NotSupportedException.
        var sql = this switch
        {
            PostgreSql.PostgreSqlDatabaseEngine =>
                "SELECT EXISTS (SELECT 1 FROM information_schema.tables " +
                "WHERE lower(table_name) = @t);",
            MySql.MySqlDatabaseEngine =>
                "SELECT COUNT(*) FROM information_schema.tables " +
                "WHERE table_schema = DATABASE() AND lower(table_name) = @t;",
            _ => throw new NotSupportedException()
        };
        // Both the given name and the stored name are lowercased before comparison, so
        // matching ignores case.
        var param = CreateParameter("@t", tableName.ToLower());
        var result = ExecuteScalar(sql, new[] { param });
        // EXISTS returns a boolean, while COUNT(*) returns a number that is tested as greater than
        // zero; a MySQL count of 1 gives true.
        return this switch
        {
            PostgreSql.PostgreSqlDatabaseEngine => Convert.ToBoolean(result),
            _ => Convert.ToInt32(result) > 0
        };
    }

    public override List<string> ListTableNames()
    {
        _ = DatabaseName;
        // PostgreSQL lists only the public schema, and MySQL lists the current database.
        var sql = this switch
        {
            PostgreSql.PostgreSqlDatabaseEngine =>
                "SELECT table_name FROM information_schema.tables " +
                "WHERE table_schema = 'public';",
            MySql.MySqlDatabaseEngine =>
                "SELECT table_name FROM information_schema.tables " +
                "WHERE table_schema = DATABASE();",
            _ => throw new NotSupportedException()
        };

        var tables = new List<string>();
        using var reader = ExecuteReader(sql);
        while (reader.Read())
            tables.Add(reader[0]?.ToString() ?? "");
        return tables.Where(s => !string.IsNullOrWhiteSpace(s)).ToList();
    }
}
