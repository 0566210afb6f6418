/*
 * Checks the surface, line, triangle and block managers. Each stores the items of all its groups
 * in one shared list, and every group keeps a StartIndex and Count into it. Replacing one group's
 * items must move the ranges of the groups after it and stamp the right group index. Interleaved
 * items are read by scanning, and normalizing makes them contiguous again. Line groups must also
 * close and open as chains, and triangle groups must report closure, bounds and sun-shaded
 * colours.
 */
using GarmeRen;

namespace RecMin.Tests;

public class GarmeRenManagerTests
{
    /// <summary>
    /// Y and Z default to 0, so P(x) is a point on the X axis.
    /// </summary>
    static Point3D P(double x, double y = 0, double z = 0) => new(x, y, z);

    [Fact]
    public void SurfaceManagerReplaceShiftsTheGroupsThatFollow()
    {
        var manager = new SurfaceManager();
        int a = manager.AddGroup("a"), b = manager.AddGroup("b");
        manager.AddSegmentToGroup(a, new SurfaceSegment { StartPoint = P(0), EndPoint = P(1) });
        manager.AddSegmentToGroup(b, new SurfaceSegment { StartPoint = P(5), EndPoint = P(6) });

        // Group a grows from 1 segment to 3, so b's start must move from 1 to 3.
        manager.ReplaceSegmentsOfGroup(a, new[] { new SurfaceSegment { EndPoint = P(1) }, new SurfaceSegment { EndPoint = P(2) }, new SurfaceSegment { EndPoint = P(3) } });

        Assert.Equal((0, 3), (manager.Groups[a].StartIndex, manager.Groups[a].Count));
        Assert.Equal(3, manager.Groups[b].StartIndex);
        Assert.Equal(new[] { 5.0 }, manager.GetSegmentsOfGroup(b).Select(s => s.StartPoint.X));
        // The replaced segments carry group a's index.
        Assert.All(manager.GetSegmentsOfGroup(a), s => Assert.Equal(a, s.GroupIndex));
    }

    [Fact]
    public void SurfaceManagerRegroupsInterleavedSegments()
    {
        var manager = new SurfaceManager();
        int a = manager.AddGroup("a"), b = manager.AddGroup("b");
        manager.AddSegmentToGroup(a, new SurfaceSegment { Id = 1 });
        manager.AddSegmentToGroup(b, new SurfaceSegment { Id = 2 });
        manager.AddSegmentToGroup(a, new SurfaceSegment { Id = 3 });
        // a's range [0, 2) holds b's segment; reads fall back to a scan by group index.
        Assert.Equal(new[] { 1, 3 }, manager.GetSegmentsOfGroup(a).Select(s => s.Id));

        // Normalizing orders the segments by group (a's 1 and 3, then b's 2), so b's range becomes
        // start 2, count 1.
        manager.NormalizeSegmentGroups();
        Assert.Equal(new[] { 1, 3, 2 }, manager.Segments.Select(s => s.Id));
        Assert.Equal((2, 1), (manager.Groups[b].StartIndex, manager.Groups[b].Count));

        // The incoming GroupIndex 9 is overwritten with the key a. a shrinks to one segment, so b
        // moves up to start 1.
        manager.ReplaceSegmentGroups(new Dictionary<int, SurfaceSegment[]> { [a] = new[] { new SurfaceSegment { Id = 4, GroupIndex = 9 } } });
        Assert.Equal(new[] { (4, a), (2, b) }, manager.Segments.Select(s => (s.Id, s.GroupIndex)));
        Assert.Equal(1, manager.Groups[b].StartIndex);
    }

    [Fact]
    public void SurfaceManagerReplaceOfAnInterleavedGroupKeepsTheOtherGroup()
    {
        var manager = new SurfaceManager();
        int a = manager.AddGroup("a"), b = manager.AddGroup("b");
        manager.AddSegmentToGroup(a, new SurfaceSegment { Id = 1 });
        manager.AddSegmentToGroup(b, new SurfaceSegment { Id = 2 });
        manager.AddSegmentToGroup(a, new SurfaceSegment { Id = 3 });

        // Replacing a while b's segment sits inside a's range must remove only a's own segments.
        manager.ReplaceSegmentsOfGroup(a, new[] { new SurfaceSegment { Id = 4 } });

        Assert.Equal(new[] { 4 }, manager.GetSegmentsOfGroup(a).Select(s => s.Id));
        Assert.Equal(new[] { 2 }, manager.GetSegmentsOfGroup(b).Select(s => s.Id));
        Assert.Equal(2, manager.Segments.Count);
    }

