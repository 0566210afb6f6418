/*
 * Saves a server connection and opens a deposit through it. A connection is added to the
 * catalogue, tested against the live server and saved as XML in a fresh user storage directory. A
 * deposit row then refers to it by code, is read back by DepositsXmlReader and opened. A second
 * test maps catalogue spellings of database types onto BlockDatabaseType.
 */
using System.Data;
using RMFreeCore.Common;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;

namespace RecMin.Tests;

public class CatalogTests
{
    /// <summary>
    /// A new GUID gives each call its own directory under the system temp path.
    /// </summary>
    static RecMinUserStorage NewStorage() =>
        new(Path.Combine(Path.GetTempPath(), "recmin-tests", Guid.NewGuid().ToString("N")), new());

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public async Task SavedConnectionOpensTheDepositsDatabase(BlockDatabaseType type)
    {
        ConnectionInfo server = CoreTestDatabases.Connection(type);
        RecMinUserStorage storage = NewStorage();
        var catalog = new DatabaseConnectionsCatalog(storage);
        DataRow row = catalog.Add();
        row["NOMBRE"] = "test"; row["HOST"] = server.Host; row["PORT"] = server.Port; row["USER"] = server.User;
        row["TIPO"] = server.Tipo; row["DATABASE"] = server.Database; row[DatabaseConnectionsCatalog.PasswordColumn] = server.Password;
        await DatabaseConnectionsCatalog.TestAsync(DatabaseConnectionsCatalog.Connection(row), CancellationToken.None);
        catalog.Save();
        // CODIGO is read after Save, which is where the code the deposit row refers to comes from.
        int code = Convert.ToInt32(row["CODIGO"]);

        string directory = storage.CatalogDirectory;
        var saved = new DataTable();
        saved.ReadXmlSchema(Path.Combine(directory, "CONNECTIONS_SERVER_schema.xml"));
        saved.ReadXml(Path.Combine(directory, "CONNECTIONS_SERVER_data.xml"));
        // The saved file holds the password only in PASSWORDCRP, not in its plain form, yet the
        // reader below gives back the plain password.
        Assert.NotEqual(server.Password, DatabaseConnectionsCatalog.Text(saved.Rows[0], "PASSWORDCRP"));
        Assert.False(saved.Columns.Contains(DatabaseConnectionsCatalog.PasswordColumn));
        Assert.Equal(server.Password, ConnectionsXmlReader.LoadConnectionByCodigo(directory, code)!.Password);

        var projects = new DataTable();
        projects.ReadXmlSchema(Path.Combine(directory, "PROJECTS_schema.xml"));
        // The assignment expression evaluates to the empty array, so Rows.Add receives no values
        // and adds a blank row built from the schema.
        projects.Rows.Add(projects.NewRow().ItemArray = []);
        DataRow deposit = projects.Rows[0];
        // ID_CONEXION holds the connection's CODIGO, which is how the deposit finds its server.
        deposit["NOMBRE"] = "Mina"; deposit["CODIGO"] = "1"; deposit["ID_CONEXION"] = code.ToString();
        deposit["TIPO_DB"] = type.ToString(); deposit["BD_GEODATA"] = server.Database;
        projects.WriteXml(Path.Combine(directory, "PROJECTS_data.xml"));

        DepositInfo mine = Assert.Single(DepositsXmlReader.LoadDeposits(directory));
        Assert.Equal(type, mine.TipoBd);
        Assert.True(mine.IsServer);
        using IDatabaseEngine engine = DatabaseEngineFactory.Create(mine, directory);
        Assert.Equal(1, Convert.ToInt32(engine.ExecuteScalar("SELECT 1")));
        // At this point Remove must throw ArgumentException for the saved row.
        Assert.Throws<ArgumentException>(() => catalog.Remove(row));
    }

    [Fact]
    public void DatabaseTypesKeepTheirCatalogSpelling()
    {
        // "MySQL/MariaDB" maps to MariaDb and lower-case "postgresql" maps to PostgreSql. "Oracle"
        // falls through to MDB.
        Assert.Equal(BlockDatabaseType.MariaDb, DepositsXmlReader.ReadDatabaseType("MySQL/MariaDB"));
        Assert.Equal(BlockDatabaseType.PostgreSql, DepositsXmlReader.ReadDatabaseType("postgresql"));
        Assert.Equal(BlockDatabaseType.MDB, DepositsXmlReader.ReadDatabaseType("Oracle"));
    }
}
