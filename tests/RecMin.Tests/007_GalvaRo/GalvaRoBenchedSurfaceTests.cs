using GalvaRo.Earthworks.BenchedSurface;
using GalvaRo.Lines;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoBenchedSurfaceTests
{
    static OrderedPolyline3D Pit() => new([new(0, 0, 0), new(100, 0, 0), new(100, 100, 0), new(0, 100, 0)], true);

    [Fact]
    public void BenchedSurface_climbs_two_benches_out_of_a_square_pit_floor()
    {
        var p = new BenchedSurfaceParameters
        {
            MeanSlopeDegrees = 45, BenchHeight = 10, BenchWidth = 5, BenchCount = 2,
            SegmentIntersection = SegmentIntersectionMode.Straight, Side = GenerationSide.Right
        };
        var result = BenchedSurfaceGenerator.Generate(Pit(), p);
        var final = result.FinalPolyline.Vertices;
        Assert.All(final, v => Assert.Equal(20, v.Z, 6));
        // Each bench moves 10 m out (45° mean slope over 10 m): 20 m on every side.
        Assert.Equal(-20, final.Min(v => v.X), 6);
        Assert.Equal(120, final.Max(v => v.Y), 6);
        Assert.NotEmpty(result.Triangles);
        Assert.Contains(result.Steps, s => s.Type == BenchedSurfaceStepType.GenerateBench);
    }

    [Fact]
    public void PolylineOffset_moves_a_closed_square_outwards_with_straight_corners()
    {
        var offset = PolylineOffsetEngine.Offset(Pit(), 5, GenerationSide.Right, 0);
        Assert.Equal(4, offset.Count);
        Assert.Equal(-5, offset.Vertices.Min(v => v.X), 6);
        Assert.Equal(105, offset.Vertices.Max(v => v.X), 6);
    }
}
