/*
 * Checks contours, grid volume and the upper envelope on small square surfaces whose results
 * follow from their height functions. Plane builds those surfaces as separate triangles.
 * GalvaRoMeshTests then tests smoothing, remeshing and polyline cleanup on Grid, which builds the
 * same layout with shared vertex indices. The other test classes also use Grid.
 */
using GalvaRo.Lines;
using GalvaRo.Surfaces;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoSurfaceTests
{
    /// <summary>A square [0, size]² split in n × n cells of two triangles, heights from z(x, y).</summary>
    internal static ProjectionFace[] Plane(double size, int n, Func<double, double, double> z)
    {
        var faces = new List<ProjectionFace>();
        // Cell size. For example, size 10 and n 2 give 5 m cells and a 3 × 3 lattice of corner
        // points.
        double h = size / n;
        // Corner (i, j) sits at (i·h, j·h), and its height is read from z at that spot.
        Point3D P(int i, int j) => new(i * h, j * h, z(i * h, j * h));
        for (int i = 0; i < n; i++)
            for (int j = 0; j < n; j++)
            {
                // Each cell is split along its diagonal from (i, j) to (i + 1, j + 1). Both
                // triangles are wound counter-clockwise in plan.
                faces.Add(new ProjectionFace(P(i, j), P(i + 1, j), P(i + 1, j + 1)));
                faces.Add(new ProjectionFace(P(i, j), P(i + 1, j + 1), P(i, j + 1)));
            }
        return faces.ToArray();
    }

    [Fact]
    public void TriangleContours_of_a_ramp_are_straight_lines_at_each_level()
    {
        // Contour levels every 2.5 m on the ramp z = x. Level lines therefore run at constant x.
        var result = TriangleContours.Generate(Plane(10, 2, (x, y) => x), ContourPlane.XY, 2.5, 0);
        Assert.True(result.Segments.Count > 0);
        Assert.All(result.Segments, s =>
        {
            // A level line of z = x has a constant x, so each segment runs along y.
            Assert.Equal(s.StartPoint.X, s.EndPoint.X, 9);
            // The segment lies on the ramp, so its height equals its x.
            Assert.Equal(s.StartPoint.Z, s.StartPoint.X, 9);
            // IEEERemainder is zero only when Z is a multiple of 2.5, that is, exactly on a
            // contour level.
            Assert.Equal(0, Math.IEEERemainder(s.StartPoint.Z, 2.5), 9);
        });
        // Each inner level (2.5, 5, 7.5) crosses the whole 10 m width.
        foreach (double level in new[] { 2.5, 5, 7.5 })
            Assert.Equal(10, result.Segments.Where(s => Math.Abs(s.StartPoint.Z - level) < 1e-9)
                .Sum(s => Math.Abs(s.EndPoint.Y - s.StartPoint.Y)), 6);
    }

    [Fact]
    public void SurfaceGridVolume_between_two_flat_surfaces_is_area_times_height()
    {
        // The surfaces are flat at z 5 and z 2 over 10 m by 10 m, so 3 m times 100 m² gives 300
        // m³.
        var result = SurfaceGridVolume.Calculate(Plane(10, 2, (x, y) => 5), Plane(10, 2, (x, y) => 2), 1, 1);
        Assert.Equal(300, result.Volume, 6);
        // The first surface lies above the second everywhere, so all 100 m² count as positive
        // area.
        Assert.Equal(100, result.PositiveArea, 6);
    }

    [Fact]
    public void SurfaceEnvelope_upper_keeps_the_higher_surface_everywhere()
    {
        // The ramp z = x crosses the flat z = 5 surface along x = 5. West of that line the flat
        // surface is higher, and east of it the ramp is higher.
        var tilted = Plane(10, 2, (x, y) => x);
        var flat = Plane(10, 2, (x, y) => 5);
        var result = SurfaceEnvelope.Generate(tilted, flat, upper: true);
        Assert.NotEmpty(result.Triangles);
        // Every envelope vertex lies on max(x, 5), and the contact line runs along x = 5.
        Assert.All(result.Vertices, v => Assert.Equal(Math.Max(v.X, 5), v.Z, 6));
        Assert.NotEmpty(result.Contact);
        Assert.All(result.Contact, s => Assert.Equal(5, s.StartPoint.X, 6));
    }
}