    [Fact]
    public void LineManagerReplaceRebuildsContiguousGroups()
    {
        var manager = new LineManager();
        int a = manager.AddGroup("a"), b = manager.AddGroup("b");
        manager.AddSegmentToGroup(a, new LineSegment { StartPoint = P(0), EndPoint = P(1) });
        manager.AddSegmentToGroup(a, new LineSegment { StartPoint = P(1), EndPoint = P(2) });
        manager.AddSegmentToGroup(b, new LineSegment { StartPoint = P(9), EndPoint = P(8) });

        // The GroupIndex 5 on the new segment is replaced by a (0). The two old segments become
        // one, so b starts at 1.
        manager.ReplaceSegmentsOfGroup(a, new[] { new LineSegment { StartPoint = P(7), EndPoint = P(6), GroupIndex = 5 } });

        Assert.Equal((0, 1, 1, 1), (manager.Groups[a].StartIndex, manager.Groups[a].Count, manager.Groups[b].StartIndex, manager.Groups[b].Count));
        Assert.Equal(new[] { 0, 1 }, manager.Segments.Select(s => s.GroupIndex));
        Assert.Equal(9, manager.GetSegmentsOfGroup(b).Single().StartPoint.X);
    }

    [Fact]
    public void LineManagerClosesAndOpensAChain()
    {
        var manager = new LineManager();
        int g = manager.AddGroup("g");
        manager.AddSegmentToGroup(g, new LineSegment { StartPoint = P(0), EndPoint = P(1) });
        // Given end to start: it is reversed to continue the chain.
        manager.AddSegmentToGroup(g, new LineSegment { StartPoint = P(1, 1), EndPoint = P(1) });

        // Closing adds a third segment from the chain's last end (1, 1) back to its first start
        // (0, 0).
        Assert.True(manager.TryBuildSegmentsForClosedState(g, true, out var closed, out _));
        Assert.Equal(3, closed.Count);
        Assert.Equal((P(1, 1), P(0)), (closed[2].StartPoint, closed[2].EndPoint));

        manager.ReplaceSegmentsOfGroup(g, closed);
        // Once the closed chain is stored, opening it drops the closing segment again, leaving the
        // two original legs.
        Assert.True(manager.TryBuildSegmentsForClosedState(g, false, out var open, out _));
        Assert.Equal(2, open.Count);
    }

    [Fact]
    public void LineManagerRejectsBrokenChains()
    {
        var manager = new LineManager();
        int g = manager.AddGroup("g");
        // An empty group fails with NoSegments.
        Assert.False(manager.TryBuildSegmentsForClosedState(g, true, out _, out var error));
        Assert.Equal(LineGeometryValidationError.NoSegments, error);

        manager.AddSegmentToGroup(g, new LineSegment { StartPoint = P(0), EndPoint = P(1) });
        Assert.False(manager.TryBuildSegmentsForClosedState(g, true, out _, out error));
        // One segment has only two vertices, too few to close.
        Assert.Equal(LineGeometryValidationError.NotEnoughVertices, error);

        manager.AddSegmentToGroup(g, new LineSegment { StartPoint = P(5), EndPoint = P(6) });
        // The second segment starts at 5, not at 1. Building fails even when not closing, and the
        // result is empty rather than null.
        Assert.False(manager.TryBuildSegmentsForClosedState(g, false, out var result, out error));
        Assert.Equal(LineGeometryValidationError.Discontinuous, error);
        Assert.Empty(result);
    }

