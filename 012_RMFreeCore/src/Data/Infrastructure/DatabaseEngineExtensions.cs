/*
 * Overloads that let callers list parameters one by one; each passes the params array on to the
 * engine's method that takes a sequence of parameters.
 */
using System.Data;

namespace RMFreeCore.Data.Infrastructure;

/// <summary>The engine's calls with the parameters listed one by one.</summary>
public static class DatabaseEngineExtensions
{
    /// <summary>
    /// With no parameters listed, an empty array is passed, so the engine gets an empty sequence
    /// rather than null.
    /// </summary>
    public static IDataReader ExecuteReader(this IDatabaseEngine engine, string sql, params IDataParameter[] parameters) =>
        engine.ExecuteReader(sql, (IEnumerable<IDataParameter>)parameters);

    public static DataTable ExecuteQuery(this IDatabaseEngine engine, string sql, params IDataParameter[] parameters) =>
        engine.ExecuteQuery(sql, (IEnumerable<IDataParameter>)parameters);

    public static int ExecuteNonQuery(this IDatabaseEngine engine, string sql, params IDataParameter[] parameters) =>
        engine.ExecuteNonQuery(sql, (IEnumerable<IDataParameter>)parameters);

    public static object? ExecuteScalar(this IDatabaseEngine engine, string sql, params IDataParameter[] parameters) =>
        engine.ExecuteScalar(sql, (IEnumerable<IDataParameter>)parameters);
}
