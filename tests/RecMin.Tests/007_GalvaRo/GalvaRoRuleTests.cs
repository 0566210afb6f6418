/*
 * Checks that invalid input raises an exception and is never computed. The cases are an open mesh,
 * an import lacking its required files, a berm wider than its bench run, a data row wider than its
 * header, and a zero block size.
 */
using GalvaRo.Blocks;
using GalvaRo.Boreholes;
using GalvaRo.Earthworks.BenchedSurface;
using GalvaRo.Surfaces;
using GarmeRen;

namespace RecMin.Tests;

/// <summary>The refusals the jobs rest on: open or broken input is rejected, not computed.</summary>
public class GalvaRoRuleTests
{
    [Fact]
    public void ClosedTriangleVolume_refuses_an_open_mesh()
    {
        // Dropping the first two faces of a closed 2 m box leaves a hole, so the mesh no longer
        // encloses a volume.
        var open = GalvaRoGeometryTests.Box(0, 0, 0, 2, 2, 2).Skip(2).ToArray();
        Assert.Throws<ClosedTriangleVolumeException>(() => ClosedTriangleVolume.Calculate(open));
    }

    [Fact]
    public void SondeoTableImport_requires_collar_and_survey_files()
    {
        // Only a collar table is analysed, so validating that list alone fails with the message
        // "RequiredFiles".
        var collar = SondeoTableImport.Analyze(SondeoImportKind.Collar, new BlockImportTable { Headers = ["holeid", "x", "y", "z", "length"], Rows = [["H1", "0", "0", "0", "10"]] });
        Assert.Equal("RequiredFiles", Assert.Throws<ArgumentException>(() => SondeoTableImport.Validate([collar])).Message);
    }

    [Fact]
    public void BenchedSurfaceParameters_refuse_a_berm_wider_than_the_bench_run()
    {
        // 10 m benches at 45° run 10 m, so a 10 m berm leaves no face.
        var p = new BenchedSurfaceParameters { BenchHeight = 10, MeanSlopeDegrees = 45, BenchWidth = 10 };
        Assert.Throws<ArgumentException>(() => p.Validate());
    }

    [Fact]
    public void BlockTableImport_refuses_a_row_wider_than_the_header()
    {
        // The header has three columns and the row has four. Only the start of the message is
        // checked, so any detail after "ExtraColumns" is allowed.
        Assert.StartsWith("ExtraColumns", Assert.Throws<ArgumentException>(() =>
            BlockImportFile.FromRows("t.csv", [["x", "y", "z"], ["1", "2", "3", "4"]])).Message);
    }

    [Fact]
    public void VolumeBlockFiller_refuses_a_zero_block_size()
    {
        // Only SizeX is zero, so the rejection comes from that one size alone.
        var parameters = new VolumeBlockParameters { SizeX = 0, SizeY = 1, SizeZ = 1 };
        Assert.Equal("InvalidSize", Assert.Throws<ArgumentException>(() => VolumeBlockFiller.Generate([new Point3D(0, 0, 0)], [], parameters)).Message);
    }
}
