/*
 * Turns loose 3D line segments into closed loops, and each loop into a triangle mesh whose
 * boundary is exactly that loop. Extract drops non-finite, near-zero-length and repeated segments.
 * It then asks LineEditingAlgorithms.SplitContinuous for continuous chains and keeps only those
 * that return to their start. Triangulate projects a loop into a fitted plane frame and scales it.
 * It rejects projections that collapse or cross themselves, runs a constrained polygon
 * triangulation, and checks the mesh before returning faces indexed into the unrounded input
 * points.
 */
using GalvaRo.Boreholes;
using GarmeRen;
using DalleTo;

namespace GalvaRo.Lines;

/// <summary>Exact closed-contour to triangulation conversion.</summary>
public static class ClosedLineTriangulation
{
    /// <summary>Extracted closed contours and rejected topology counts.</summary>
    public sealed record Contours(Point3D[][] Closed, int OpenChains, int RedundantSegments, int InvalidSegments);

    /// <summary>One projection-unique constrained Cartesian triangulation.</summary>
    public sealed record Patch(
        Point3D[] Vertices,
        Face[] Faces,
        PentahedralPreparation.Frame Plane,
        double MaxDistance);

    private static bool Finite(Point3D p)
        => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);

    private static double Distance2(Point3D a, Point3D b)
        => (a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y) + (a.Z - b.Z) * (a.Z - b.Z);

    /// <summary>Extracts exact loops without rounding coordinates.</summary>
    public static Contours Extract(
        IEnumerable<LineSegment> source,
        double tolerance = 1e-6,
        CancellationToken token = default)
    {
        // The tolerance is squared and compared with squared distances, so it must be a positive
        // finite length.
        if (!double.IsFinite(tolerance) || tolerance <= 0)
            throw new ArgumentOutOfRangeException(nameof(tolerance));

        // Each accepted segment is stored in both directions, so a reversed copy of an earlier
        // segment counts as redundant. Matching uses exact point equality, not the tolerance.
        var seen = new HashSet<(Point3D, Point3D)>();
        var clean = new List<LineSegment>();
        int redundant = 0, invalid = 0;

        foreach (var s in source)
        {
            token.ThrowIfCancellationRequested();
            if (!Finite(s.StartPoint) || !Finite(s.EndPoint))
            {
                invalid++;
                continue;
            }

            // Segments no longer than the tolerance are dropped before they can become zero-length
            // chain links.
            if (Distance2(s.StartPoint, s.EndPoint) <= tolerance * tolerance ||
                seen.Contains((s.StartPoint, s.EndPoint)))
            {
                redundant++;
                continue;
            }

            seen.Add((s.StartPoint, s.EndPoint));
            seen.Add((s.EndPoint, s.StartPoint));
            clean.Add(s);
        }

        var closed = new List<Point3D[]>();
        int open = 0;

        foreach (var chain in LineEditingAlgorithms.SplitContinuous(clean, tolerance))
        {
            token.ThrowIfCancellationRequested();
            // A chain closes when its last end lies within tolerance of its first start. Only
            // start points are kept, so the loop has no repeated closing vertex. Chains of one or
            // two segments count as open.
            if (chain.Length >= 3 && Distance2(chain[0].StartPoint, chain[^1].EndPoint) <=
                tolerance * tolerance)
                closed.Add(chain.Select(s => s.StartPoint).ToArray());
            else
                open++;
        }

        return new(closed.ToArray(), open, redundant, invalid);
    }

    /// <summary>
    /// Triangulates a closed contour, preserving the boundary exactly. Every
    /// boundary edge must appear exactly once in the returned triangle list.
    /// </summary>
    public static Patch Triangulate(
        IReadOnlyList<Point3D> boundary,
        CancellationToken token = default)
    {
        token.ThrowIfCancellationRequested();
        var raw = boundary.ToArray();
        // A trailing copy of the first point is dropped only when at least three points remain. A
        // three-point list whose ends coincide is kept and later fails as a collapsed edge.
        if (raw.Length > 3 && raw[0].Equals(raw[^1]))
            raw = raw[..^1];
        if (raw.Length < 3 || raw.Any(p => !Finite(p)))
            throw new ArgumentException("InvalidGeometry");

        PentahedralPreparation.Frame plane;
        // A frame-fitting failure is reported with the same message as the other degenerate loops.
        try { plane = PentahedralPreparation.FitFrame(raw); }
        catch (ArgumentException) { throw new ArgumentException("DegenerateContour"); }

        var local = raw.Select(plane.Local).ToArray();
        double span = Math.Max(
            local.Max(p => p.X) - local.Min(p => p.X),
            local.Max(p => p.Y) - local.Min(p => p.Y));
        if (!double.IsFinite(span) || span <= 0)
            throw new ArgumentException("DegenerateContour");

        // Dividing by the larger in-plane extent makes the 1e-12 thresholds below relative to
        // contour size. For example, a loop spanning 50 by 20 units becomes 1 by 0.4.
        var points = local.Select(p => new Vertex(p.X / span, p.Y / span)).ToArray();
        // Each edge keeps its original index so that adjacency can still be recognised after
        // sorting by the edge's smaller X.
        var edges = Enumerable.Range(0, points.Length)
            .Select(i => (i, a: points[i], b: points[(i + 1) % points.Length]))
            .OrderBy(e => Math.Min(e.a.X, e.b.X))
            .ToArray();
        for (int i = 0; i < edges.Length; i++)
        {
            token.ThrowIfCancellationRequested();
            var e = edges[i];
            if (Math.Abs(e.a.X - e.b.X) + Math.Abs(e.a.Y - e.b.Y) <= 1e-12)
                throw new ArgumentException("CollapsedProjection");
            // Because edges are sorted by minimum X, the inner loop stops at the first edge that
            // starts right of this edge's maximum X. Pairs with disjoint Y ranges are then skipped
            // cheaply.
            for (int j = i + 1; j < edges.Length && Math.Min(edges[j].a.X, edges[j].b.X) <= Math.Max(e.a.X, e.b.X) + 1e-12; j++)
            {
                var o = edges[j];
                if (Math.Max(e.a.Y, e.b.Y) + 1e-12 < Math.Min(o.a.Y, o.b.Y) ||
                    Math.Max(o.a.Y, o.b.Y) + 1e-12 < Math.Min(e.a.Y, e.b.Y)) continue;
                // Neighbouring edges share an endpoint by construction, so they are left out of
                // the crossing test.
                if (e.i == o.i || (e.i + 1) % points.Length == o.i ||
                    (o.i + 1) % points.Length == e.i) continue;
                if (Intersects(e.a, e.b, o.a, o.b, 1e-12)) throw new ArgumentException("CrossedProjection");
            }
        }
        // Neighbours are never tested against each other, so a boundary that doubles back is
        // caught here. With p=(0,0), q=(1,0), r=(0.5,0) the turn is zero and the dot product is
        // 0.5, so the loop is rejected.
        for (int i = 0; i < points.Length; i++)
        {
            var p = points[(i + points.Length - 1) % points.Length];
            var q = points[i];
            var r = points[(i + 1) % points.Length];
            if (Math.Abs(GeometryPredicates.CounterClockwise(p, q, r)) <= 1e-12 &&
                (p.X - q.X) * (r.X - q.X) + (p.Y - q.Y) * (r.Y - q.Y) > 1e-12)
                throw new ArgumentException("CrossedProjection");
        }
        static bool Intersects(Vertex a, Vertex b, Vertex c, Vertex d, double eps)
        {
            bool On(Vertex p, Vertex q, Vertex r)
                => r.X >= Math.Min(p.X, q.X) - eps && r.X <= Math.Max(p.X, q.X) + eps &&
                   r.Y >= Math.Min(p.Y, q.Y) - eps && r.Y <= Math.Max(p.Y, q.Y) + eps;
            double d1 = GeometryPredicates.CounterClockwise(a, b, c);
            double d2 = GeometryPredicates.CounterClockwise(a, b, d);
            double d3 = GeometryPredicates.CounterClockwise(c, d, a);
            double d4 = GeometryPredicates.CounterClockwise(c, d, b);
            // Strictly opposite signs on both segments mean a proper crossing. Otherwise, a
            // near-zero turn with the point inside the other segment's bounding box counts as
            // touching.
            if (((d1 > eps && d2 < -eps) || (d1 < -eps && d2 > eps)) &&
                ((d3 > eps && d4 < -eps) || (d3 < -eps && d4 > eps))) return true;
            if (Math.Abs(d1) <= eps && On(a, b, c)) return true;
            if (Math.Abs(d2) <= eps && On(a, b, d)) return true;
            if (Math.Abs(d3) <= eps && On(c, d, a)) return true;
            return Math.Abs(d4) <= eps && On(c, d, b);
        }

        // This is the shoelace sum without halving. Its sign is the projected orientation, reused
        // later to choose face winding.
        double area = 0;
        for (int i = 0; i < points.Length; i++)
        {
            var a = points[i];
            var b = points[(i + 1) % points.Length];
            area += a.X * b.Y - b.X * a.Y;
        }
        if (Math.Abs(area) <= 1e-12) throw new ArgumentException("DegenerateContour");

        var polygon = new Polygon();
        foreach (var p in points)
            polygon.Add(p);
        for (int i = 0; i < points.Length; i++)
            polygon.Add(new Segment(points[i], points[(i + 1) % points.Length], 1));

        var mesh = polygon.Triangulate(false, token);
        // Triangulating n vertices without added points gives exactly n-2 triangles. The reference
        // check also requires the mesh to keep the input vertices in input order, so face indices
        // map directly onto raw.
        if (mesh.Vertices.Count != raw.Length ||
            mesh.Triangles.Count != raw.Length - 2 ||
            !mesh.Vertices.Select((v, i) => ReferenceEquals(v, points[i])).All(v => v))
            throw new ArgumentException("TriangulationFailed");

        var counts = new Dictionary<(int, int), int>();
        double covered = 0;
        foreach (var f in mesh.Triangles)
        {
            double signed = GeometryPredicates.CounterClockwise(points[f.A], points[f.B], points[f.C]);
            // Triangles must come back counter-clockwise in the scaled frame. Their signed sizes
            // are summed to check coverage against the shoelace total.
            if (signed <= 0) throw new ArgumentException("TriangulationFailed");
            covered += signed;
            foreach (var (a, b) in new[] { (f.A, f.B), (f.B, f.C), (f.C, f.A) })
            {
                var key = (Math.Min(a, b), Math.Max(a, b));
                counts[key] = counts.GetValueOrDefault(key) + 1;
            }
        }
        // The mesh is rejected if its coverage differs from the outline by more than a relative
        // 1e-8 (with an absolute floor of 1e-10). It is also rejected if any edge is shared by
        // more than two triangles, or if a boundary edge is not used exactly once.
        if (Math.Abs(covered - Math.Abs(area)) > Math.Max(1e-10, Math.Abs(area) * 1e-8) ||
            counts.Values.Any(c => c > 2) || Enumerable.Range(0, points.Length).Any(i =>
                counts.GetValueOrDefault((Math.Min(i, (i + 1) % points.Length),
                    Math.Max(i, (i + 1) % points.Length))) != 1))
            throw new ArgumentException("TriangulationFailed");

        // For a clockwise outline (negative area), B and C are swapped so faces wind the same way
        // as the input contour.
        var faces = mesh.Triangles
            .Select(f => area > 0 ? f : new Face(f.A, f.C, f.B)).ToArray();
        // Vertices are the original unscaled 3D points, and MaxDistance is the largest absolute
        // unscaled local Z.
        return new(raw, faces, plane, local.Max(p => Math.Abs(p.Z)));
    }
}
