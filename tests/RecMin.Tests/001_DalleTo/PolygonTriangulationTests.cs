/*
 * Checks DalleTo's Polygon.Triangulate on small hand-built inputs: a ring with a hole, a point set
 * with and without a constraint, two crossing constraints, a crossing that lands next to an
 * existing vertex, and a cancelled token. Each test builds a Polygon from vertices and, where
 * needed, labelled segments, then triangulates it. The resulting Mesh is checked through signed
 * triangle areas, the edges its faces share and the segments it keeps.
 */
using DalleTo;

namespace RecMin.Tests;

public class PolygonTriangulationTests
{
    /// <summary>
    /// Adds the corners as vertices and joins each to the next with a segment, the last wrapping
    /// back to the first. The labels count up from 1 in corner order, so a square gives segments
    /// labelled 1 to 4.
    /// </summary>
    private static Vertex[] AddRing(Polygon polygon, params (double X, double Y)[] corners)
    {
        var ring = corners.Select(c => new Vertex(c.X, c.Y)).ToArray();
        for (int i = 0; i < ring.Length; i++)
        {
            polygon.Add(ring[i]);
            polygon.Add(new Segment(ring[i], ring[(i + 1) % ring.Length], i + 1));
        }
        return ring;
    }

    /// <summary>
    /// Half the CounterClockwise determinant is the face's signed area, positive when A, B, C run
    /// counterclockwise, which the tests require of every face; summing it over the faces gives the
    /// area covered.
    /// </summary>
    private static double Area(Mesh mesh, Face face) =>
        GeometryPredicates.CounterClockwise(mesh.Vertices[face.A], mesh.Vertices[face.B], mesh.Vertices[face.C]) / 2;

    /// <summary>
    /// An edge counts in either direction, between any two consecutive corners of a face, including
    /// the pair that wraps from corner 2 back to corner 0.
    /// </summary>
    private static bool HasEdge(Mesh mesh, Vertex a, Vertex b) =>
        mesh.Triangles.Any(f => Enumerable.Range(0, 3).Any(i => f.GetVertexID(i) == a.ID && f.GetVertexID((i + 1) % 3) == b.ID || f.GetVertexID(i) == b.ID && f.GetVertexID((i + 1) % 3) == a.ID));

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void SquareWithSquareHoleKeepsOnlyTheRing(bool convexHull)
    {
        var polygon = new Polygon();
        AddRing(polygon, (0, 0), (10, 0), (10, 10), (0, 10));
        AddRing(polygon, (4, 4), (6, 4), (6, 6), (4, 6));
        polygon.Holes.Add(new DalleTo.Point(5, 5));

        // The test runs both with and without the convexHull flag, and the hole must be cut out
        // either way.
        var mesh = polygon.Triangulate(convexHull, CancellationToken.None);

        Assert.All(mesh.Triangles, f => Assert.True(Area(mesh, f) > 0));
        // The outer square's 100 minus the 2 by 2 hole's 4 leaves 96, so no triangle may cover the
        // hole.
        Assert.Equal(96, mesh.Triangles.Sum(f => Area(mesh, f)), 9);
        // A triangle whose centroid lies strictly between 4 and 6 on both axes would sit inside
        // the hole that the seed point at (5, 5) marks.
        Assert.DoesNotContain(mesh.Triangles, f =>
        {
            double x = (mesh.Vertices[f.A].X + mesh.Vertices[f.B].X + mesh.Vertices[f.C].X) / 3;
            double y = (mesh.Vertices[f.A].Y + mesh.Vertices[f.B].Y + mesh.Vertices[f.C].Y) / 3;
            return x > 4 && x < 6 && y > 4 && y < 6;
        });
        // The outer ring's four segments and the hole's four survive; none are added or dropped.
        Assert.Equal(8, mesh.Segments.Count);
    }

