/*
 * Runs the drillhole services against a Scratch database laid out by DepositDatabaseProvisioner,
 * once per engine for each theory. Source builds the template tables, empties sondeos and returns
 * the context every service takes; Hole and Samples then seed rows with positional INSERTs, so
 * they depend on the template's column order and count. Most tests seed rows, call a service,
 * check the stored result with plain SQL, and then repeat a save with an already used snapshot to
 * see it refused as "Changed". Refusals are checked by the exception message, which the services
 * set to a short code such as "MissingHole".
 */
using System.Data;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

/// <summary>The drillhole editing jobs of 012 (import, survey, batch, zones, planning, catalogues), on a deposit template database.</summary>
public class DrillholeEditTests
{
    /// <summary>The scratch database laid out from the deposit template without its example holes, and the source the drillhole windows pass.</summary>
    internal static SondeoDataSourceContext Source(CoreTestDatabases.Scratch db)
    {
        // Initialize runs on a connection to the scratch database, so the template tables are
        // created there rather than on the server's default database.
        using (IDatabaseEngine e = db.Open())
        {
            DepositDatabaseProvisioner.Initialize(e, db.Type);
            e.ExecuteNonQuery($"DELETE FROM {e.EscapeIdentifier("sondeos")}"); // the template's three example holes
        }
        // No IdConnection is set: the context carries the Connection itself, and Select is called
        // with no table names here, while TableSetIsCreatedFromItsTemplate passes a data table
        // name to switch to another set.
        var deposit = new DepositInfo { Nombre = "Mina", TipoBd = db.Type, BdGeodata = db.Connection.Database };
        return SondeoTableSetService.Select(new SondeoDataSourceContext { Deposit = deposit, Connection = db.Connection }, null, null);
    }

    /// <summary>A collar with its survey stations, and (from, to, idlito) lithology rows.</summary>
    internal static void Hole(IDatabaseEngine e, int id, string name, (double D, double Az, double Dip)[] survey, params (double From, double To, int Lito)[] lithology)
    {
        // Every collar is placed at 100, 200, 50 in sector 1;
        // CatalogSavesAreRefusedForBadNamesUsedCodesAndStaleCopies relies on that sector
        // reference.
        string q(string n) => e.EscapeIdentifier(n);
        IDataParameter p(string n, object v) => e.CreateParameter(n, v);
        e.ExecuteNonQuery($"INSERT INTO {q("sondeos")} ({q("idsondeo")}, {q("sondeo")}, {q("este")}, {q("norte")}, {q("elevacion")}, {q("idsector")}) VALUES (@i, @n, 100, 200, 50, 1)", p("@i", id), p("@n", name));
        // Stations are inserted in the order given, and several tests pass them unsorted to see
        // that the services order them by distance; the four positional values must match the four
        // columns of angulos.
        foreach (var s in survey)
            e.ExecuteNonQuery($"INSERT INTO {q("angulos")} VALUES (@i, @d, @a, @v)", p("@i", id), p("@d", s.D), p("@a", s.Az), p("@v", s.Dip));
        // Lithology rows are likewise positional (hole, from, to, idlito), and a hole may be given
        // none.
        foreach (var l in lithology)
            e.ExecuteNonQuery($"INSERT INTO {q("litologia")} VALUES (@i, @f, @t, @l)", p("@i", id), p("@f", l.From), p("@t", l.To), p("@l", l.Lito));
    }

    /// <summary>Sample rows (from, to, grade in the template's "elemento 1").</summary>
    internal static void Samples(IDatabaseEngine e, int id, params (double From, double To, double Grade)[] rows)
    {
        // The VALUES list has no column names, so it works only while muestras has exactly its
        // four template columns (hole, from, to and one element column).
        foreach (var r in rows)
            e.ExecuteNonQuery($"INSERT INTO {e.EscapeIdentifier("muestras")} VALUES (@i, @f, @t, @g)",
                e.CreateParameter("@i", id), e.CreateParameter("@f", r.From), e.CreateParameter("@t", r.To), e.CreateParameter("@g", r.Grade));
    }

    /// <summary>
    /// The collar is always at 10, 20, 30, which ImportReplacesOrUpdatesStoredHoles reads back as
    /// este = 10 after its upsert; survey and intervals are left empty for each test to add.
    /// </summary>
    static SondeoDatabaseImportHole ImportHole(string key, string name) => new() { InputKey = key, Name = name, East = 10, North = 20, Elevation = 30, HasCollar = true };

