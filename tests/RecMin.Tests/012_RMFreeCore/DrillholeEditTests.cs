using System.Data;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

/// <summary>The drillhole editing jobs of 012 (import, survey, batch, zones, planning, catalogues), on a deposit template database.</summary>
public class DrillholeEditTests
{
    /// <summary>The scratch database laid out from the deposit template, and the source the drillhole windows pass.</summary>
    static SondeoDataSourceContext Source(CoreTestDatabases.Scratch db)
    {
        using (IDatabaseEngine e = db.Open()) DepositDatabaseProvisioner.Initialize(e, db.Type);
        var deposit = new DepositInfo { Nombre = "Mina", TipoBd = db.Type, BdGeodata = db.Connection.Database };
        return SondeoTableSetService.Select(new SondeoDataSourceContext { Deposit = deposit, Connection = db.Connection }, null, null);
    }

    /// <summary>A collar with its survey stations, and (from, to, idlito) lithology rows.</summary>
    static void Hole(IDatabaseEngine e, int id, string name, (double D, double Az, double Dip)[] survey, params (double From, double To, int Lito)[] lithology)
    {
        string q(string n) => e.EscapeIdentifier(n);
        IDataParameter p(string n, object v) => e.CreateParameter(n, v);
        e.ExecuteNonQuery($"INSERT INTO {q("sondeos")} ({q("idsondeo")}, {q("sondeo")}, {q("este")}, {q("norte")}, {q("elevacion")}, {q("idsector")}) VALUES (@i, @n, 100, 200, 50, 1)", p("@i", id), p("@n", name));
        foreach (var s in survey)
            e.ExecuteNonQuery($"INSERT INTO {q("angulos")} VALUES (@i, @d, @a, @v)", p("@i", id), p("@d", s.D), p("@a", s.Az), p("@v", s.Dip));
        foreach (var l in lithology)
            e.ExecuteNonQuery($"INSERT INTO {q("litologia")} VALUES (@i, @f, @t, @l)", p("@i", id), p("@f", l.From), p("@t", l.To), p("@l", l.Lito));
    }

    static SondeoDatabaseImportHole ImportHole(string key, string name) => new() { InputKey = key, Name = name, East = 10, North = 20, Elevation = 30, HasCollar = true };

    /// <summary>015's table import writes new holes with surveys, assays, lithology and zones; new catalogue entries and the element column are made.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ImportedHolesAreWrittenWithTheirIntervals(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        var request = new SondeoDatabaseImportRequest { WriteAssays = true, WriteLithology = true, WriteZones = true };
        request.Elements.Add(new("0", "Cu", "%", true));
        SondeoDatabaseImportHole hole = ImportHole("A", "DH-1");
        hole.Survey.Add(new(0, 90, -60)); hole.Survey.Add(new(40, 90, -60));
        hole.Assays.Add(new(0, 2, new() { ["0"] = 1.5 })); hole.Assays.Add(new(2, 4, new() { ["0"] = 0.7 }));
        hole.Lithology.Add(new(0, 4, "Granito"));
        hole.Zones.Add(new(0, 3, "Oxidos"));
        request.Holes.Add(hole);
        var preview = SondeoDatabaseImportService.Preview(source, request);
        request.ExpectedPreviewFingerprint = preview.Fingerprint;

        SondeoDatabaseImportResult result = SondeoDatabaseImportService.Save(source, request);

