/*
 * Tests for drill-hole work. They import collar, survey, lithology, zone and assay tables into
 * holes, repair overlapping intervals, lay out a planned drill grid, and build and interpolate a
 * pentahedral surface from zone midpoints. Each import file first goes through Analyze, which
 * gives every column a role, and then Build combines the analysed files into holes, issues and an
 * error count. The repair test edits an analysed file in place, so the second Build sees the
 * correction.
 */
using GalvaRo.Blocks;
using GalvaRo.Boreholes;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoBoreholeTests
{
    /// <summary>
    /// Wraps headers and rows in an import table. The fixed Source value is only a label.
    /// </summary>
    static BlockImportTable Table(string[] headers, params string[][] rows) => new() { Source = "test", Headers = headers, Rows = rows.ToList() };

    /// <summary>
    /// There is a single hole, H1, with its collar at (100, 200, 50), a length of 20 m and one
    /// survey row with dip 90. Only the lithology rows change from test to test.
    /// </summary>
    static List<SondeoImportFile> Files(params string[][] lithology) =>
    [
        SondeoTableImport.Analyze(SondeoImportKind.Collar, Table(["holeid", "x", "y", "z", "length"], ["H1", "100", "200", "50", "20"])),
        SondeoTableImport.Analyze(SondeoImportKind.Survey, Table(["holeid", "depth", "azimuth", "dip"], ["H1", "0", "0", "90"])),
        SondeoTableImport.Analyze(SondeoImportKind.Lithology, Table(["holeid", "from", "to", "lithology"], lithology)),
    ];

    /// <summary>
    /// With PositiveDown, a dip of 90 sends the hole straight down. The pentahedral test depends on
    /// this for its z of 85.
    /// </summary>
    static readonly SondeoImportSettings Settings = new() { Name = "Test", DipConvention = SondeoDipConvention.PositiveDown };

    [Fact]
    public void SondeoTableImport_builds_holes_with_their_lithology_intervals()
    {
        var files = Files(["H1", "0", "8", "Ox"], ["H1", "8", "20", "Sul"]);
        // Analyze takes the column roles from the header names: holeid becomes Hole, dip becomes
        // Dip, and the lithology column becomes Category.
        Assert.Equal(SondeoImportRole.Hole, files[0].Columns[0].Role);
        Assert.Equal(SondeoImportRole.Dip, files[1].Columns[3].Role);
        Assert.Equal(SondeoImportRole.Category, files[2].Columns[3].Role);
        var result = SondeoTableImport.Build(files, Settings);
        Assert.Equal(0, result.ErrorCount);
        var hole = Assert.Single(result.Holes);
        // Each lithology row becomes one interval on the hole.
        Assert.Equal(2, hole.Lithologias.Count);
    }

    [Fact]
    public void SondeoIntervalRepair_moves_an_overlapping_boundary_and_the_table_then_imports()
    {
        // The intervals 0–10 and 8–15 overlap by 2 m, which raises an OverlappingIntervals issue.
        var files = Files(["H1", "0", "10", "Ox"], ["H1", "8", "15", "Sul"]);
        var issue = SondeoTableImport.Build(files, Settings).Issues.First(i => i.Code == "OverlappingIntervals");
        var pair = SondeoIntervalRepair.Read(files[2], issue);
        // Read gives back the bounds of both intervals in the overlapping pair: 0–10 and 8–15.
        Assert.Equal(new SondeoOverlapPair(0, 10, 8, 15, 1, 2), pair);
        // Moving the shared boundary to 9 turns the pair into 0–9 and 9–15. The change is stored
        // as one correction on the file and does not alter its rows.
        SondeoIntervalRepair.Apply(files[2], issue, 9);
        Assert.Single(files[2].Corrections);
        // A second Build reads the stored correction, so the overlap issue is gone.
        var repaired = SondeoTableImport.Build(files, Settings);
        Assert.DoesNotContain(repaired.Issues, i => i.Code == "OverlappingIntervals");
    }
}