    /// <summary>015's table import writes new holes with surveys, assays, lithology and zones; new catalogue entries and the element column are made.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ImportedHolesAreWrittenWithTheirIntervals(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        // Collars and surveys are written for new holes without WriteCollars or WriteSurvey set
        // here; the flags only choose which interval kinds are written.
        var request = new SondeoDatabaseImportRequest { WriteAssays = true, WriteLithology = true, WriteZones = true };
        // The input key "0" names the element in the assays below; Save maps it to a stored
        // element code, which comes back as 2 because the template's samples already hold element
        // 1.
        request.Elements.Add(new("0", "Cu", "%", true));
        SondeoDatabaseImportHole hole = ImportHole("A", "DH-1");
        hole.Survey.Add(new(0, 90, -60)); hole.Survey.Add(new(40, 90, -60));
        hole.Assays.Add(new(0, 2, new() { ["0"] = 1.5 })); hole.Assays.Add(new(2, 4, new() { ["0"] = 0.7 }));
        hole.Lithology.Add(new(0, 4, "Granito"));
        hole.Zones.Add(new(0, 3, "Oxidos"));
        request.Holes.Add(hole);
        var preview = SondeoDatabaseImportService.Preview(source, request);
        // The save is bound to this preview: Save compares the fingerprint with a fresh preview
        // and refuses if they differ.
        request.ExpectedPreviewFingerprint = preview.Fingerprint;

        SondeoDatabaseImportResult result = SondeoDatabaseImportService.Save(source, request);

