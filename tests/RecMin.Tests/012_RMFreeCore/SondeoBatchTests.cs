/*
 * Tests the batch drillhole editor. SondeoBatchService loads a snapshot of chosen holes in which
 * each dataset has Original and Draft tables. Edits are made in Draft, and Save writes them back
 * only if the snapshot still matches the database. SondeoBatchAudit scans a snapshot for faults
 * and writes its repairs into it. SondeoBatchExport turns a snapshot into named datasets and CSV
 * files. Refusals are exceptions whose message is a short code such as Changed, and Source, Hole
 * and Samples come from DrillholeEditTests through the static using.
 */
using System.Data;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using static RecMin.Tests.DrillholeEditTests;

namespace RecMin.Tests;

/// <summary>009's batch drillhole editor: the snapshot, its save, the audit and the export.</summary>
public class SondeoBatchTests
{
    /// <summary>
    /// Two lithology catalogue rows, ids 1 and 2, with short name, full name and an integer value.
    /// </summary>
    static void Lithology(IDatabaseEngine e) =>
        e.ExecuteNonQuery($"INSERT INTO {e.EscapeIdentifier("idlitologia")} VALUES (1, 'GR', 'Granito', 255), (2, 'AND', 'Andesita', 65280)");

    /// <summary>
    /// The null-forgiving operator assumes the dataset is present in the snapshot.
    /// </summary>
    static SondeoBatchTable Table(SondeoBatchSnapshot s, string name) => s.Get(name)!;

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void BatchEditsAreSavedTogether(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open())
        {
            Lithology(e);
            // Each survey tuple starts with its distance, and the last tuple is one lithology
            // interval from 0 to 10 with lithology id 1.
            Hole(e, 1, "DH-1", [(0, 0, -90), (30, 0, -90)], (0, 10, 1));
            Hole(e, 2, "DH-2", [(0, 0, -90), (30, 0, -90)], (0, 10, 1));
        }
        SondeoBatchSnapshot s = SondeoBatchService.Load(source, [1, 2]);
        // Setting category and planned on both holes accounts for two changed collar rows.
        SondeoBatchService.SetProperties(s, new(Category: 5, Planned: true));
        Table(s, "litologia").Draft.Select("idsondeo = 1")[0]["idlito"] = 2;
        // AcceptChanges removes the deleted row from Draft outright, and it is still counted as a
        // change against Original.
        Table(s, "angulos").Draft.Select("idsondeo = 2 AND distancia = 30")[0].Delete();
        Table(s, "angulos").Draft.AcceptChanges();
        DataRow added = Table(s, "angulos").Draft.Rows.Add();
        added["idsondeo"] = 1; added["distancia"] = 50d; added["direccion"] = 0d; added["inclinacion"] = -90d;
        // Two collars, one lithology row, one deleted station and one added station give 5 changed
        // rows.
        Assert.Equal(5, s.ChangedRows);
        Assert.Equal(5, SondeoBatchService.Save(s));