    [Fact]
    public void ConstraintAcrossTheHullStaysAnEdge()
    {
        Polygon Build()
        {
            var polygon = new Polygon();
            foreach (var (x, y) in new[] { (0.0, 0.0), (10, 0), (10, 10), (0, 10), (4, 6), (6, 4), (2, 3), (8, 7) }) polygon.Add(new Vertex(x, y));
            return polygon;
        }
        var free = Build().Triangulate(true, CancellationToken.None);
        // With no constraint there is no edge from (0, 0) to (10, 10), so the edge found below can
        // only come from the segment.
        Assert.False(HasEdge(free, free.Vertices[0], free.Vertices[2]));

        var constrained = Build();
        constrained.Add(new Segment(constrained.Points[0], constrained.Points[2], 7));
        var mesh = constrained.Triangulate(true, CancellationToken.None);

        Assert.True(HasEdge(mesh, mesh.Vertices[0], mesh.Vertices[2]));
        var segment = Assert.Single(mesh.Segments);
        Assert.Equal(7, segment.Label);
        // All eight points lie in the 10 by 10 square, so the hull is that square and its
        // triangles cover 100.
        Assert.Equal(100, mesh.Triangles.Sum(f => Area(mesh, f)), 9);
    }

    [Fact]
    public void CrossingSegmentsAreSplitAtTheirCrossing()
    {
        var polygon = new Polygon();
        var corners = new[] { new Vertex(0, 0), new Vertex(10, 0), new Vertex(10, 10), new Vertex(0, 10) };
        foreach (var corner in corners) polygon.Add(corner);
        polygon.Add(new Segment(corners[0], corners[2], 1));
        polygon.Add(new Segment(corners[1], corners[3], 2));

        var mesh = polygon.Triangulate(true, CancellationToken.None);

        // The two diagonals cross at (5, 5), which becomes a fifth vertex after the four corners,
        // at index 4.
        Assert.Equal(5, mesh.Vertices.Count);
        var crossing = mesh.Vertices[4];
        Assert.Equal((5.0, 5.0), (crossing.X, crossing.Y));
        // Each diagonal is cut at the crossing into two pieces, giving four segments that all end
        // there.
        Assert.Equal(4, mesh.Segments.Count);
        Assert.All(mesh.Segments, s => Assert.Contains(crossing, new[] { s.GetVertex(0), s.GetVertex(1) }));
        // Each piece keeps the label of the segment it came from.
        Assert.All(mesh.Segments, s =>
        {
            var end = s.GetVertex(0) == crossing ? s.GetVertex(1) : s.GetVertex(0);
            Assert.Equal(end == corners[0] || end == corners[2] ? 1 : 2, s.Label);
        });
        // The square cut by both diagonals gives four triangles, each with the crossing vertex as
        // a corner.
        Assert.Equal(4, mesh.Triangles.Count);
        Assert.All(mesh.Triangles, f => Assert.Contains(4, new[] { f.A, f.B, f.C }));
    }

    [Fact]
    public void CrossingNextToAPointMergesIntoIt()
    {
        // The point is the crossing as doubles round it, just off both segments: the triangulator cannot
        // split there, so the segments are arranged with a tolerance and meet at the point.
        var polygon = new Polygon();
        var points = new[] { new Vertex(0, 0), new Vertex(5, 8), new Vertex(2, 1), new Vertex(7, 4), new Vertex(3, 10), new Vertex(4.7391304347826084, 7.3913043478260869) };
        foreach (var point in points) polygon.Add(point);
        polygon.Add(new Segment(points[1], points[2], 1));
        polygon.Add(new Segment(points[3], points[4], 2));
        // Both determinants are non-zero, so the sixth point is strictly off each segment, not on
        // it.
        Assert.NotEqual(0, GeometryPredicates.CounterClockwise(points[1], points[2], points[5]));
        Assert.NotEqual(0, GeometryPredicates.CounterClockwise(points[3], points[4], points[5]));

        var mesh = polygon.Triangulate(true, CancellationToken.None);

        // No new vertex is made: the crossing merges into the sixth point, and each segment is cut
        // there into two.
        Assert.Equal(6, mesh.Vertices.Count);
        Assert.Equal(4, mesh.Segments.Count);
        Assert.All(mesh.Segments, s => Assert.Contains(points[5], new[] { s.GetVertex(0), s.GetVertex(1) }));
        // Merging onto a point off both segments must still leave no flat or inverted triangle.
        Assert.All(mesh.Triangles, f => Assert.True(Area(mesh, f) > 0));
    }

    [Fact]
    public void CancelledTriangulationThrows()
    {
        var polygon = new Polygon();
        AddRing(polygon, (0, 0), (10, 0), (10, 10), (0, 10));
        using var source = new CancellationTokenSource();
        // The token is cancelled before the call, so Triangulate must throw rather than return a
        // mesh.
        source.Cancel();

        Assert.Throws<OperationCanceledException>(() => polygon.Triangulate(false, source.Token));
    }
}