/// <summary>
/// Builds indexed grids and uses them to test Taubin smoothing, isotropic remeshing and the cleanup
/// of surface polylines.
/// </summary>
public class GalvaRoMeshTests
{
    /// <summary>An n × n grid of a 10 m square with heights z(x, y), as shared vertices and triangles.</summary>
    internal static (TriVertex[] Vertices, Triangle[] Triangles) Grid(int n, Func<double, double, double> z)
    {
        // Cell size of the 10 m square. For example, n 4 gives 2.5 m cells and 5 × 5 vertices.
        double h = 10.0 / n;
        var vertices = new List<TriVertex>();
        // Vertices are stored row by row: j is the outer loop and i the inner one. This is the
        // order that V below relies on.
        for (int j = 0; j <= n; j++)
            for (int i = 0; i <= n; i++)
                vertices.Add(new TriVertex { Position = new Point3D(i * h, j * h, z(i * h, j * h)) });
        var triangles = new List<Triangle>();
        // Index of lattice point (i, j) in the row-major list. For example, with n 4, (2, 2) is
        // 2·5 + 2 = 12.
        int V(int i, int j) => j * (n + 1) + i;
        for (int j = 0; j < n; j++)
            for (int i = 0; i < n; i++)
            {
                // The same diagonal split and counter-clockwise winding as Plane.
                triangles.Add(new Triangle { V0 = V(i, j), V1 = V(i + 1, j), V2 = V(i + 1, j + 1) });
                triangles.Add(new Triangle { V0 = V(i, j), V1 = V(i + 1, j + 1), V2 = V(i, j + 1) });
            }
        return (vertices.ToArray(), triangles.ToArray());
    }

    [Fact]
    public void TaubinSmoother_flattens_a_spike_and_keeps_the_boundary()
    {
        // With n 4, the only vertex at (5, 5) is index 12, the centre of the grid. It is raised 4
        // m above an otherwise flat grid.
        var (vertices, triangles) = Grid(4, (x, y) => x == 5 && y == 5 ? 4 : 0);
        var result = TaubinMeshSmoother.Smooth(new TaubinMeshSmoother.Source(vertices, triangles, []), new TaubinMeshSmoother.Options(3));
        // The centre spike must come down from 4 m into the range of -1 to 2.
        Assert.InRange(result.Vertices[12].Position.Z, -1, 2);
        // Vertex 0 is the corner of the grid, on its boundary, so it must not move at all.
        Assert.Equal(vertices[0].Position, result.Vertices[0].Position);
        // Smoothing moves vertices without changing the triangle count.
        Assert.Equal(triangles.Length, result.Triangles.Length);
    }

    [Fact]
    public void IsotropicRemesher_refines_a_plane_towards_the_target_edge_length()
    {
        // Two 5 m cells on a side, flat at z 1. Their edges are longer than the first option value
        // of 2.
        var (vertices, triangles) = Grid(2, (x, y) => 1);
        var result = IsotropicRemesher.Remesh(vertices, triangles, new IsotropicRemesher.Options(2, 0.01));
        Assert.True(result.Triangles.Length > triangles.Length);
        // Refining a flat plane must keep every new vertex on it.
        Assert.All(result.Vertices, v => Assert.Equal(1, v.Position.Z, 9));
        // The 10 m square keeps its 100 m² area after remeshing.
        Assert.Equal(100, result.After.Area, 6);
        // No edge may exceed 4/3 of 2, plus a small rounding tolerance.
        Assert.InRange(result.After.MaxEdge, 0, 2 * 4.0 / 3 + 1e-9);
    }

    [Fact]
    public void SurfacePolylineCleanup_drops_collinear_vertices_and_duplicates()
    {
        // Three points run straight along x, and the fourth turns off along y at x = 2.
        var points = new[] { new Point3D(0, 0, 0), new Point3D(1, 0, 0), new Point3D(2, 0, 0), new Point3D(2, 1, 0) };
        var segments = Enumerable.Range(0, 3).Select(i => new SurfaceSegment { StartPoint = points[i], EndPoint = points[i + 1], Id = 7 }).ToList();
        // A repeat of the first segment with the same Id. This supplies the one duplicate counted
        // below.
        segments.Add(new SurfaceSegment { StartPoint = points[0], EndPoint = points[1], Id = 7 });
        var result = SurfacePolylineCleanup.Clean(segments, 0.001, 1);
        // Two segments remain: (0,0)–(2,0) with its collinear middle vertex merged away, and
        // (2,0)–(2,1).
        Assert.Equal(2, result.Segments.Length);
        Assert.Equal(1, result.Duplicates);
        // The merged segment may come back in either direction.
        Assert.Contains(result.Segments, s => s.StartPoint.Equals(points[0]) && s.EndPoint.Equals(points[2]) || s.StartPoint.Equals(points[2]) && s.EndPoint.Equals(points[0]));
    }
}
