/*
 * Checks that a point cloud and a set of break lines over a 10 x 10 square both triangulate to
 * cover its full plan area with every vertex kept on the source plane. It also checks that
 * re-meshing such a surface on a regular grid keeps that plane. PlanArea is the shared measure: it
 * sums each triangle's area projected onto XY, so elevation never changes the result.
 */
using RMFreeCore.Geometry.Triangulation;
using RMFreeCore.Models;

namespace RecMin.Tests;

public class TriangulationTests
{
    /// <summary>
    /// Each triangle adds half the absolute cross product of edges AB and AC in XY; for (0,0),
    /// (10,0), (10,10) that is (10 * 10 - 10 * 0) / 2 = 50.
    /// </summary>
    static double PlanArea(TriangulationResult tin) => tin.Triangles.Sum(t =>
    {
        TriPoint a = tin.Vertices[t.A], b = tin.Vertices[t.B], c = tin.Vertices[t.C];
        return Math.Abs((b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y)) / 2;
    });

    [Fact]
    public void PointCloudAndBreakLinesAreTriangulatedAndRemeshed()
    {
        // A plane z = x over a 10 x 10 square.
        var points = new List<TriPoint> { new(0, 0, 0), new(10, 0, 10), new(10, 10, 10), new(0, 10, 0), new(5, 5, 5) };
        TriangulationResult cloud = new PointCloudTriangulator().Triangulate(points, new TriangulationOptions { Mode = TriangulationMode.PointCloud });
        // Five points with four on the hull give 2 * 5 - 4 - 2 = 4 triangles, each 25 in plan,
        // which sums to 100.
        Assert.Equal(4, cloud.Triangles.Count);
        Assert.Equal(100, PlanArea(cloud), 6);

        var square = new List<TriSegment> { new(points[0], points[1]), new(points[1], points[2]), new(points[2], points[3]), new(points[3], points[0]), new(points[0], points[2]) };
        TriangulationResult surface = new PointCloudTriangulator().TriangulateSurface(square, new TriangulationOptions { Mode = TriangulationMode.SurfaceConstrained });
        Assert.Equal(100, PlanArea(surface), 6);
        // Every vertex must still satisfy z = x, so no point took an elevation from off the plane.
        Assert.All(surface.Vertices, v => Assert.Equal(v.X, v.Z, 6));

        // A 5-unit step over 10 x 10 gives a 3 x 3 grid of 9 nodes and 4 cells, split into 2
        // triangles each for 8.
        TriangulationResult grid = RegularMeshGenerator.Generate(surface, 5);
        Assert.Equal(9, grid.Vertices.Count);
        Assert.Equal(8, grid.Triangles.Count);
        Assert.All(grid.Vertices, v => Assert.Equal(v.X, v.Z, 6));
    }

    [Fact]
    public void RegularConstrainedRemeshKeepsNoZeroElevationSkirt()
    {
        // A plane z = x + 50 over a 10 x 10 square, re-meshed on a 2-unit grid as 015's regular constrained triangulation does.
        var p = new List<TriPoint> { new(0, 0, 50), new(10, 0, 60), new(10, 10, 60), new(0, 10, 50) };
        var square = Enumerable.Range(0, 4).Select(i => new TriSegment(p[i], p[(i + 1) % 4])).ToList();
        var triangulator = new PointCloudTriangulator();
        TriangulationResult tin = triangulator.TriangulateSurfaceConstrained(square, new TriangulationOptions { Mode = TriangulationMode.SurfaceConstrained });
        TriangulationResult regular = triangulator.TriangulateRegularConstrained(square, tin, 2);
        Assert.Equal(100, PlanArea(regular), 6);
        // Only vertices referenced by a triangle are checked, and each must lie on z = x + 50, so
        // no used vertex drops to elevation 0.
        Assert.All(regular.Triangles.SelectMany(t => new[] { t.A, t.B, t.C }), i => Assert.Equal(regular.Vertices[i].X + 50, regular.Vertices[i].Z, 6));
    }
}