        SondeoBatchSnapshot again = SondeoBatchService.Load(source, [1, 2]);
        Assert.All(again.Collar.Original.Rows.Cast<DataRow>(), r => Assert.Equal((5, true), (Convert.ToInt32(r["cat"]), Convert.ToBoolean(r["plan"]))));
        // Ordered by hole, hole 1 now has lithology 2 while hole 2 keeps 1.
        Assert.Equal(new[] { 2, 1 }, Table(again, "litologia").Original.Select("", "idsondeo").Select(r => Convert.ToInt32(r["idlito"])));
        // Hole 1 now reaches 50 through the added station, and hole 2's deepest remaining station
        // is 0.
        Assert.Equal((50d, 0d), (SondeoBatchService.Depths(again)[1], Table(again, "angulos").Original.Select("idsondeo = 2").Max(r => (double)r["distancia"])));
        // The first snapshot no longer matches the database.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoBatchService.Save(s)).Message);
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void BatchLoadsAndSavesRefuseHolesOutsideTheSelection(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open()) Hole(e, 1, "DH-1", [(0, 0, -90)], (0, 10, 1));
        string Refused(Action a) => Assert.Throws<ArgumentException>(a).Message;
        // An empty list of holes is refused.
        Assert.Equal("EmptySelection", Refused(() => SondeoBatchService.Load(source, [])));
        // Hole 9 does not exist, so the whole load fails even though hole 1 does.
        Assert.Equal("MissingHole", Refused(() => SondeoBatchService.Load(source, [1, 9])));
        SondeoBatchSnapshot s = SondeoBatchService.Load(source, [1]);
        // Sector 4 is refused as an invalid property.
        Assert.Equal("InvalidProperty", Refused(() => SondeoBatchService.SetProperties(s, new(Sector: 4))));
        // A whole-hole delete is refused on a snapshot loaded without allAssociated; the delete
        // test below loads with it first.
        Assert.Equal("IncompleteSnapshot", Refused(() => SondeoBatchService.Delete(s, [], wholeHoles: true)));
        // The snapshot is loaded again before the next check.
        s = SondeoBatchService.Load(source, [1]);
        // Moving a Draft row to hole 9, outside the selection, makes Save refuse.
        Table(s, "litologia").Draft.Rows[0]["idsondeo"] = 9;
        Assert.Equal("InvalidSelection", Refused(() => SondeoBatchService.Save(s)));
    }

    /// <summary>009's delete dialog clears only the assay values, or removes whole holes from every table.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void BatchDeleteClearsAssaysOrWholeHoles(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open())
        {
            // Element 1 is named so that samples have an assay column to clear.
            e.ExecuteNonQuery($"INSERT INTO {e.EscapeIdentifier("elementos")} ({e.EscapeIdentifier("elemento")}, {e.EscapeIdentifier("nombre")}) VALUES (1, 'Au')");
            Hole(e, 1, "DH-1", [(0, 0, -90)], (0, 10, 1));
            // DH-2 has no lithology and survives the whole-hole delete below.
            Hole(e, 2, "DH-2", [(0, 0, -90)]);
            Samples(e, 1, (0, 2, 1.0));
        }
        SondeoBatchSnapshot s = SondeoBatchService.Load(source, [1]);
        // Clearing assay values touches the one sample row of hole 1.
        Assert.Equal(1, SondeoBatchService.Delete(s, [], analyticalValuesOnly: true));
        SondeoBatchService.Save(s);
        s = SondeoBatchService.Load(source, [1], allAssociated: true);
        // After the save, the "elemento 1" column of that sample is null.
        Assert.True(Table(s, "muestras").Original.Rows[0].IsNull("elemento 1"));
        SondeoBatchService.Delete(s, [], wholeHoles: true);
        SondeoBatchService.Save(s);
        using IDatabaseEngine check = db.Open();
        foreach (string table in new[] { "sondeos", "angulos", "litologia", "muestras" })
            Assert.Equal(0L, Convert.ToInt64(check.ExecuteScalar($"SELECT COUNT(*) FROM {check.EscapeIdentifier(table)} WHERE {check.EscapeIdentifier("idsondeo")} = 1")));
        // Only DH-2 is left in sondeos.
        Assert.Equal(1L, Convert.ToInt64(check.ExecuteScalar($"SELECT COUNT(*) FROM {check.EscapeIdentifier("sondeos")}")));
    }

    /// <summary>The audit dialog finds the faults by their rows, merges touching lithology and adds the missing collar station.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void AuditFindsFaultsAndItsRepairsAreSaved(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        using (IDatabaseEngine e = db.Open())
        {
            Lithology(e);
            // Stations at 5 and 20, and two touching lithology intervals of id 1 meeting at 10.
            Hole(e, 1, "DH-1", [(5, 0, -90), (20, 0, -90)], (0, 10, 1), (10, 30, 1));
            // The samples 0 to 2 and 1 to 3 overlap.
            Samples(e, 1, (0, 2, 1.0), (1, 3, 2.0));
        }
        SondeoBatchSnapshot s = SondeoBatchService.Load(source, [1]);
        List<SondeoAuditFinding> findings = SondeoBatchAudit.Verify(s);
        // The codes are sorted before comparing, so the order in which findings are produced is
        // not asserted.
        Assert.Equal(new[] { "ExtendSurvey", "MergeLithology", "NoZeroStation", "Overlap" }, findings.Select(f => f.Code).Order());
        SondeoAuditFinding overlap = findings.Single(f => f.Code == "Overlap");
        SondeoBatchTable samples = Table(s, "muestras");
        // Row points at the sample starting at 1, and Related points at the one starting at 0.
        Assert.Equal((1d, 0d), ((double)samples.Original.Rows[overlap.Row]["desde"], (double)samples.Original.Rows[overlap.Related!.Value]["desde"]));

        // Repairing NoZeroStation adds a station at distance 0, which gives 0, 5, 20 after saving.
        SondeoBatchAudit.RepairSurveyEnd(s, findings.Single(f => f.Code == "NoZeroStation"));
        // One touching pair is merged into a single interval from 0 to 30.
        Assert.Equal(1, SondeoBatchAudit.MergeLithology(s));
        SondeoBatchService.Save(s);
        SondeoBatchSnapshot saved = SondeoBatchService.Load(source, [1]);
        Assert.Equal(new[] { 0d, 5, 20 }, Table(saved, "angulos").Original.Select("", "distancia").Select(r => (double)r["distancia"]));
        Assert.Equal((0d, 30d), Table(saved, "litologia").Original.Rows.Cast<DataRow>().Select(r => ((double)r["desde"], (double)r["hasta"])).Single());

        // Equal thresholds of 5 and 5 are refused.
        Assert.Equal("InvalidThresholds", Assert.Throws<ArgumentException>(() => SondeoBatchAudit.Verify(s, 5, 5)).Message);
        SondeoAuditFinding stale = SondeoBatchAudit.Verify(saved).Single(f => f.Code == "ExtendSurvey");
        Table(saved, "angulos").Draft.Clear();
        // Clearing the Draft stations makes the earlier finding stale, so the repair fails with
        // Changed.
        Assert.Equal("Changed", Assert.Throws<ArgumentException>(() => SondeoBatchAudit.RepairSurveyEnd(saved, stale)).Message);
    }

    /// <summary>The export dialog writes the chosen datasets, with hole and catalogue names, as one bundle of CSV files.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void ExportWritesTheDatasetsAsCsvFiles(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        SondeoDataSourceContext source = Source(db);
        // One lithology interval from 0 to 10 with id 2, the row whose short name is AND.
        using (IDatabaseEngine e = db.Open()) { Lithology(e); Hole(e, 1, "DH-1", [(0, 0, -90), (30, 0, -90)], (0, 10, 2)); }
        var data = SondeoBatchExport.Datasets(SondeoBatchService.Load(source, [1]));
        Assert.Equal(new[] { "collar", "desviaciones", "litologias", "muestras", "situacion", "zonas" }, data.Keys.Order());
        Assert.Equal(new[] { "nombre_sondeo", "este", "norte", "elevacion" }, SondeoBatchExport.DefaultFields(data["collar"]));
        // The hole with two survey stations gives two situacion rows.
        Assert.Equal(2, data["situacion"].Rows.Count);
        // A fresh folder under the temp path keeps each run's files apart.
        string folder = Path.Combine(Path.GetTempPath(), "recmin-tests", Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        var output = new Dictionary<string, (DataTable, string[])>
        {
            ["litologias"] = (data["litologias"], SondeoBatchExport.DefaultFields(data["litologias"])),
            ["collar"] = (data["collar"], ["nombre_sondeo", "este"])
        };
        // Bundle appends _ and the dataset name plus .csv to the base path, and returns the paths
        // it wrote.
        string[] files = SondeoBatchExport.Bundle(Path.Combine(folder, "dh"), output, ';', false);
        Assert.Equal(new[] { "dh_collar.csv", "dh_litologias.csv" }, files.Select(Path.GetFileName).Order());
        // The header uses the field names. The hole id is written as the hole name and lithology
        // id 2 as its short name, AND.
        Assert.Equal(new[] { "nombre_sondeo;desde;hasta;litologia", "DH-1;0;10;AND" }, File.ReadAllLines(Path.Combine(folder, "dh_litologias.csv")));

        // Base path dh.csv meets the files already written for dh, so Bundle throws ExportExists.
        Assert.Equal("ExportExists", Assert.Throws<IOException>(() => SondeoBatchExport.Bundle(Path.Combine(folder, "dh.csv"), output, ';', false)).Message);
        // An .xls base with the last flag set is refused.
        Assert.Equal("InvalidExport", Assert.Throws<ArgumentException>(() => SondeoBatchExport.Bundle(Path.Combine(folder, "dh.xls"), output, ';', true)).Message);
        // A colon separator is refused.
        Assert.Equal("InvalidExport", Assert.Throws<ArgumentException>(() => SondeoBatchExport.Write(TextWriter.Null, data["collar"], ["este"], ':')).Message);
        // A repeated field is refused.
        Assert.Equal("InvalidExport", Assert.Throws<ArgumentException>(() => SondeoBatchExport.Write(TextWriter.Null, data["collar"], ["este", "este"], ';')).Message);
        // The refused bundles left the earlier lithology file as it was.
        Assert.Equal("DH-1;0;10;AND", File.ReadAllLines(Path.Combine(folder, "dh_litologias.csv"))[1]);
    }
}
