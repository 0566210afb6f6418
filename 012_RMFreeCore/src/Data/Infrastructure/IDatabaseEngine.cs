/*
 * Common contract for the PostgreSQL, MySQL and Access engines, so callers can query, read schemas
 * and write inside a transaction without knowing the backend. Parameter creation, placeholders and
 * identifier escaping differ by engine, and SQL built for an engine has to use that engine's
 * versions.
 */
using System.Data;

namespace RMFreeCore.Data.Infrastructure;

public interface IDatabaseEngine : IDisposable
{
    IDataReader ExecuteReader(string sql,
        IEnumerable<IDataParameter>? parameters = null);
    DataTable ExecuteQuery(string sql,
        IEnumerable<IDataParameter>? parameters = null);
    int ExecuteNonQuery(string sql,
        IEnumerable<IDataParameter>? parameters = null);
    object? ExecuteScalar(string sql,
        IEnumerable<IDataParameter>? parameters = null);
    List<string> ListTableNames();
    bool TableExists(string tableName);
    IDataParameter CreateParameter(string name, object? value);
    string EscapeIdentifier(string name);
    List<DbColumnInfo> GetTableSchema(string tableName);
    int KeyBatchSize { get; }
    string ParameterPlaceholder(string name);
    DatabaseWriteTransaction BeginWriteTransaction(string tableName);

    IDataParameter CreateFieldParameter(string name, DbColumnInfo column,
        object? value);
}
