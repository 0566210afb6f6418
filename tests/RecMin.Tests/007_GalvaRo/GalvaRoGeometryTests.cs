/*
 * Tests for closed-mesh volume and area, the outer outline of a grid of segments, and removing
 * blocks whose centre lies inside a solid. The Box helper builds triangulated axis-aligned boxes
 * and is also used by the block, cleanup and line tests.
 */
using GalvaRo.Blocks;
using GalvaRo.Lines;
using GalvaRo.Surfaces;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoGeometryTests
{
    /// <summary>The 12 outward faces of an axis-aligned box.</summary>
    internal static ProjectionFace[] Box(double x0, double y0, double z0, double x1, double y1, double z1)
    {
        // Bit 0 of the corner number picks x0 or x1, bit 1 picks y0 or y1, and bit 2 picks z0 or
        // z1. For example, corner 6 is (x0, y1, z1).
        Point3D P(int i) => new((i & 1) == 0 ? x0 : x1, (i & 2) == 0 ? y0 : y1, (i & 4) == 0 ? z0 : z1);
        int[][] quads = [[0, 2, 3, 1], [4, 5, 7, 6], [0, 1, 5, 4], [2, 6, 7, 3], [0, 4, 6, 2], [1, 3, 7, 5]];
        // Each quad is split along its q0–q2 diagonal into two triangles, which gives 12 faces.
        return quads.SelectMany(q => new[] { new ProjectionFace(P(q[0]), P(q[1]), P(q[2])), new ProjectionFace(P(q[0]), P(q[2]), P(q[3])) }).ToArray();
    }

    [Fact]
    public void ClosedTriangleVolume_of_a_box_is_its_volume()
    {
        var result = ClosedTriangleVolume.Calculate(Box(0, 0, 0, 2, 3, 4));
        Assert.Equal(24, result.Volume, 6);
        // The area is 2·(2·3 + 2·4 + 3·4) = 52.
        Assert.Equal(2 * (6 + 8 + 12), result.Area, 6);
    }

    [Fact]
    public void SurfaceBoundary_of_a_segment_grid_is_its_square_outline()
    {
        // Lines every 2.5 m in both directions cover the square from 0 to 10 at z 1, split into
        // unit pieces.
        var segments = new List<SurfaceSegment>();
        for (int i = 0; i <= 4; i++)
            for (int j = 0; j < 4; j++)
            {
                segments.Add(new SurfaceSegment { StartPoint = new(i * 2.5, j * 2.5, 1), EndPoint = new(i * 2.5, (j + 1) * 2.5, 1) });
                segments.Add(new SurfaceSegment { StartPoint = new(j * 2.5, i * 2.5, 1), EndPoint = new((j + 1) * 2.5, i * 2.5, 1) });
            }
        var rings = SurfaceBoundary.Envelope(segments.ToArray());
        var ring = Assert.Single(rings);
        Assert.Equal(0, ring.Min(p => p.X), 9);
        Assert.Equal(10, ring.Max(p => p.X), 9);
        Assert.Equal(0, ring.Min(p => p.Y), 9);
        Assert.Equal(10, ring.Max(p => p.Y), 9);
        double area = 0;
        // The shoelace sum has no wrap-around term, so the expected 100 m² depends on the ring
        // repeating its first point at the end.
        for (int i = 0; i + 1 < ring.Length; i++) area += ring[i].X * ring[i + 1].Y - ring[i + 1].X * ring[i].Y;
        Assert.Equal(100, Math.Abs(area) / 2, 6);
    }

    [Fact]
    public void BlockT3Filter_removes_the_blocks_whose_centre_is_inside_the_solid()
    {
        // The first centre is inside, the second is outside at x = 15, and the third is inside but
        // near the corner.
        var blocks = new[] { new Point3D(5, 5, 5), new Point3D(15, 5, 5), new Point3D(9.5, 0.5, 9.5) }
            .Select(c => new BlockEntity { Center = c, SizeX = 1, SizeY = 1, SizeZ = 1 }).ToArray();
        var result = BlockT3Filter.Calculate(blocks, Box(0, 0, 0, 10, 10, 10), deleteInside: true);
        Assert.Equal([true, false, true], result.Remove);
        Assert.Equal(2, result.Removed);
    }
}
