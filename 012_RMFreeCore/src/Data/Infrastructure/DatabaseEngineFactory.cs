/*
 * Builds the database engine for a deposit or a block database description, choosing the
 * implementation from the database type. Access deposits go straight to the Access engine with
 * their file path. Other deposits first load their connection by code from the connections XML in
 * the application data folder. They then go through the DbBlkInfo overloads, which dispatch
 * PostgreSQL, MySQL/MariaDB and the two MDB types to their engines.
 */
using RMFreeCore.Models;

namespace RMFreeCore.Data.Infrastructure;

public static class DatabaseEngineFactory
{
    public static IDatabaseEngine Create(DepositInfo deposit,
        string appDataPath)
    {
        ArgumentNullException.ThrowIfNull(deposit);
        if (deposit.IsAccess)
            return new Access.AccessDatabaseEngine(deposit.FileAccess);
        // A connection code with no matching entry throws here, so a server engine is never built
        // without connection settings.
        ConnectionInfo conn = RMFreeCore.IO.Xml.ConnectionsXmlReader.LoadConnectionByCodigo(
            appDataPath,
            deposit.IdConnection) ??
            throw new InvalidOperationException("The database connection is unavailable.");
        return Create(new DbBlkInfo
        {
            TipoDb = deposit.TipoBd,
            Conexion = conn,
            GeodataDb = deposit.BdGeodata
        });
    }

    public static IDatabaseEngine Create(DbBlkInfo dbInfo)
    {
        return Create(dbInfo, null);
    }

    public static IDatabaseEngine Create(DbBlkInfo dbInfo,
        Func<DbBlkInfo, System.Data.IDbConnection>? connectionFactory)
    {
        // When connectionFactory is given, it is invoked once, for the chosen engine only, and
        // that engine uses the connection it returns. When it is null, the engine gets null and
        // must open its own; the shown server engines then build one from Conexion. Any other
        // database type throws NotSupportedException.
        return dbInfo.TipoDb switch
        {
            BlockDatabaseType.PostgreSql =>
                new PostgreSql.PostgreSqlDatabaseEngine(
                    dbInfo.Conexion,
                    dbInfo.GeodataDb,
                    connectionFactory?.Invoke(dbInfo)),
            BlockDatabaseType.MySql or BlockDatabaseType.MariaDb =>
                new MySql.MySqlDatabaseEngine(
                    dbInfo.Conexion,
                    dbInfo.GeodataDb,
                    connectionFactory?.Invoke(dbInfo)),
            BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE =>
                new Access.AccessDatabaseEngine(
                    Path.Combine(
                        dbInfo.Directorio,
                        dbInfo.NombreDbBlks),
                    connectionFactory?.Invoke(dbInfo)),
            _ => throw new NotSupportedException($"Engine not supported for {dbInfo.TipoDb}")
        };
    }
}