        Assert.Equal((1, 2, 2, 1, 1), (result.HoleIds["A"], result.ElementIds["0"], result.Samples, result.Lithologies, result.Zones));
        using IDatabaseEngine e = db.Open();
        string q(string n) => e.EscapeIdentifier(n);
        Assert.Equal("DH-1", Convert.ToString(e.ExecuteScalar($"SELECT {q("sondeo")} FROM {q("sondeos")} WHERE {q("idsondeo")} = 1")));
        Assert.Equal(2L, Convert.ToInt64(e.ExecuteScalar($"SELECT COUNT(*) FROM {q("angulos")} WHERE {q("idsondeo")} = 1")));
        Assert.Equal(2.2, Convert.ToDouble(e.ExecuteScalar($"SELECT SUM({q("elemento 2")}) FROM {q("muestras")}")), 6);
        Assert.Equal("Granito", Convert.ToString(e.ExecuteScalar($"SELECT i.{q("nombre corto")} FROM {q("litologia")} l JOIN {q("idlitologia")} i ON i.{q("idlito")} = l.{q("idlito")}")));
        Assert.Equal("Oxidos", Convert.ToString(e.ExecuteScalar($"SELECT z.{q("zona")} FROM {q("intersecciones")} s JOIN {q("zonas")} z ON z.{q("idzona")} = s.{q("idzona")}")));
        // The preview of the same request now differs, so a save bound to the old preview is refused.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoDatabaseImportService.Save(source, request)).Message);
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ImportRefusesBadRequestsAndWritesNothing(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)], (0, 5, 1));
        string Refused(Action<SondeoDatabaseImportRequest> fill)
        {
            var request = new SondeoDatabaseImportRequest { WriteLithology = true };
            fill(request);
            return Assert.Throws<ArgumentException>(() => SondeoDatabaseImportService.Save(source, request)).Message;
        }
        Assert.Equal("EmptyDatabaseImport", Refused(r => { }));
        Assert.Equal("InvalidImportHoles", Refused(r => r.Holes.AddRange([ImportHole("A", "DH-2"), ImportHole("B", "dh-2 ")])));
        Assert.Equal("MissingHole", Refused(r => { r.AllowNewHoles = false; r.Holes.Add(ImportHole("A", "DH-9")); }));
        // A new interval overlapping a stored one of the same hole stops the save, and so do two overlapping new ones.
        Assert.Equal("ImportOverlap", Refused(r => { var h = ImportHole("A", "DH-1"); h.Lithology.Add(new(4, 6, "Granito")); r.Holes.Add(h); }));
        Assert.Equal("ImportOverlap", Refused(r => { var h = ImportHole("A", "DH-3"); h.Survey.Add(new(0, 0, -90)); h.Lithology.AddRange([new(0, 2, "Granito"), new(1, 3, "Granito")]); r.Holes.Add(h); }));
        using IDatabaseEngine check = db.Open();
        Assert.Equal(1L, Convert.ToInt64(check.ExecuteScalar("SELECT COUNT(*) FROM " + check.EscapeIdentifier("sondeos"))));
        Assert.Equal(1L, Convert.ToInt64(check.ExecuteScalar("SELECT COUNT(*) FROM " + check.EscapeIdentifier("litologia"))));
    }

    /// <summary>015's catalogue dialog: a new element gets the next code past the samples' element columns, and its own column.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void CatalogEntriesAreAddedWithTheirElementColumn(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        SondeoCatalogSnapshot elements = SondeoCatalogService.Load(source, SondeoCatalogKind.Elements);
        Assert.True(elements.NumericElements[1]);
        elements.Add()[elements.Name] = "Cu";
        Assert.Equal(1, SondeoCatalogService.Save(source, elements));
        SondeoCatalogSnapshot reloaded = SondeoCatalogService.Load(source, SondeoCatalogKind.Elements);
        Assert.Equal(("Cu", 2), (Convert.ToString(reloaded.Draft.Rows[0]["nombre"]), Convert.ToInt32(reloaded.Draft.Rows[0]["elemento"])));
        Assert.True(reloaded.NumericElements[2]);
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void CatalogSavesAreRefusedForBadNamesUsedCodesAndStaleCopies(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)]);
        SondeoCatalogSnapshot sectors = SondeoCatalogService.Load(source, SondeoCatalogKind.Sectors);
        DataRow norte = sectors.Add(); norte[sectors.Name] = "Norte";
        // The hole already points at sector 1, so the new sector takes 2.
        Assert.Equal(2, Convert.ToInt32(norte[sectors.Key]));
        DataRow other = sectors.Add(); other[sectors.Name] = " norte";
        Assert.Equal("DuplicateName", Assert.Throws<ArgumentException>(() => SondeoCatalogService.Save(source, sectors)).Message);
        other[sectors.Name] = " ";
        Assert.Equal("NameRequired", Assert.Throws<ArgumentException>(() => SondeoCatalogService.Save(source, sectors)).Message);
        sectors.Remove(other);
        Assert.Equal(1, SondeoCatalogService.Save(source, sectors));
        // Saving the same loaded copy again finds the table changed; deleting a code a hole uses is refused.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoCatalogService.Save(source, sectors)).Message);
        using (IDatabaseEngine e = db.Open()) e.ExecuteNonQuery($"UPDATE {e.EscapeIdentifier("sondeos")} SET {e.EscapeIdentifier("idsector")} = 2");
        sectors = SondeoCatalogService.Load(source, SondeoCatalogKind.Sectors);
        sectors.Remove(sectors.Draft.Rows[0]);
        Assert.Equal("Referenced", Assert.Throws<ArgumentException>(() => SondeoCatalogService.Save(source, sectors)).Message);
    }
}