        // Sondeos was emptied, so the new hole gets id 1; two assay rows give 2 samples, one
        // lithology and one zone interval each give 1.
        Assert.Equal((1, 2, 2, 1, 1), (result.HoleIds["A"], result.ElementIds["0"], result.Samples, result.Lithologies, result.Zones));
        using IDatabaseEngine e = db.Open();
        string q(string n) => e.EscapeIdentifier(n);
        Assert.Equal("DH-1", Convert.ToString(e.ExecuteScalar($"SELECT {q("sondeo")} FROM {q("sondeos")} WHERE {q("idsondeo")} = 1")));
        Assert.Equal(2L, Convert.ToInt64(e.ExecuteScalar($"SELECT COUNT(*) FROM {q("angulos")} WHERE {q("idsondeo")} = 1")));
        // The assays land in the "elemento 2" column created for the new element: 1.5 + 0.7 = 2.2,
        // compared to six decimals because of floating-point sums.
        Assert.Equal(2.2, Convert.ToDouble(e.ExecuteScalar($"SELECT SUM({q("elemento 2")}) FROM {q("muestras")}")), 6);
        // Lithology is stored by code; the name "Granito" became a new catalogue entry in
        // idlitologia and is found through the join on idlito.
        Assert.Equal("Granito", Convert.ToString(e.ExecuteScalar($"SELECT i.{q("nombre corto")} FROM {q("litologia")} l JOIN {q("idlitologia")} i ON i.{q("idlito")} = l.{q("idlito")}")));
        // The zone name went into zonas as a new entry, and intersecciones points at it by idzona.
        Assert.Equal("Oxidos", Convert.ToString(e.ExecuteScalar($"SELECT z.{q("zona")} FROM {q("intersecciones")} s JOIN {q("zonas")} z ON z.{q("idzona")} = s.{q("idzona")}")));
        // The preview of the same request now differs, so a save bound to the old preview is refused.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoDatabaseImportService.Save(source, request)).Message);
        // 013's import bridge reads the stored collars and surveys back by hole name or id.
        DataSet references = SondeoDatabaseImportService.References(source, ["dh-1"]);
        // "dh-1" finds the stored "DH-1", so the name match ignores case; one collar row and its
        // two stations come back.
        Assert.Equal((1, 2), (references.Tables["Collar"]!.Rows.Count, references.Tables["Survey"]!.Rows.Count));
        // "9" matches no hole name or id, and the whole call is refused rather than returning
        // empty tables.
        Assert.Equal("MissingHole", Assert.Throws<ArgumentException>(() => SondeoDatabaseImportService.References(source, ["9"])).Message);
    }

    /// <summary>Replace mode swaps a stored hole's intervals; upsert mode updates its collar and the station at the same depth.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ImportReplacesOrUpdatesStoredHoles(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        // The stored hole has lithology 0–5 and 5–9 and stations at 0 and 30 m.
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90), (30, 0, -90)], (0, 5, 1), (5, 9, 1));
        SondeoDatabaseImportHole replaced = ImportHole("A", "DH-1");
        replaced.Lithology.Add(new(0, 8, "Granito"));
        // With ReplaceIntervals both stored rows give way to the single 0–8 row; without it, 0–8
        // would overlap them. This request carries no preview fingerprint.
        SondeoDatabaseImportService.Save(source, new() { WriteLithology = true, ReplaceIntervals = true, Holes = { replaced } });
        SondeoDatabaseImportHole updated = ImportHole("A", "DH-1");
        updated.Survey.Add(new(0, 45, -60));
        // Upsert keeps the stored hole and its 30 m station, updating the collar from ImportHole
        // and the station at depth 0.
        SondeoDatabaseImportService.Save(source, new() { WriteCollars = true, WriteSurvey = true, UpsertRecords = true, Holes = { updated } });
        using IDatabaseEngine check = db.Open();
        string q(string n) => check.EscapeIdentifier(n);
        // A scalar SELECT with no WHERE reads the only remaining litologia row, which is 8 only if
        // the two old rows are gone.
        Assert.Equal(8d, Convert.ToDouble(check.ExecuteScalar($"SELECT {q("hasta")} FROM {q("litologia")}")));
        Assert.Equal(10d, Convert.ToDouble(check.ExecuteScalar($"SELECT {q("este")} FROM {q("sondeos")}")));
        // Ordered by distance: the 0 m station now has direction 45, the 30 m station keeps its
        // original 0.
        Assert.Equal(new[] { 45d, 0 }, check.ExecuteQuery($"SELECT {q("direccion")} FROM {q("angulos")} ORDER BY {q("distancia")}").Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[0])));
    }

    /// <summary>A MySQL deposit widens the element name column for a long imported name.</summary>
    [Fact]
    public void LongElementNameWidensTheCatalogueOnAMySqlDeposit()
    {
        using var db = new CoreTestDatabases.Scratch(BlockDatabaseType.MariaDb);
        SondeoDataSourceContext source = Source(db);
        // The server is MariaDB, but the deposit is marked MySQL so the service takes its MySQL
        // path for the catalogue column.
        source.Deposit!.TipoBd = BlockDatabaseType.MySql;
        var request = new SondeoDatabaseImportRequest { WriteAssays = true, Holes = { ImportHole("A", "DH-1") } };
        // A 60-character element name, used to check that the name column is widened.
        request.Elements.Add(new("0", new string('x', 60), "ppm", true));
        request.Holes[0].Survey.Add(new(0, 0, -90));
        request.Holes[0].Assays.Add(new(0, 1, new() { ["0"] = 3.0 }));
        Assert.Equal(1, SondeoDatabaseImportService.Save(source, request).Samples);
        using IDatabaseEngine e = db.Open();
        // After the save the nombre column of elementos reports a maximum length of 255.
        Assert.Equal(255, e.GetTableSchema("elementos").Single(c => c.Name == "nombre").MaxLength);
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ImportRefusesBadRequestsAndWritesNothing(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        // The stored hole DH-1 has lithology 0–5, against which the overlap below is found.
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)], (0, 5, 1));
        string Refused(Action<SondeoDatabaseImportRequest> fill)
        {
            // Every request writes lithology, and the helper builds a fresh request each time so
            // no case inherits another's holes.
            var request = new SondeoDatabaseImportRequest { WriteLithology = true };
            fill(request);
            return Assert.Throws<ArgumentException>(() => SondeoDatabaseImportService.Save(source, request)).Message;
        }
        // A request with no holes is refused before anything is read.
        Assert.Equal("EmptyDatabaseImport", Refused(r => { }));
        // "DH-2" and "dh-2 " collide once trimmed and compared without case, so the two input
        // holes are refused as a set.
        Assert.Equal("InvalidImportHoles", Refused(r => r.Holes.AddRange([ImportHole("A", "DH-2"), ImportHole("B", "dh-2 ")])));
        // With AllowNewHoles off, a name not in sondeos is refused instead of being created.
        Assert.Equal("MissingHole", Refused(r => { r.AllowNewHoles = false; r.Holes.Add(ImportHole("A", "DH-9")); }));
        // A new interval overlapping a stored one of the same hole stops the save, and so do two overlapping new ones.
        Assert.Equal("ImportOverlap", Refused(r => { var h = ImportHole("A", "DH-1"); h.Lithology.Add(new(4, 6, "Granito")); r.Holes.Add(h); }));
        // DH-3 is new, so only its own two intervals, 0–2 and 1–3, overlap each other.
        Assert.Equal("ImportOverlap", Refused(r => { var h = ImportHole("A", "DH-3"); h.Survey.Add(new(0, 0, -90)); h.Lithology.AddRange([new(0, 2, "Granito"), new(1, 3, "Granito")]); r.Holes.Add(h); }));
        using IDatabaseEngine check = db.Open();
        // Still one hole and one lithology row: no refused request, not even the one with the new
        // DH-3, left rows behind.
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
        // The elements catalogue is loaded together with which element columns the samples table
        // already has.
        SondeoCatalogSnapshot elements = SondeoCatalogService.Load(source, SondeoCatalogKind.Elements);
        // NumericElements[1] is true because the template's samples table already has an element 1
        // column.
        Assert.True(elements.NumericElements[1]);
        // Add returns the new draft row, and elements.Name gives the column that holds the name.
        elements.Add()[elements.Name] = "Cu";
        // Save returns the number of catalogue rows written, here the one added.
        Assert.Equal(1, SondeoCatalogService.Save(source, elements));
        SondeoCatalogSnapshot reloaded = SondeoCatalogService.Load(source, SondeoCatalogKind.Elements);
        // The new element takes code 2, the next past the samples' element column 1, even though
        // the catalogue itself was empty.
        Assert.Equal(("Cu", 2), (Convert.ToString(reloaded.Draft.Rows[0]["nombre"]), Convert.ToInt32(reloaded.Draft.Rows[0]["elemento"])));
        // The save also added the element 2 column to the samples table.
        Assert.True(reloaded.NumericElements[2]);
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void CatalogSavesAreRefusedForBadNamesUsedCodesAndStaleCopies(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        // Hole gives this collar sector 1, while the sectors catalogue has no row for it.
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)]);
        SondeoCatalogSnapshot sectors = SondeoCatalogService.Load(source, SondeoCatalogKind.Sectors);
        // The new row receives its key as soon as it is added, before any save.
        DataRow norte = sectors.Add(); norte[sectors.Name] = "Norte";
        // The hole already points at sector 1, so the new sector takes 2.
        Assert.Equal(2, Convert.ToInt32(norte[sectors.Key]));
        // " norte" matches "Norte" once trimmed and compared without case.
        DataRow other = sectors.Add(); other[sectors.Name] = " norte";
        Assert.Equal("DuplicateName", Assert.Throws<ArgumentException>(() => SondeoCatalogService.Save(source, sectors)).Message);
        // A name of only spaces counts as no name.
        other[sectors.Name] = " ";
        Assert.Equal("NameRequired", Assert.Throws<ArgumentException>(() => SondeoCatalogService.Save(source, sectors)).Message);
        sectors.Remove(other);
        // With the bad row removed the draft holds only Norte, and one row is written.
        Assert.Equal(1, SondeoCatalogService.Save(source, sectors));
        // Saving the same loaded copy again finds the table changed; deleting a code a hole uses is refused.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoCatalogService.Save(source, sectors)).Message);
        // Moving the hole to sector 2 makes Norte's code in use.
        using (IDatabaseEngine e = db.Open()) e.ExecuteNonQuery($"UPDATE {e.EscapeIdentifier("sondeos")} SET {e.EscapeIdentifier("idsector")} = 2");
        // A fresh load is needed, since the earlier snapshot is now refused as stale.
        sectors = SondeoCatalogService.Load(source, SondeoCatalogKind.Sectors);
        // The first row is Norte, code 2, which the hole now references.
        sectors.Remove(sectors.Draft.Rows[0]);
        Assert.Equal("Referenced", Assert.Throws<ArgumentException>(() => SondeoCatalogService.Save(source, sectors)).Message);
    }

    /// <summary>013's survey dialog moves the collar, edits, drops and adds stations in one save.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void SurveyEditMovesTheCollarAndReplacesStations(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        // Stations are stored out of order: 20, 0, 40 m.
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(20, 12, -75), (0, 10, -80), (40, 15, -70)]);
        SondeoSurveyEditSnapshot original = SondeoSurveyEditService.Load(source, 1);
        // Load returns them sorted by distance, as the next assertion shows.
        List<SondeoSurveyStation> stations = original.Stations;
        Assert.Equal(new[] { 0d, 20, 40 }, stations.Select(s => s.Distance));
        // The 0 m station gets direction 11, the 40 m station is kept, the 20 m station is
        // dropped, and a station with a null first value is added at 60 m.
        var edited = new List<SondeoSurveyStation> { stations[0] with { Direction = 11 }, stations[2], new(null, 60, 15, -70) };
        // ValidateChange can be run on its own before Save; it throws rather than returning a
        // result.
        SondeoSurveyEditService.ValidateChange(original, new(101, 202, 55), edited);
        // Save writes the collar and stations together and returns the stored position.
        Assert.Equal(new SondeoCollarPosition(101, 202, 55), SondeoSurveyEditService.Save(source, original, new(101, 202, 55), edited).Position);
        // Reloaded: 0 m with 11, 40 m with 15, 60 m with 15; the 20 m station is gone.
        Assert.Equal(new[] { (0d, 11d), (40, 15), (60, 15) }, SondeoSurveyEditService.Load(source, 1).Stations.Select(s => (s.Distance, s.Direction)));
        // The first snapshot is stale now.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoSurveyEditService.Save(source, original, new(1, 2, 3), edited)).Message);
        // An unknown hole id is refused when loading, before any snapshot exists.
        Assert.Equal("MissingHole", Assert.Throws<ArgumentException>(() => SondeoSurveyEditService.Load(source, 9)).Message);
    }

    [Fact]
    public void SurveyChangesAreRefusedWhenTheTrajectoryIsBroken()
    {
        // No database is used: ValidateChange is checked against a snapshot built by hand.
        var survey = new DataTable();
        foreach (string c in new[] { "distancia", "direccion", "inclinacion" }) survey.Columns.Add(c, typeof(double));
        survey.Rows.Add(0d, 0d, -90d); survey.Rows.Add(30d, 0d, -90d);
        // The original survey has stations at 0 and 30 m, and the collar table is empty.
        var original = new SondeoSurveyEditSnapshot(1, "sondeos", "angulos", new DataTable(), survey);
        SondeoCollarPosition at = new(0, 0, 0);
        string Refused(SondeoCollarPosition p, params SondeoSurveyStation[] s) => Assert.Throws<ArgumentException>(() => SondeoSurveyEditService.ValidateChange(original, p, s)).Message;
        // A NaN coordinate is refused even with a usable station.
        Assert.Equal("InvalidCoordinates", Refused(new(double.NaN, 0, 0), new SondeoSurveyStation(0, 0, 0, -90)));
        // No stations at all are refused.
        Assert.Equal("SurveyRequired", Refused(at));
        // Inclination −95 is refused, while −90 is accepted in the other cases.
        Assert.Equal("InvalidSurvey", Refused(at, new SondeoSurveyStation(0, 0, 0, -95)));
        // Two stations at the same distance 0 are refused.
        Assert.Equal("DuplicateDistance", Refused(at, new SondeoSurveyStation(0, 0, 0, -90), new SondeoSurveyStation(null, 0, 10, -90)));
        // Two stations with the same first value 0 at different distances are refused as
        // InvalidSelection.
        Assert.Equal("InvalidSelection", Refused(at, new SondeoSurveyStation(0, 0, 0, -90), new SondeoSurveyStation(0, 30, 0, -90)));
        // A single station, which is accepted as far as the checks above go, is still refused as
        // not enough.
        Assert.Equal("InsufficientSurvey", Refused(at, new SondeoSurveyStation(0, 0, 0, -90)));
    }

    /// <summary>015's sample control dialog keeps one user's element settings in that user's profile table.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void SampleControlSettingsAreKeptPerUser(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open())
            e.ExecuteNonQuery($"INSERT INTO {e.EscapeIdentifier("elementos")} ({e.EscapeIdentifier("elemento")}, {e.EscapeIdentifier("nombre")}, {e.EscapeIdentifier("unidad")}) VALUES (1, 'Au', 'g/t'), (2, 'Cu', '%')");
        // The settings are loaded for the user "ab"; a user without stored settings gets the
        // catalogue's elements with default values.
        SondeoSampleControlSnapshot mine = SondeoSampleControlService.Load(source, "ab");
        // The draft's default view lists the elements as Au then Cu.
        Assert.Equal(new[] { "Au", "Cu" }, mine.Draft.DefaultView.ToTable().Rows.Cast<DataRow>().Select(r => (string)r["Name"]));
        DataRow au = mine.Draft.Rows[0];
        au["Visible"] = false; au["Decimals"] = 3;
        // After Move(2, 1), Au's Order reads 2 on reload, so Cu comes ahead of it.
        mine.Move(2, 1);
        // Both rows are written for the user, so Save returns 2.
        Assert.Equal(2, SondeoSampleControlService.Save(source, mine));
        DataRow saved = SondeoSampleControlService.Load(source, "ab").Draft.Rows[0];
        Assert.Equal((false, 3, 2), ((bool)saved["Visible"], (int)saved["Decimals"], (int)saved["Order"]));
        // The user "cd" still sees Au visible, so one user's settings do not affect another's.
        Assert.True((bool)SondeoSampleControlService.Load(source, "cd").Draft.Rows[0]["Visible"]);
        // The loaded copy is stale after its save.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoSampleControlService.Save(source, mine)).Message);
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void SampleControlRefusesBadSettings(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        // Dropping elementos leaves the element list to the samples' element columns.
        using (IDatabaseEngine e = db.Open()) e.ExecuteNonQuery("DROP TABLE " + e.EscapeIdentifier("elementos"));
        // Each check loads a fresh snapshot, so one refused change does not carry into the next.
        string Refused(string user, string column, object value)
        {
            SondeoSampleControlSnapshot s = SondeoSampleControlService.Load(source, user);
            s.Draft.Rows[0][column] = value;
            return Assert.Throws<ArgumentException>(() => SondeoSampleControlService.Save(source, s)).Message;
        }
        // Without an elements table the list comes from the samples' element columns.
        Assert.Equal("MissingUser", Refused("", "Decimals", 2));
        // 16 decimals is refused, while 3 was saved above.
        Assert.Equal("InvalidDecimals", Refused("ab", "Decimals", 16));
        // Order 2 is refused for the first row of this list.
        Assert.Equal("InvalidOrder", Refused("ab", "Order", 2));
        // The element name comes from the source and cannot be edited in the draft.
        Assert.Equal("ReadOnly", Refused("ab", "Name", "Ag"));
        // A 60-character user name is refused already at Load.
        Assert.Equal("InvalidUser", Assert.Throws<ArgumentException>(() => SondeoSampleControlService.Load(source, new string('u', 60))).Message);
    }

    /// <summary>013's zone dialog adds an interval with a new zone, reuses it, moves and deletes intervals.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ZoneIntervalsAreAddedMovedAndDeleted(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)]);
        // The arguments are hole, from, to, zone id and zone name; with no id the name is trimmed
        // and a new zone is created.
        SondeoZoneIntersectionResult created = SondeoZoneIntersectionService.Save(source, 1, 0, 5, null, " Oxidos ");
        Assert.Equal((1, "Oxidos", true), (created.ZoneId, created.ZoneName, created.CreatedZone));
        // "OXIDOS" matches the stored "Oxidos" without case, so the zone is reused and CreatedZone
        // is false.
        Assert.False(SondeoZoneIntersectionService.Save(source, 1, 5, 9, null, "OXIDOS").CreatedZone);
        SondeoZoneCatalog loaded = SondeoZoneIntersectionService.LoadForHole(source, 1);
        // The intervals come back sorted by from depth, with both depths set.
        Assert.Equal(new[] { (0d, 5d), (5, 9) }, loaded.Intersections.Select(i => (i.From!.Value, i.To!.Value)));
        // UpdateDepths moves the loaded 5–9 interval to 6–9 and returns the reloaded list.
        var moved = SondeoZoneIntersectionService.UpdateDepths(source, 1, loaded.Intersections[1], 6, 9);
        Assert.Equal(new[] { (0d, 5d), (6, 9) }, moved.Intersections.Select(i => (i.From, i.To)));
        // DeleteDefined removes the loaded 0–5 row, leaving one interval.
        Assert.Single(SondeoZoneIntersectionService.DeleteDefined(source, 1, loaded.Intersections[0]).Intersections);
        // Delete takes an interval built from values (zone 1, 6–9) rather than a loaded row, and
        // removes the last one.
        Assert.Empty(SondeoZoneIntersectionService.Delete(source, 1, new(null, 1, "Oxidos", 6, 9)).Intersections);
        // The loaded rows are gone now.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoZoneIntersectionService.DeleteDefined(source, 1, loaded.Intersections[0])).Message);
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ZoneIntervalsAreRefusedForBadInput(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)]);
        // Zone 1, "Oxidos", holds 0–5 on hole 1 for the checks below.
        SondeoZoneIntersectionService.Save(source, 1, 0, 5, null, "Oxidos");
        string Refused(Action save) => Assert.Throws<ArgumentException>(save).Message;
        // From equal to to is refused even with a valid zone id.
        Assert.Equal("InvalidInterval", Refused(() => SondeoZoneIntersectionService.Save(source, 1, 5, 5, 1, null)));
        // With no zone id, a blank name leaves nothing to create or find.
        Assert.Equal("ZoneRequired", Refused(() => SondeoZoneIntersectionService.Save(source, 1, 0, 5, null, " ")));
        // Hole 9 does not exist.
        Assert.Equal("MissingHole", Refused(() => SondeoZoneIntersectionService.Save(source, 9, 0, 5, 1, null)));
        // Zone id 7 does not exist.
        Assert.Equal("MissingZone", Refused(() => SondeoZoneIntersectionService.Save(source, 1, 0, 5, 7, null)));
        // The same hole, depths and zone as the stored interval are refused.
        Assert.Equal("DuplicateInterval", Refused(() => SondeoZoneIntersectionService.Save(source, 1, 0, 5, 1, null)));
        SondeoDefinedZone first = SondeoZoneIntersectionService.LoadForHole(source, 1).Intersections[0];
        // From greater than to is refused on update as on save.
        Assert.Equal("InvalidInterval", Refused(() => SondeoZoneIntersectionService.UpdateDepths(source, 1, first, 3, 1)));
        // A zone id changed to 0 no longer matches a stored zone.
        Assert.Equal("MissingZone", Refused(() => SondeoZoneIntersectionService.DeleteDefined(source, 1, first with { ZoneId = 0 })));
    }

    /// <summary>
    /// Every planned hole gets the same fixed values and differs only by name and inclination; the
    /// 3 and true are what GridPlannedHolesAreSavedAndUndone later finds in cat, plan and control.
    /// </summary>
    static PlannedGridSondeo Planned(string name, double inclination = -60) => new(new(name, 1, 500, 600, 70, 45, inclination, 120, 2), 3, true);

    /// <summary>013's grid planning checks the names, writes a batch of planned holes with their two stations, and undoes it.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void GridPlannedHolesAreSavedAndUndone(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)]);
        // CheckNames reports a problem per name rather than throwing: stored name, repeated name,
        // and a blank name.
        var names = SondeoGridPlanningService.CheckNames(source, ["DH-1", "G-1", "G-1", " "]);
        Assert.Equal(("ExistingName", "DuplicateName", "InvalidNameLength"), (names["DH-1"], names["G-1"], names[" "]));
        // The stored hole holds id 1, so the two new holes get 2 and 3.
        SavedSondeoGridBatch batch = SondeoGridPlanningService.Save(source, [Planned("G-1"), Planned("G-2", -90)]);
        Assert.Equal(new[] { 2, 3 }, batch.Holes.Select(h => h.Id));
        using IDatabaseEngine check = db.Open();
        string q(string n) => check.EscapeIdentifier(n);
        // Four stations for the two new holes, two each.
        Assert.Equal(4L, Convert.ToInt64(check.ExecuteScalar($"SELECT COUNT(*) FROM {q("angulos")} WHERE {q("idsondeo")} > 1")));
        // Both planned holes are saved with plan and control true and cat 3, compared through a
        // boolean parameter.
        Assert.Equal(2L, Convert.ToInt64(check.ExecuteScalar($"SELECT COUNT(*) FROM {q("sondeos")} WHERE {q("plan")} = @t AND {q("control")} = @t AND {q("cat")} = 3", check.CreateParameter("@t", true))));
        // G-2 is vertical (−90), and its stations are stored with direction 0 although Planned
        // passes 45.
        Assert.Equal(0d, Convert.ToDouble(check.ExecuteScalar($"SELECT MAX({q("direccion")}) FROM {q("angulos")} WHERE {q("idsondeo")} = 3")));
        // Undo removes both holes of the batch, leaving only DH-1.
        SondeoGridPlanningService.Undo(source, batch);
        Assert.Equal(1L, Convert.ToInt64(check.ExecuteScalar($"SELECT COUNT(*) FROM {q("sondeos")}")));
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void GridPlanningRefusesBadHolesAndChangedBatches(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)]);
        // ThrowsAny also accepts subclasses; only the stored-name clash is refused this way, while
        // the other refusals below are ArgumentExceptions.
        Exception Refused(params PlannedGridSondeo[] holes) => Assert.ThrowsAny<InvalidOperationException>(() => SondeoGridPlanningService.Save(source, holes));
        // An empty batch is refused with the code "TooMany".
        Assert.Equal("TooMany", Assert.Throws<ArgumentException>(() => SondeoGridPlanningService.Save(source, [])).Message);
        // A trailing space makes the name invalid, not trimmed.
        Assert.Equal("InvalidNameLength", Assert.Throws<ArgumentException>(() => SondeoGridPlanningService.Save(source, [Planned("G-1 ")])).Message);
        // Inclination −95 is refused before anything is written.
        Assert.Equal("InvalidSurvey", Assert.Throws<ArgumentException>(() => SondeoGridPlanningService.Save(source, [Planned("G-1", -95)])).Message);
        // Two names differing only by case clash within one batch.
        Assert.Equal("DuplicateName", Assert.Throws<ArgumentException>(() => SondeoGridPlanningService.Save(source, [Planned("G-1"), Planned("g-1")])).Message);
        Assert.Equal("ExistingName", Refused(Planned("DH-1")).Message);
        // A batch whose survey was edited after the save is not undone.
        SavedSondeoGridBatch batch = SondeoGridPlanningService.Save(source, [Planned("G-1")]);
        // Changing its stations after the save makes the batch differ from what was written.
        using (IDatabaseEngine e = db.Open()) e.ExecuteNonQuery($"UPDATE {e.EscapeIdentifier("angulos")} SET {e.EscapeIdentifier("direccion")} = 50 WHERE {e.EscapeIdentifier("idsondeo")} = 2");
        // Undo checks the stored rows against the batch and refuses instead of deleting changed
        // data.
        Assert.Equal("UndoChanged", Assert.Throws<InvalidOperationException>(() => SondeoGridPlanningService.Undo(source, batch)).Message);
    }

    /// <summary>013's planning window writes one planned hole, and overwrites it only when told its id.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void PlannedHoleIsSavedAndOverwrittenByName(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        // The sectors are inserted positionally as code and name.
        using (IDatabaseEngine e = db.Open()) e.ExecuteNonQuery($"INSERT INTO {e.EscapeIdentifier("sectores")} VALUES (1, 'Sur'), (2, 'Este')");
        // Sectors returns them sorted by name, Este before Sur.
        Assert.Equal(new[] { "Este", "Sur" }, SondeoPlanningService.Sectors(source).Select(s => s.Name));
        PlannedSondeo hole = new("P-1", 2, 500, 600, 70, 45, -60, 120, 1);
        int id = SondeoPlanningService.Save(source, hole);
        // Saving the same name without an id is refused, and the exception carries the id of the
        // stored hole.
        Assert.Equal(id, Assert.Throws<SondeoNameExistsException>(() => SondeoPlanningService.Save(source, hole with { Length = 80 })).Id);
        // Passing that id overwrites the stored hole and returns the same id.
        Assert.Equal(id, SondeoPlanningService.Save(source, hole with { Length = 80 }, id));
        using IDatabaseEngine check = db.Open();
        // Only stations at 0 and 80 m remain: the overwrite replaced the earlier station at 120 m
        // with one at the new length.
        Assert.Equal(new[] { 0d, 80 }, check.ExecuteQuery($"SELECT {check.EscapeIdentifier("distancia")} FROM {check.EscapeIdentifier("angulos")} ORDER BY 1").Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[0])));
        // A blank name is refused.
        Assert.Throws<ArgumentException>(() => SondeoPlanningService.Save(source, hole with { Name = " " }));
        // A zero length is refused even for a new name.
        Assert.Throws<ArgumentException>(() => SondeoPlanningService.Save(source, hole with { Name = "P-2", Length = 0 }));
    }

    /// <summary>013's information window: the collar and its survey, and the samples with the lithology and zones they cross.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void HoleInformationCombinesSamplesWithLithologyAndZones(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open())
        {
            string q(string n) => e.EscapeIdentifier(n);
            // Each lithology row is code, short name, name and a number; the short names GR and
            // AND are the ones used below.
            e.ExecuteNonQuery($"INSERT INTO {q("idlitologia")} VALUES (1, 'GR', 'Granito', 255), (2, 'AND', 'Andesita', 65280)");
            // Element 1 gets a value in colores, which shows up later as the legend name.
            e.ExecuteNonQuery($"INSERT INTO {q("elementos")} ({q("elemento")}, {q("nombre")}, {q("colores")}) VALUES (1, 'Au', 'Oro')");
            // Stations are given unsorted, and lithology is GR for 0–1 and AND for 1–4.
            Hole(e, 1, "DH-1", [(30, 5, -80), (0, 0, -90)], (0, 1, 1), (1, 4, 2));
            // One sample, 0–2 m with 1.5 in the element 1 column.
            Samples(e, 1, (0, 2, 1.5));
        }
        // Zone Oxidos covers 0–3, which the 0–2 sample falls within.
        SondeoZoneIntersectionService.Save(source, 1, 0, 3, null, "Oxidos");
        // The field maps element 1's "elemento 1" column to the output name Au with unit g/t.
        var fields = new[] { new SondeoSampleField { SourceElementId = 1, SourceColumnName = "elemento 1", Name = "Au", Unit = "g/t" } };
        // One output row per sample, with the lithology and zones it crosses added.
        DataTable combined = SondeoInformationService.ReadCombinedSamples(source, 1, fields);
        DataRow row = Assert.Single(combined.Rows.Cast<DataRow>());
        // The 0–2 sample crosses both GR (0–1) and AND (1–4), so their short names are joined;
        // Assay0 is the first field's column, captioned by name and unit, with colores as
        // LegendName.
        Assert.Equal(("GR / AND", 1.5, "Au (g/t)", "Oro"), (row["CombinedLithology"].ToString(), Convert.ToDouble(row["Assay0"]), combined.Columns["Assay0"]!.Caption, (string)combined.Columns["Assay0"]!.ExtendedProperties["LegendName"]!));
        // Each zone gets its own column, captioned with the zone name.
        Assert.Equal("Oxidos", combined.Columns["CombinedZone0"]!.Caption);
        DataSet situation = SondeoInformationService.ReadSituationAndDeviations(source, 1);
        // Deviations come back sorted by distance, 0 then 30.
        Assert.Equal(new[] { 0d, 30 }, situation.Tables["Deviations"]!.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Distance"])));
        // Hole 9 is unknown; here the refusal is an InvalidOperationException, not an
        // ArgumentException.
        Assert.Throws<InvalidOperationException>(() => SondeoInformationService.ReadSituationAndDeviations(source, 9));
        // A field with no source element or column cannot be read.
        Assert.Throws<InvalidOperationException>(() => SondeoInformationService.ReadSamples(source, 1, [new SondeoSampleField { Name = "Cu" }]));
    }

    /// <summary>A new samples set copies the template's columns and its element catalogue under the set's own names.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void TableSetIsCreatedFromItsTemplate(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open())
            e.ExecuteNonQuery($"INSERT INTO {e.EscapeIdentifier("elementos")} ({e.EscapeIdentifier("elemento")}, {e.EscapeIdentifier("nombre")}) VALUES (1, 'Au')");
        // The set name is trimmed: the returned table names end in "Norte" with no spaces.
        SondeoTableSet set = SondeoTableSetService.Create(source, SondeoTableSetKind.Samples, " Norte ", "muestras");
        Assert.Equal(("muemueNorte", "eleeleNorte"), (set.DataTable, set.CatalogTable));
        // Selecting by the new data table switches the context to the set's own tables.
        SondeoDataSourceContext chosen = SondeoTableSetService.Select(source, set.DataTable, null);
        // The set's catalogue holds a copy of the template's Au row.
        Assert.Equal("Au", Assert.Single(SondeoCatalogService.Load(chosen, SondeoCatalogKind.Elements).Draft.Rows.Cast<DataRow>())["nombre"]);
        // List reports the new set as Ready.
        Assert.Contains(SondeoTableSetService.List(source), s => s.DataTable == "muemueNorte" && s.Ready);
        string Refused(string name, string template) => Assert.Throws<ArgumentException>(() => SondeoTableSetService.Create(source, SondeoTableSetKind.Samples, name, template)).Message;
        // The trimmed name "Norte" is already taken.
        Assert.Equal("SetExists", Refused("Norte", "muestras"));
        // A slash is not accepted in a set name.
        Assert.Equal("InvalidSetName", Refused("a/b", "muestras"));
        // litologia does not serve as a template for a samples set.
        Assert.Equal("IncompleteSet", Refused("Sur", "litologia"));
    }
}