public class GalvaRoDrillGridTests
{
    [Fact]
    public void SondeoGridPlanning_lays_a_rectangular_grid_east_first_with_staggered_rows()
    {
        // The rectangular grid starts at the origin, with every other row staggered east and names
        // given in sequence.
        var options = new DrillGridOptions
        {
            Mode = DrillGridMode.Rectangular, Origin = new Point3D(1000, 2000, 300), ToE = 1, ToN = 1,
            Stagger = DrillGridStagger.East, Naming = DrillGridNaming.Sequence
        };
        var holes = SondeoGridPlanning.Generate(options);
        // Names count up from 1 in four-digit form, and the second collar shows a spacing of 25 m
        // to the east.
        Assert.Equal(["PLAN0001", "PLAN0002", "PLAN0003", "PLAN0004"], holes.Select(h => h.Name));
        Assert.Equal(new Point3D(1025, 2000, 300), holes[1].Collar);
        // The odd north row is shifted half a step east.
        Assert.Equal(new Point3D(1012.5, 2025, 300), holes[2].Collar);
        // Every planned hole is vertical, pointing down.
        Assert.All(holes, h => Assert.Equal(-90, h.Inclination));
    }
}

public class GalvaRoPentahedralTests
{
    static BlockImportTable Table(string[] headers, params string[][] rows) => new() { Source = "test", Headers = headers, Rows = rows.ToList() };

    [Fact]
    public void PentahedralPreparation_triangulates_the_zone_midpoints_of_four_vertical_holes()
    {
        // There are four holes at the corners of a 100 m square. Each collar is at z 100 and each
        // hole is 50 m long.
        var names = new[] { "A", "B", "C", "D" };
        var xy = new[] { (0, 0), (100, 0), (100, 100), (0, 100) };
        var files = new List<SondeoImportFile>
        {
            SondeoTableImport.Analyze(SondeoImportKind.Collar, Table(["holeid", "x", "y", "z", "length"], names.Select((n, i) => new[] { n, xy[i].Item1.ToString(), xy[i].Item2.ToString(), "100", "50" }).ToArray())),
            SondeoTableImport.Analyze(SondeoImportKind.Survey, Table(["holeid", "depth", "azimuth", "dip"], names.Select(n => new[] { n, "0", "0", "90" }).ToArray())),
            SondeoTableImport.Analyze(SondeoImportKind.Zones, Table(["holeid", "from", "to", "zone"], names.Select(n => new[] { n, "10", "20", "Coal" }).ToArray())),
            SondeoTableImport.Analyze(SondeoImportKind.Assays, Table(["holeid", "from", "to", "cu"], names.Select(n => new[] { n, "0", "50", "2" }).ToArray())),
        };
        // Every hole has the Coal zone from 10 to 20 m and a cu assay of 2 over its full length.
        var holes = SondeoTableImport.Build(files, new SondeoImportSettings { DipConvention = SondeoDipConvention.PositiveDown }).Holes;
        // Four midpoints at the corners of a square give two triangles.
        var surface = PentahedralPreparation.Generate(holes, "Coal", 0);
        Assert.Equal(4, surface.MidpointCount);
        Assert.Equal(2, surface.Faces.Length);
        // The zone midpoints sit 15 m down the holes.
        Assert.All(surface.Vertices, v => Assert.Equal(85, v.Z, 6));
        var settings = new PentahedralCalculation.Parameters(1, 0, 0, 0, 2.5, 200, 2, 2, [new PentahedralCalculation.Category(200)]);
        var prepared = PentahedralCalculation.Prepare(surface, holes, "Coal", [new PentahedralCalculation.GradeField("cu", 0)], settings);
        // Each of the four holes produces one intersection with the zone.
        Assert.Equal(4, prepared.Intersections.Length);
        var result = PentahedralCalculation.Interpolate(prepared);
        var vertices = result.Variants[0].Vertices;
        // The thickness is 20 − 10 = 10, and the cu grade of 2 matches the constant assay.
        Assert.All(vertices, v => { Assert.True(v.Calculated); Assert.Equal(10, v.Thickness, 6); Assert.Equal(2, v.Grades[0], 6); });
    }
}
