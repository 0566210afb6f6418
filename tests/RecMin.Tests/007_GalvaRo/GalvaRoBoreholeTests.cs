using GalvaRo.Blocks;
using GalvaRo.Boreholes;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoBoreholeTests
{
    static BlockImportTable Table(string[] headers, params string[][] rows) => new() { Source = "test", Headers = headers, Rows = rows.ToList() };

    static List<SondeoImportFile> Files(params string[][] lithology) =>
    [
        SondeoTableImport.Analyze(SondeoImportKind.Collar, Table(["holeid", "x", "y", "z", "length"], ["H1", "100", "200", "50", "20"])),
        SondeoTableImport.Analyze(SondeoImportKind.Survey, Table(["holeid", "depth", "azimuth", "dip"], ["H1", "0", "0", "90"])),
        SondeoTableImport.Analyze(SondeoImportKind.Lithology, Table(["holeid", "from", "to", "lithology"], lithology)),
    ];

    static readonly SondeoImportSettings Settings = new() { Name = "Test", DipConvention = SondeoDipConvention.PositiveDown };

    [Fact]
    public void SondeoTableImport_builds_holes_with_their_lithology_intervals()
    {
        var files = Files(["H1", "0", "8", "Ox"], ["H1", "8", "20", "Sul"]);
        Assert.Equal(SondeoImportRole.Hole, files[0].Columns[0].Role);
        Assert.Equal(SondeoImportRole.Dip, files[1].Columns[3].Role);
        Assert.Equal(SondeoImportRole.Category, files[2].Columns[3].Role);
        var result = SondeoTableImport.Build(files, Settings);
        Assert.Equal(0, result.ErrorCount);
        var hole = Assert.Single(result.Holes);
        Assert.Equal(2, hole.Lithologias.Count);
    }

    [Fact]
    public void SondeoIntervalRepair_moves_an_overlapping_boundary_and_the_table_then_imports()
    {
        var files = Files(["H1", "0", "10", "Ox"], ["H1", "8", "15", "Sul"]);
        var issue = SondeoTableImport.Build(files, Settings).Issues.First(i => i.Code == "OverlappingIntervals");
        var pair = SondeoIntervalRepair.Read(files[2], issue);
        Assert.Equal(new SondeoOverlapPair(0, 10, 8, 15, 1, 2), pair);
        SondeoIntervalRepair.Apply(files[2], issue, 9);
        Assert.Single(files[2].Corrections);
        var repaired = SondeoTableImport.Build(files, Settings);
        Assert.DoesNotContain(repaired.Issues, i => i.Code == "OverlappingIntervals");
    }
}

public class GalvaRoDrillGridTests
{
    [Fact]
    public void SondeoGridPlanning_lays_a_rectangular_grid_east_first_with_staggered_rows()
    {
        var options = new DrillGridOptions
        {
            Mode = DrillGridMode.Rectangular, Origin = new Point3D(1000, 2000, 300), ToE = 1, ToN = 1,
            Stagger = DrillGridStagger.East, Naming = DrillGridNaming.Sequence
        };
        var holes = SondeoGridPlanning.Generate(options);
        Assert.Equal(["PLAN0001", "PLAN0002", "PLAN0003", "PLAN0004"], holes.Select(h => h.Name));
        Assert.Equal(new Point3D(1025, 2000, 300), holes[1].Collar);
        // The odd north row is shifted half a step east.
        Assert.Equal(new Point3D(1012.5, 2025, 300), holes[2].Collar);
        Assert.All(holes, h => Assert.Equal(-90, h.Inclination));
    }
}
