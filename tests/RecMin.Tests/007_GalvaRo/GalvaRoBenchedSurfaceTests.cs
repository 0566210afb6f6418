/*
 * Checks pit benching from a closed floor polyline. Each bench climbs BenchHeight at the mean
 * slope, so the outline moves out by height / tan(slope), and the last bench gives the final
 * polyline. Further tests cover per-sector slopes from a rosette, a sloping start floor and access
 * roads at a fixed grade. A final test covers offsetting a polyline on one side.
 */
using GalvaRo.Earthworks.BenchedSurface;
using GalvaRo.Lines;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoBenchedSurfaceTests
{
    /// <summary>
    /// The vertices run counterclockwise seen from above, so the right-hand side of the path is
    /// outside the square.
    /// </summary>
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
        // Two benches of 10 m put the final outline at z 20.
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
        // Offsetting 5 m to the right moves each side outward, giving X from -5 to 105. The
        // straight-corner mode keeps four vertices.
        var offset = PolylineOffsetEngine.Offset(Pit(), 5, GenerationSide.Right, 0);
        Assert.Equal(4, offset.Count);
        Assert.Equal(-5, offset.Vertices.Min(v => v.X), 6);
        Assert.Equal(105, offset.Vertices.Max(v => v.X), 6);
    }
}

public class GalvaRoBenchedVariantTests
{
    /// <summary>
    /// The vertex heights come from their X coordinate, so the floor can slope from west to east.
    /// </summary>
    static OrderedPolyline3D Pit(Func<double, double> z) => new([new(0, 0, z(0)), new(100, 0, z(100)), new(100, 100, z(100)), new(0, 100, z(0))], true);

    [Fact]
    public void BenchedSurface_with_a_rosette_uses_each_sector_slope()
    {
        // Sector 0–180 covers the east half at 45°. Sector 180–360 covers the west half at atan(2)
        // ≈ 63.4°. The rosette centre is the pit centre (50, 50).
        var p = new BenchedSurfaceParameters
        {
            BenchHeight = 10, BenchWidth = 2, BenchCount = 1, SegmentIntersection = SegmentIntersectionMode.Straight,
            Rosette = new SlopeRosette
            {
                OriginX = 50, OriginY = 50,
                Sectors = [new SlopeRosetteSector { StartAzimuth = 0, EndAzimuth = 180, MeanSlopeDegrees = 45, BenchWidth = 2 },
                           new SlopeRosetteSector { StartAzimuth = 180, EndAzimuth = 360, MeanSlopeDegrees = Math.Atan(2) * 180 / Math.PI, BenchWidth = 2 }]
            }
        };
        var final = BenchedSurfaceGenerator.Generate(Pit(x => 0), p).FinalPolyline.Vertices;
        // East (45°) moves 10 m out, west (tan = 2) 5 m.
        Assert.Equal(110, final.Max(v => v.X), 6);
        Assert.Equal(-5, final.Min(v => v.X), 6);
        // One bench of 10 m gives z 10 everywhere.
        Assert.All(final, v => Assert.Equal(10, v.Z, 6));
    }

    [Fact]
    public void BenchedSurface_from_a_sloping_floor_climbs_to_a_level_one_bench_above_the_start_vertex()
    {
        var p = new BenchedSurfaceParameters { BenchHeight = 10, BenchWidth = 2, BenchCount = 1, SegmentIntersection = SegmentIntersectionMode.Straight };
        // The floor rises from z 0 on the west edge to z 10 on the east edge.
        var result = BenchedSurfaceGenerator.Generate(Pit(x => x / 10), p);
        Assert.NotEmpty(result.Triangles);
        Assert.All(result.FinalPolyline.Vertices, v => Assert.Equal(10, v.Z, 6));
        // The west side climbs the full 10 m at 45°; the east side starts at that level already.
        // The west side climbs the full 10 m at 45° (8 m face, 2 m berm); the east side starts
        // at that level and only adds its berm.
        Assert.Equal(-10, result.FinalPolyline.Vertices.Min(v => v.X), 6);
        Assert.Equal(102, result.FinalPolyline.Vertices.Max(v => v.X), 6);
    }

    [Fact]
    public void BenchedSurface_with_an_access_road_keeps_the_road_centerline()
    {
        // A 400 m square pit with two 10 m benches and an access road 10 m wide at 10 % grade.
        var p = new BenchedSurfaceParameters { BenchHeight = 10, BenchWidth = 8, BenchCount = 2, IncludeAccessRoad = true, AccessRoadWidth = 10, AccessRoadGradePercent = 10 };
        var result = BenchedSurfaceGenerator.Generate(new OrderedPolyline3D([new(0, 0, 0), new(400, 0, 0), new(400, 400, 0), new(0, 400, 0)], true), p);
        // One road centerline is produced per bench.
        Assert.Equal(2, result.AccessRoadCenterlines.Count);
        // Each bench's road climbs from its floor towards the next level.
        Assert.All(result.AccessRoadCenterlines, road => Assert.True(road.Vertices.Max(v => v.Z) > road.Vertices.Min(v => v.Z)));
        Assert.NotEmpty(result.Triangles);
    }

    [Fact]
    public void BenchedSurface_access_road_climbs_at_its_grade()
    {
        var p = new BenchedSurfaceParameters { BenchHeight = 10, BenchWidth = 8, BenchCount = 2, IncludeAccessRoad = true, AccessRoadWidth = 10, AccessRoadGradePercent = 10 };
        var result = BenchedSurfaceGenerator.Generate(new OrderedPolyline3D([new(0, 0, 0), new(400, 0, 0), new(400, 400, 0), new(0, 400, 0)], true), p);
        // Every step of a road centerline rises 10 m per 100 m of plan run.
        foreach (var road in result.AccessRoadCenterlines)
            for (int i = 1; i < road.Vertices.Count; i++)
            {
                Point3D a = road.Vertices[i - 1], b = road.Vertices[i];
                // Grade is rise over plan distance: 10 % means 0.1 on every step of every
                // centerline.
                Assert.Equal(0.1, (b.Z - a.Z) / Math.Sqrt((b.X - a.X) * (b.X - a.X) + (b.Y - a.Y) * (b.Y - a.Y)), 6);
            }
    }
}
