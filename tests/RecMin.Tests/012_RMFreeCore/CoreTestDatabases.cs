/*
 * Turns the MariaDB and PostgreSQL connection strings from the environment into the application's
 * ConnectionInfo and DbBlkInfo, and makes throwaway databases and tables with random names on
 * those servers. Server-level work (CREATE or DROP DATABASE, dropping tables) goes through an
 * engine built by Blocks with an empty table name on the database named in the connection string.
 * Scratch creates its database first and only then points its own Connection at it, so Info, Open
 * and Deposit reach the new database, and Dispose drops it. BlockTable creates and fills a block
 * table keyed on idx, idy and idz.
 */
using MySqlConnector;
using Npgsql;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

/// <summary>
/// The MariaDB and PostgreSQL test servers, from the connection strings in RECMIN_TEST_MARIADB and
/// RECMIN_TEST_POSTGRES (set by .ci/run). Tests that need them fail when the variable is missing.
/// </summary>
public static class CoreTestDatabases
{
    /// <summary>
    /// Each inner array is the single argument of one theory case, so each theory using this member
    /// runs once per engine.
    /// </summary>
    public static IEnumerable<object[]> Engines() => [[BlockDatabaseType.MariaDb], [BlockDatabaseType.PostgreSql]];

    public static ConnectionInfo Connection(BlockDatabaseType type)
    {
        // Every type other than PostgreSql, MySql included, reads the MariaDB variable.
        string name = type == BlockDatabaseType.PostgreSql ? "RECMIN_TEST_POSTGRES" : "RECMIN_TEST_MARIADB";
        string text = Environment.GetEnvironmentVariable(name)
            ?? throw new InvalidOperationException(name + " is not set: the test needs that database server.");
        if (type == BlockDatabaseType.PostgreSql)
        {
            // Host, Username and Database are taken as present, and a connection string without a
            // password gives an empty one; the port is kept as text because ConnectionInfo stores
            // it that way.
            var pg = new NpgsqlConnectionStringBuilder(text);
            return new() { Nombre = "pg", Host = pg.Host!, Port = pg.Port.ToString(), User = pg.Username!, Password = pg.Password ?? "", Tipo = "PostgreSQL", Database = pg.Database! };
        }
        // Server, UserID and Database come straight from the MySqlConnector builder, and the port
        // is again turned into text.
        var my = new MySqlConnectionStringBuilder(text);
        return new() { Nombre = "maria", Host = my.Server, Port = my.Port.ToString(), User = my.UserID, Password = my.Password, Tipo = "MySQL (MariaDB)", Database = my.Database };
    }

    /// <summary>
    /// A fresh ConnectionInfo is read on each call, so changing the returned Conexion does not
    /// affect later calls or Scratch's own connection.
    /// </summary>
    public static DbBlkInfo Blocks(BlockDatabaseType type, string table)
    {
        ConnectionInfo connection = Connection(type);
        return new() { TipoDb = type, Conexion = connection, GeodataDb = connection.Database, NombreTablaBlks = table };
    }

    /// <summary>
    /// A new empty database on the test server, for jobs whose tables have fixed names; the
    /// returned deposit points at it, and disposing the scope drops it.
    /// </summary>
    public sealed class Scratch : IDisposable
    {
        /// <summary>
        /// The name is "recmin_t_" plus ten hex digits, only lower-case letters, digits and
        /// underscores, so it is concatenated unquoted into CREATE DATABASE; the creating engine is
        /// on the environment database, and Connection.Database is changed only after the new
        /// database exists.
        /// </summary>
        public Scratch(BlockDatabaseType type)
        {
            Type = type;
            Connection = CoreTestDatabases.Connection(type);
            string name = NewTable("recmin_t");
            using (IDatabaseEngine server = DatabaseEngineFactory.Create(Blocks(type, "")))
                server.ExecuteNonQuery("CREATE DATABASE " + name);
            Connection.Database = name;
        }

        public BlockDatabaseType Type { get; }
        public ConnectionInfo Connection { get; }
        /// <summary>
        /// Built anew on every read from the current Connection, with no block table name.
        /// </summary>
        public DbBlkInfo Info => new() { TipoDb = Type, Conexion = Connection, GeodataDb = Connection.Database };
        public IDatabaseEngine Open() => DatabaseEngineFactory.Create(Info);