    [Fact]
    public void TriangleManagerKeepsRangesAndClosure()
    {
        var manager = new TriangleManager();
        int a = manager.AddGroup("tetra"), b = manager.AddGroup("b");
        // AddVertex returns each vertex's index; these four are the corners of a unit tetrahedron.
        int[] v = { manager.AddVertex(P(0)), manager.AddVertex(P(1)), manager.AddVertex(P(0, 1)), manager.AddVertex(P(0, 0, 1)) };
        manager.AddTriangleToGroup(a, v[0], v[2], v[1], -1);
        manager.AddTriangleToGroup(a, v[0], v[1], v[3], -1);
        manager.AddTriangleToGroup(b, v[0], v[1], v[2], -1);
        // Two faces cannot enclose a volume, and an open group is shown with back faces.
        Assert.False(manager.IsClosedVolume(manager.Groups[a]));
        Assert.True(manager.Groups[a].ShowBackFaces);

        // Group b's single triangle is replaced by two others; group a keeps its two.
        manager.ReplaceTrianglesOfGroup(b, new[] { new Triangle { V0 = 1, V1 = 2, V2 = 3 }, new Triangle { V0 = 0, V1 = 3, V2 = 2 } });
        Assert.Equal(2, manager.GetTrianglesOfGroup(b).Count());
        Assert.Equal(2, manager.GetTrianglesOfGroup(a).Count());

        // The four faces of b plus the first two of a: move them into one closed tetrahedron.
        manager.ReplaceTrianglesOfGroup(a, manager.GetTrianglesOfGroup(a).Concat(manager.GetTrianglesOfGroup(b)).ToList());
        Assert.Equal((0, 4, 4), (manager.Groups[a].StartIndex, manager.Groups[a].Count, manager.Groups[b].StartIndex));
        Assert.True(manager.IsClosedVolume(manager.Groups[a]));
        // Once closed, the group no longer shows back faces.
        Assert.False(manager.Groups[a].ShowBackFaces);
        // The group bounds are recomputed from the vertices, which span 0..1 in X and in Y.
        Assert.Equal((0.0, 1.0, 0.0, 1.0), (manager.Groups[a].MinX, manager.Groups[a].MaxX, manager.Groups[a].MinY, manager.Groups[a].MaxY));

        // Flipping every face of a closed group keeps it closed.
        manager.InvertGroupFaces(new[] { a });
        Assert.True(manager.IsClosedVolume(manager.Groups[a]));
    }

    [Fact]
    public void SunShadingDarkensFacesTurnedAway()
    {
        var manager = new TriangleManager();
        int g = manager.AddGroup("g");
        // For a, b, c, the cross product (b−a)×(c−a) = (0,0,1), so the first triangle faces up.
        // The second, wound a, c, b, faces down.
        int a = manager.AddVertex(P(0)), b = manager.AddVertex(P(1)), c = manager.AddVertex(P(0, 1));
        // The base colour is 0xC8 (200) on each channel.
        manager.AddTriangleToGroup(g, a, b, c, unchecked((int)0xFFC8C8C8));
        manager.AddTriangleToGroup(g, a, c, b, unchecked((int)0xFFC8C8C8));

        manager.UpdateRenderColorsFromSun(220, 50, 0.6, false);

        var up = System.Drawing.Color.FromArgb(manager.Triangles[0].RenderColorArgb);
        var down = System.Drawing.Color.FromArgb(manager.Triangles[1].RenderColorArgb);
        Assert.Equal(255, up.A);
        Assert.True(up.R > down.R);
        // The face turned away keeps only 0.6 of its base colour: 200 × 0.6 = 120 red.
        Assert.Equal((int)Math.Round(200 * 0.6), down.R);
    }

    [Fact]
    public void BlockManagerKeepsEachGroupsRange()
    {
        var manager = new BlockManager();
        int a = manager.AddGroup("a"), b = manager.AddGroup("b");
        manager.AddBlockToGroup(a, new BlockEntity { Idx = 1 });
        manager.AddBlockToGroup(a, new BlockEntity { Idx = 3 });
        // a's second block is inserted before b's, so b starts at 2.
        manager.AddBlockToGroup(b, new BlockEntity { Idx = 2 });

        Assert.Equal((2, 1), (manager.Groups[b].StartIndex, manager.Groups[b].Count));
        Assert.Equal(new[] { 1, 3 }, manager.GetBlocksOfGroup(a).Select(x => x.Idx));
        Assert.Equal(new[] { 2 }, manager.GetBlocksOfGroup(b).Select(x => x.Idx));
        // A group index that does not exist yields no blocks.
        Assert.Empty(manager.GetBlocksOfGroup(7));
    }
}
