using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

public class DepositProvisionTests
{
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public async Task NewDepositDatabaseIsCreatedWithTheDrillholeTables(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        DepositInfo deposit = db.Deposit(out string appData);
        deposit.BdGeodata = CoreTestDatabases.NewTable("recmin_p");
        deposit.Directorio = Path.Combine(appData, "Mina");
        try
        {
            var created = await DepositDatabaseProvisioner.EnsureAsync(deposit, appData);
            Assert.True(created.Created);
            using (IDatabaseEngine engine = DatabaseEngineFactory.Create(deposit, appData))
            {
                DepositDatabaseProvisioner.CheckCompatible(engine);
                Assert.Contains("sondeos", engine.ListTableNames());
            }
            // A second run finds the database and leaves it as it is, with the template's three example holes.
            Assert.False((await DepositDatabaseProvisioner.EnsureAsync(deposit, appData)).Created);
            Assert.Equal(new[] { "DH-001", "DH-002", "DH-003" }, SondeoTablesService.ReadSondeos(deposit, appData).Select(s => s.Nombre));
        }
        finally
        {
            Npgsql.NpgsqlConnection.ClearAllPools(); MySqlConnector.MySqlConnection.ClearAllPools();
            using IDatabaseEngine server = db.Open();
            server.ExecuteNonQuery("DROP DATABASE IF EXISTS " + deposit.BdGeodata);
        }
    }

    [Fact]
    public void FreeCopyGetsTheTemplatesYesNoColumns()
    {
        // AdaptFreeCopy runs on Access copies; its reading of the MDB template's columns is run here on
        // MariaDB, which takes the ALTER TABLE ... ADD COLUMN it writes with the template's Jet types.
        using var db = new CoreTestDatabases.Scratch(BlockDatabaseType.MariaDb);
        using IDatabaseEngine engine = db.Open();
        DepositDatabaseProvisioner.Initialize(engine, BlockDatabaseType.MariaDb);
        engine.ExecuteNonQuery("ALTER TABLE sondeos DROP COLUMN plan, DROP COLUMN control");
        engine.ExecuteNonQuery("ALTER TABLE secciones DROP COLUMN seleccion");
        DepositDatabaseProvisioner.AdaptFreeCopy(engine);
        Assert.Equal(2, engine.GetTableSchema("sondeos").Count(c => c.Name is "plan" or "control"));
        Assert.Contains(engine.GetTableSchema("secciones"), c => c.Name == "seleccion");
    }
}