        /// <summary>A deposit on this database, with its connection saved in a new catalogue folder.</summary>
        public DepositInfo Deposit(out string appDataPath)
        {
            // Each call gets its own catalogue folder under the temp directory, named by a GUID,
            // so tests never share saved connections. The row's CODIGO is read after Add and
            // becomes IdConnection, and appDataPath returns the folder so callers can resolve that
            // id later; the database name is carried by BdGeodata, not by the row.
            var storage = new RMFreeCore.Common.RecMinUserStorage(Path.Combine(Path.GetTempPath(), "recmin-tests", Guid.NewGuid().ToString("N")), new());
            var catalog = new RMFreeCore.IO.Xml.DatabaseConnectionsCatalog(storage);
            System.Data.DataRow row = catalog.Add();
            row["NOMBRE"] = "test"; row["HOST"] = Connection.Host; row["PORT"] = Connection.Port; row["USER"] = Connection.User;
            row["TIPO"] = Connection.Tipo; row[RMFreeCore.IO.Xml.DatabaseConnectionsCatalog.PasswordColumn] = Connection.Password;
            catalog.Save();
            appDataPath = catalog.DirectoryPath;
            return new DepositInfo { Nombre = "Mina", TipoBd = Type, IdConnection = Convert.ToInt32(row["CODIGO"]), BdGeodata = Connection.Database };
        }

        public void Dispose()
        {
            // Pooled idle connections to the scratch database are released first; PostgreSQL
            // refuses to drop a database that still has open sessions.
            if (Type == BlockDatabaseType.PostgreSql) Npgsql.NpgsqlConnection.ClearAllPools();
            else MySqlConnection.ClearAllPools();
            using IDatabaseEngine server = DatabaseEngineFactory.Create(Blocks(Type, ""));
            server.ExecuteNonQuery("DROP DATABASE IF EXISTS " + Connection.Database);
        }
    }

    /// <summary>A fresh lower-case table name, dropped by the returned scope.</summary>
    public static string NewTable(string prefix) => prefix + "_" + Guid.NewGuid().ToString("N").Substring(0, 10);

    /// <summary>
    /// Names are quoted with the engine's own escaping, and IF EXISTS skips names that are absent;
    /// the engine is on the environment database, not on any Scratch database.
    /// </summary>
    public static void Drop(BlockDatabaseType type, params string[] tables)
    {
        using IDatabaseEngine engine = DatabaseEngineFactory.Create(Blocks(type, ""));
        foreach (string table in tables) engine.ExecuteNonQuery("DROP TABLE IF EXISTS " + engine.EscapeIdentifier(table));
    }

    /// <summary>A block table idx, idy, idz, ley, lito with the given rows.</summary>
    public static DbBlkInfo BlockTable(BlockDatabaseType type, params (int X, int Y, int Z, double Ley, string Lito)[] rows)
    {
        // A new name "blk_" plus ten hex digits is used for each call, and the same name is
        // returned in NombreTablaBlks so the caller can hand it to Drop.
        DbBlkInfo info = Blocks(type, NewTable("blk"));
        using IDatabaseEngine engine = DatabaseEngineFactory.Create(info);
        string q(string n) => engine.EscapeIdentifier(n);
        // DOUBLE PRECISION and VARCHAR(20) are accepted by both engines; the primary key means two
        // rows with the same X, Y and Z make the insert throw.
        engine.ExecuteNonQuery($"CREATE TABLE {q(info.NombreTablaBlks)} ({q("idx")} INTEGER NOT NULL, {q("idy")} INTEGER NOT NULL, {q("idz")} INTEGER NOT NULL, {q("ley")} DOUBLE PRECISION, {q("lito")} VARCHAR(20), PRIMARY KEY ({q("idx")}, {q("idy")}, {q("idz")}))");
        foreach (var row in rows)
            engine.ExecuteNonQuery($"INSERT INTO {q(info.NombreTablaBlks)} VALUES (@x, @y, @z, @ley, @lito)",
                engine.CreateParameter("@x", row.X), engine.CreateParameter("@y", row.Y), engine.CreateParameter("@z", row.Z),
                engine.CreateParameter("@ley", row.Ley), engine.CreateParameter("@lito", row.Lito));
        return info;
    }
}
