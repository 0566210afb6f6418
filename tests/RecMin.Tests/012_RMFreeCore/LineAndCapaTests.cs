/*
 * Checks two kinds of deposit data on each engine. Drawn lines are saved by LineDatabaseService,
 * then listed and read back. Layer calculations are written by CapaCalculationWriter and read back
 * by CapaDataReader. Line saves take the deposit path, while the catalogue, the reads and the
 * layer writer use an open engine. The layer tables come from a local Build callback that the
 * writer invokes with a mesh id.
 */
using RMFreeCore.Data.Capas;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RecMin.Tests;

public class LineAndCapaTests
{
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void LinesSavedToTheDepositAreReadBack(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        DepositInfo deposit = db.Deposit(out string appDataPath);
        // A line header and two segments of six values each; the second line below reuses this
        // header under another name.
        var line = new DatabaseLineData(new("", "Rampa 3", "ana", null, 255, 1, 2, false, 1, 0), [new(0, 0, 100, 10, 0, 101), new(10, 0, 101, 10, 5, 102)]);
        // One save of two lines whose names differ in length, as the line save dialog sends them.
        var longer = new DatabaseLineData(line.Header with { Name = "Limite tajo" }, [new(5, 5, 90, 6, 6, 91)]);
        // Save returns the number of lines written, 2 in this case.
        Assert.Equal(2, LineDatabaseService.Save(deposit, appDataPath, [line, longer]));
        // Saving "Rampa 3" a second time is refused, so line names must be unique across saves.
        Assert.Throws<ArgumentException>(() => LineDatabaseService.Save(deposit, appDataPath, [line]));

        using IDatabaseEngine engine = db.Open();
        DatabaseLineHeader[] stored = LineDatabaseService.Catalog(engine).Lines.ToArray();
        // The catalogue lists lines by name, so "Limite tajo" comes before "Rampa 3".
        Assert.Equal(new[] { "Limite tajo", "Rampa 3" }, stored.Select(l => l.Name));
        // stored[1] is "Rampa 3", and its user and width survive the round trip.
        Assert.Equal(("ana", 2), (stored[1].User, stored[1].Width));
        DatabaseLineData read = Assert.Single(LineDatabaseService.Read(engine, [stored[1]]));
        // The segments read back compare equal to those saved.
        Assert.Equal(line.Segments, read.Segments);
    }

    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void LayerCalculationIsWrittenWithItsSchema(BlockDatabaseType type)
    {
        using var db = new CoreTestDatabases.Scratch(type);
        using IDatabaseEngine engine = db.Open();
        CapaCalculationWriter.Payload Build(int mesh, int first)
        {
            // Calculation catalogue with a single row naming the mesh "Techo"; the name column is
            // limited to 50 characters.
            var calculations = new System.Data.DataTable("IDCALCULOS");
            calculations.Columns.Add("IDNOMBRE", typeof(short));
            calculations.Columns.Add("NOMBRE", typeof(string)).MaxLength = 50;
            calculations.Rows.Add((short)mesh, "Techo");
            // One triangle row for the mesh, which the writer reports as the Triangles count.
            var triangles = new System.Data.DataTable("TV3");
            triangles.Columns.Add("IDNOMBRE", typeof(short));
            triangles.Columns.Add("AREA", typeof(float));
            triangles.Rows.Add((short)mesh, 12.5f);
            // Result table named after the calculation, holding one row with a thickness of 2.5.
            var results = new System.Data.DataTable("RR1-Techo");
            results.Columns.Add("IDPP", typeof(int));
            results.Columns.Add("POTENCIA", typeof(double));
            results.Rows.Add(1, 2.5);
            // The payload takes the two metadata tables and, separately, the one result table.
            return new([calculations, triangles], [results]);
        }
        CapaCalculationWriter.Saved saved = CapaCalculationWriter.Save(engine, type, "Techo", Build);
        // MeshId is 1 and there is one triangle, matching the single TV3 row.
        Assert.Equal((1, 1), (saved.MeshId, saved.Triangles));
        // Every schema table must exist, and names are compared without case since engines may
        // fold them.
        Assert.All(CapaDatabaseSchema.Tables, t => Assert.Contains(engine.ListTableNames(), n => n.Equals(t.Name, StringComparison.OrdinalIgnoreCase)));
        Assert.Equal("Techo", engine.ExecuteScalar("SELECT " + engine.EscapeIdentifier("nombre") + " FROM " + engine.EscapeIdentifier("idcalculos")));
        // The result table is found by its rr1 prefix, again ignoring case.
        Assert.Equal(2.5, Convert.ToDouble(engine.ExecuteScalar("SELECT " + engine.EscapeIdentifier("potencia") + " FROM " + engine.EscapeIdentifier(engine.ListTableNames().Single(n => n.StartsWith("rr1", StringComparison.OrdinalIgnoreCase))))));
        // "techo" clashes with the saved "Techo", so a second calculation of the same name fails.
        Assert.Throws<InvalidOperationException>(() => CapaCalculationWriter.Save(engine, type, "techo", Build));

        var reader = new CapaDataReader(engine);
        CapaCalculation calculation = Assert.Single(reader.ReadCalculations());
        // The one calculation offers a single variant, 1.
        Assert.Equal(new[] { 1 }, calculation.AvailableVariants);
        // The filter POTENCIA > 1 keeps the only row, whose value is 2.5.
        var units = reader.ReadUnits(new CapaDataSourceContext { DatabaseInfo = db.Info, CalculationId = calculation.Id, CalculationName = "Techo", WhereClause = "POTENCIA > 1" });
        Assert.Equal(2.5, Convert.ToDouble(Assert.Single(units.Rows.Cast<System.Data.DataRow>())["potencia"]));
    }
}
