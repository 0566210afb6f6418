/*
 * Runs the drillhole services against every engine listed by CoreTestDatabases.Engines. Each test
 * opens a Scratch database and builds only the tables it needs, either through the shared Holes
 * helper or with raw DDL. It then reads back through a service and asserts names, order and
 * counts. Holes needs an open engine and must run before any service read, because the collar and
 * sector tables only exist once it has run.
 */
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

public class DrillholeTests
{
    /// <summary>Collars: (id, name, east, north, z, grade control, category, sector).</summary>
    static void Holes(IDatabaseEngine e, params (int Id, string Name, double E, double N, double Z, bool Control, int Cat, int Sector)[] rows)
    {
        // Every table and column name goes through the engine's escaping, so names with spaces
        // such as "CL ESTE" are accepted by each engine.
        string q(string n) => e.EscapeIdentifier(n);
        // Chooses the floating type from the engine's class name: PostgreSql engines get DOUBLE
        // PRECISION and every other engine gets DOUBLE.
        string real = e.GetType().Name.StartsWith("PostgreSql") ? "DOUBLE PRECISION" : "DOUBLE";
        // The sondeos table has ten columns, and the INSERT below fills them by position, so this
        // column order must match its VALUES list.
        e.ExecuteNonQuery($"CREATE TABLE {q("sondeos")} ({q("idsondeo")} INTEGER PRIMARY KEY, {q("sondeo")} VARCHAR(50), {q("CL ESTE")} {real}, {q("CL NORTE")} {real}, {q("CL Z")} {real}, {q("control")} BOOLEAN, {q("cat")} INTEGER, {q("plan")} BOOLEAN, {q("idsector")} INTEGER, {q("idgrupo")} INTEGER)");
        e.ExecuteNonQuery($"CREATE TABLE {q("sectores")} ({q("idsector")} INTEGER PRIMARY KEY, {q("sector")} VARCHAR(50))");
        // Sectors 1 and 2 are always created whatever rows are passed, and the tests select holes
        // by these two ids.
        e.ExecuteNonQuery($"INSERT INTO {q("sectores")} VALUES (1, 'Norte'), (2, 'Este')");
        // Each collar is inserted with parameters; plan is always false and idgrupo is always 1.
        foreach (var r in rows)
            e.ExecuteNonQuery($"INSERT INTO {q("sondeos")} VALUES (@i, @s, @e, @n, @z, @c, @cat, @p, @sec, 1)",
                e.CreateParameter("@i", r.Id), e.CreateParameter("@s", r.Name), e.CreateParameter("@e", r.E), e.CreateParameter("@n", r.N),
                e.CreateParameter("@z", r.Z), e.CreateParameter("@c", r.Control), e.CreateParameter("@cat", r.Cat), e.CreateParameter("@p", false), e.CreateParameter("@sec", r.Sector));
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void HolesAndSectorsAreListed(BlockDatabaseType type)
    {
        // The engine is disposed before Deposit is called, so the service reads through its own
        // connection and sees the rows committed here.
        using var db = new CoreTestDatabases.Scratch(type);
        using (IDatabaseEngine engine = db.Open())
            Holes(engine, (1, "S-2", 10, 5, 100, true, 1, 1), (2, "S-1", 20, 5, 100, false, 1, 2));
        DepositInfo deposit = db.Deposit(out string appData);
        // The holes were inserted as S-2 then S-1, so the expected S-1, S-2 shows the listing is
        // ordered by name rather than by id.
        Assert.Equal(new[] { "S-1", "S-2" }, SondeoTablesService.ReadSondeos(deposit, appData).Select(h => h.Nombre));
        // The extra argument is a where clause, and only hole 2 sits in sector 2.
        Assert.Equal(2, Assert.Single(SondeoTablesService.ReadSondeos(deposit, appData, "idsector = 2")).IdSondeo);
        // The sectors were inserted as Norte (1) and Este (2), yet they come back Este, Norte, so
        // they are also ordered by name.
        Assert.Equal(new[] { "Este", "Norte" }, SondeoTablesService.ReadSectores(deposit, appData).Select(s => s.Nombre));
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void GradeControlHolesAreOrderedAndGrouped(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        using IDatabaseEngine engine = db.Open();
        // All five holes are in sector 1, but GC-4 is not grade control and GC-5 has category 4,
        // so only GC-1 to GC-3 match a Category 3 query.
        Holes(engine, (1, "GC-1", 20, 5, 100, true, 3, 1), (2, "GC-2", 10, 7, 100, true, 3, 1), (3, "GC-3", 10, 5, 100, true, 3, 1),
            (4, "GC-4", 10, 5, 100, false, 3, 1), (5, "GC-5", 10, 5, 100, true, 4, 1));
        // EN ordering sorts by east, then by north: GC-3 at (10, 5), GC-2 at (10, 7), then GC-1 at
        // (20, 5).
        var rows = GradeControlService.Read(engine, type, new GradeControlQuery { Grouped = true, Order = GradeControlOrder.EN, Category = 3 });
        Assert.Equal(new[] { "GC-3", "GC-2", "GC-1" }, rows.Select(r => r.Name));
        // The expected range (0, 1) covers the first two rows, GC-3 and GC-2, which share east 10;
        // GC-1 lies at 20.
        Assert.Equal((0, 1), GradeControlService.GroupRange(rows, 1, GradeControlOrder.EN, 1));
        // The lowercase search "gc" still matches the uppercase names, and the one row returned is
        // GC-3, the highest id of the three matching holes.
        var last = GradeControlService.Read(engine, type, new GradeControlQuery { LastCount = 1, Category = 3, Search = "gc" });
        Assert.Equal("GC-3", Assert.Single(last).Name);
        // A LastCount of zero is refused with ArgumentException.
        Assert.Throws<ArgumentException>(() => GradeControlService.Read(engine, type, new GradeControlQuery { LastCount = 0 }));
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void NamedHoleSelectionsAreSavedRenamedAndChecked(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        using IDatabaseEngine engine = db.Open();
        // Both holes have zeroed coordinates because only their ids matter to named selections.
        Holes(engine, (1, "S-1", 0, 0, 0, false, 0, 1), (2, "S-2", 0, 0, 0, false, 0, 1));
        // The secciones table holds a name, a hole id and a flag. It is created by hand before the
        // first save.
        engine.ExecuteNonQuery($"CREATE TABLE {engine.EscapeIdentifier("secciones")} ({engine.EscapeIdentifier("seccion")} VARCHAR(20), {engine.EscapeIdentifier("idsondeo")} INTEGER, {engine.EscapeIdentifier("seleccion")} BOOLEAN)");
        var source = new SondeoDataSourceContext();
        // The name has surrounding spaces and id 2 appears twice, yet Save returns 2, so repeated
        // ids collapse into one.
        Assert.Equal(2, SondeoNamedSelectionService.Save(engine, source, " Norte ", [1, 2, 2]));
        // "NORTE" clashes with the saved " Norte ", so names are compared after trimming and
        // without regard to case.
        Assert.Throws<ArgumentException>(() => SondeoNamedSelectionService.Save(engine, source, "NORTE", [1]));
        // Id 9 is not a hole, so the save is refused.
        Assert.Throws<ArgumentException>(() => SondeoNamedSelectionService.Save(engine, source, "Sur", [9]));
        // Rename locates the selection by the lowercase "norte", again ignoring case.
        SondeoNamedSelectionService.Rename(engine, "norte", "Fase 1");
        var entry = Assert.Single(SondeoNamedSelectionService.List(engine));
        // The only listed entry carries the new name and still counts its two holes.
        Assert.Equal(("Fase 1", 2), (entry.Name, entry.Count));

        DepositInfo deposit = db.Deposit(out string appData);
        // EnsureTableAndCleanup works from the deposit path, not the open engine, and leaves a
        // SONDEO_SELECTIONS table behind.
        SondeoSelectionsService.EnsureTableAndCleanup(deposit, appData);
        Assert.True(engine.TableExists("SONDEO_SELECTIONS"));
    }

    /// <summary>The table-set list (import destination, sets dialog) holds each samples and lithology set once.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void TableSetsAreListedOncePerKind(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        using IDatabaseEngine e = db.Open();
        string q(string n) => e.EscapeIdentifier(n);
        // muestras and litologia are built with the same interval layout: id, hole id, from, to
        // and lithology id.
        foreach (string data in new[] { "muestras", "litologia" })
            e.ExecuteNonQuery($"CREATE TABLE {q(data)} ({q("id")} INTEGER PRIMARY KEY, {q("idsondeo")} INTEGER, {q("desde")} REAL, {q("hasta")} REAL, {q("idlito")} INTEGER)");
        e.ExecuteNonQuery($"CREATE TABLE {q("elementos")} ({q("elemento")} INTEGER PRIMARY KEY, {q("nombre")} VARCHAR(50))");
        e.ExecuteNonQuery($"CREATE TABLE {q("idlitologia")} ({q("idlito")} INTEGER PRIMARY KEY, {q("nombre corto")} VARCHAR(50), {q("color")} INTEGER)");
        // List must pair each data table with its catalogue exactly once: muestras with elementos
        // as Samples, and litologia with idlitologia as Lithology.
        var sets = SondeoTableSetService.List(e);
        Assert.Equal(new[] { (SondeoTableSetKind.Samples, "muestras", "elementos"), (SondeoTableSetKind.Lithology, "litologia", "idlitologia") },
            sets.Select(s => (s.Kind, s.DataTable, s.CatalogTable)));
        // Both sets report Ready because each data table has its catalogue table present.
        Assert.All(sets, s => Assert.True(s.Ready));
    }
}
