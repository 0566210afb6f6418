/*
 * Cuts a loft mesh down to the parts that lie inside the XY footprint of an upper surface and
 * beneath it, then recomputes closure, area and volume. The upper faces come from SurfaceEnvelope,
 * get XY bounding boxes and go into a median-split box tree. Each source triangle walks that tree.
 * For every overlapping patch, the triangle is clipped to the patch's footprint and to the
 * half-space under its plane, then fanned back into triangles whose vertices merge on a tolerance
 * grid.
 */
namespace GalvaRo.Lines;

using GalvaRo.Import;
using GalvaRo.Surfaces;
using GarmeRen;
using DalleTo;

public static class SectionLoftUpperLimit
{
    public static SectionLoftResult Apply(
        SectionLoftResult source,
        IReadOnlyList<ProjectionFace> upper,
        CancellationToken token = default)
    {
        _ = new UpperSurfaceLimit(upper, token);
        var envelope = SurfaceEnvelope.Generate(upper, upper, true, token);
        Patch[] faces = [.. envelope.Triangles.Select(t =>
            new ProjectionFace(envelope.Vertices[t.A], envelope.Vertices[t.B], envelope.Vertices[t.C]))
            .Select(f => new Patch(f,
                Math.Min(f.A.X, Math.Min(f.B.X, f.C.X)),
                Math.Min(f.A.Y, Math.Min(f.B.Y, f.C.Y)),
                Math.Max(f.A.X, Math.Max(f.B.X, f.C.X)),
                Math.Max(f.A.Y, Math.Max(f.B.Y, f.C.Y))))];
        var tree = BuildTree(faces, token);
        var clipped = new LinearGeometryResult
        {
            SurfaceColorArgb = source.Mesh.SurfaceColorArgb,
            TriangleColorArgb = source.Mesh.TriangleColorArgb
        };
        // Coordinates are measured from the first vertex to keep them small. Tolerance scales with
        // the largest per-axis distance from it and never drops below 1e-8: an extent of 1000
        // gives 1e-7, and an extent of 10 gives 1e-8.
        var origin = source.Mesh.Vertices[0];
        var extent = source.Mesh.Vertices.Max(p =>
            Math.Max(Math.Abs(p.X - origin.X), Math.Max(Math.Abs(p.Y - origin.Y), Math.Abs(p.Z - origin.Z))));
        var tolerance = Math.Max(1e-8, extent * 1e-10);
        var ids = new Dictionary<(long X, long Y, long Z), int>();
        // Holds sorted index triples, so a triangle produced again by another overlapping patch is
        // added only once, whatever its winding.
        var unique = new HashSet<(int A, int B, int C)>();

        // Points that round to the same tolerance-sized grid cell share the index of the first
        // such point. Points just either side of a cell boundary stay distinct.
        int Id(Point3D p)
        {
            var key = (
                (long)Math.Round((p.X - origin.X) / tolerance),
                (long)Math.Round((p.Y - origin.Y) / tolerance),
                (long)Math.Round((p.Z - origin.Z) / tolerance));
            if (ids.TryGetValue(key, out var id))
                return id;
            id = clipped.Vertices.Count;
            ids.Add(key, id);
            clipped.Vertices.Add(p);
            return id;
        }

        foreach (var triangle in source.Mesh.Triangles)
        {
            token.ThrowIfCancellationRequested();
            var points = new[] { source.Mesh.Vertices[triangle.V0], source.Mesh.Vertices[triangle.V1], source.Mesh.Vertices[triangle.V2] };
            var x0 = points.Min(p => p.X); var x1 = points.Max(p => p.X);
            var y0 = points.Min(p => p.Y); var y1 = points.Max(p => p.Y);

            void AddClip(List<Point3D> input)
            {
                if (input.Count < 3)
                    return;

                var p = input[0];
                // Fans the convex clipped polygon from its first vertex, keeping its order and so
                // the source winding. Slivers and triangles whose corners merge are skipped.
                for (var i = 1; i + 1 < input.Count; i++)
                {
                    var q = input[i];
                    var r = input[i + 1];
                    if (Area(p, q, r) <= tolerance * tolerance)
                        continue;

                    var a = Id(p);
                    var b = Id(q);
                    var c = Id(r);
                    if (a == b || b == c || c == a)
                        continue;
                    var values = new[] { a, b, c };
                    Array.Sort(values);
                    if (!unique.Add((values[0], values[1], values[2])))
                        continue;
                    clipped.Triangles.Add(new Triangle { V0 = a, V1 = b, V2 = c, GroupIndex = -1 });
                }
            }

            void Visit(Node n)
            {
                token.ThrowIfCancellationRequested();
                // Boxes are widened by tolerance so that geometry which only touches is not
                // pruned.
                if (x1 < n.MinX - tolerance || x0 > n.MaxX + tolerance ||
                    y1 < n.MinY - tolerance || y0 > n.MaxY + tolerance)
                {
                    return;
                }
                if (n.Left is not null)
                {
                    Visit(n.Left);
                    Visit(n.Right!);
                    return;
                }
                foreach (var candidate in n.Patches)
                {
                    if (x1 < candidate.MinX - tolerance || x0 > candidate.MaxX + tolerance ||
                        y1 < candidate.MinY - tolerance || y0 > candidate.MaxY + tolerance)
                    {
                        continue;
                    }

                    var f = candidate.Face;
                    // Multiplying by the sign of det makes the face interior the positive side of
                    // every edge, whatever the face winding.
                    var det = Cross(f.A, f.B, f.C);
                    var sign = Math.Sign(det);
                    // Gives the height of the face plane at p's XY position: Cramer's rule solves
                    // p − A = s(B − A) + t(C − A), then Z is interpolated with s and t.
                    double Upper(Point3D p) => f.A.Z +
                        ((p.X - f.A.X) * (f.C.Y - f.A.Y) - (p.Y - f.A.Y) * (f.C.X - f.A.X)) / det * (f.B.Z - f.A.Z) +
                        ((f.B.X - f.A.X) * (p.Y - f.A.Y) - (f.B.Y - f.A.Y) * (p.X - f.A.X)) / det * (f.C.Z - f.A.Z);

                    // Keep the vertical intersection of the two triangular prisms.
                    var polygon = points.ToList();
                    foreach (var (a, b) in new[] { (f.A, f.B), (f.B, f.C), (f.C, f.A) })
                    {
                        // Cross grows with edge length, so the tolerance is scaled by the edge's
                        // X+Y length.
                        polygon = Clip(polygon, p => sign * Cross(a, b, p), tolerance * Math.Max(1, Math.Abs(b.X - a.X) + Math.Abs(b.Y - a.Y)));
                    }
                    polygon = Clip(polygon, p => Upper(p) - p.Z, tolerance);
                    AddClip(polygon);
                }
            }

            Visit(tree);
        }

        if (clipped.Triangles.Count == 0)
            throw new ArgumentException("EmptyUpperResult");

        // Keyed by undirected edge. Count is the number of uses, and Net adds +1 for low-to-high
        // index order and −1 otherwise, so an edge used as 3→7 and as 7→3 ends at (2, 0).
        var directed = new Dictionary<(int, int), (int Count, int Net)>();
        double area = 0, signedVolume = 0;
        foreach (var triangle in clipped.Triangles)
        {
            token.ThrowIfCancellationRequested();
            var a = clipped.Vertices[triangle.V0];
            var b = clipped.Vertices[triangle.V1];
            var c = clipped.Vertices[triangle.V2];
            area += Area(a, b, c);
            var ax = a.X - origin.X; var ay = a.Y - origin.Y; var az = a.Z - origin.Z;
            var bx = b.X - origin.X; var by = b.Y - origin.Y; var bz = b.Z - origin.Z;
            var cx = c.X - origin.X; var cy = c.Y - origin.Y; var cz = c.Z - origin.Z;
            // Signed volume of the tetrahedron formed with the first vertex; summed over a closed
            // mesh, this gives the enclosed volume.
            signedVolume += (ax * (by * cz - bz * cy) + ay * (bz * cx - bx * cz) + az * (bx * cy - by * cx)) / 6.0;
            foreach (var (u, v) in new[] { (triangle.V0, triangle.V1), (triangle.V1, triangle.V2), (triangle.V2, triangle.V0) })
            {
                var key = (Math.Min(u, v), Math.Max(u, v));
                directed.TryGetValue(key, out var e);
                directed[key] = (e.Count + 1, e.Net + (u < v ? 1 : -1));
            }
        }
        // Closed requires every edge to be used exactly twice, in opposite directions. Only then
        // is volume reported, and edges used once count as boundary.
        var isClosed = directed.Values.All(e => e.Count == 2 && e.Net == 0);
        return source with
        {
            Mesh = clipped,
            IsClosed = isClosed,
            Volume = isClosed ? Math.Abs(signedVolume) : 0,
            Area = area,
            BoundaryEdges = directed.Values.Count(e => e.Count == 1)
        };
    }

    /// <summary>
    /// XY-only cross product, which is positive when p lies to the left of a→b.
    /// </summary>
    private static double Cross(Point3D a, Point3D b, Point3D p)
        => (b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X);

    private static double Area(Point3D a, Point3D b, Point3D c)
    {
        var nx = (b.Y - a.Y) * (c.Z - a.Z) - (b.Z - a.Z) * (c.Y - a.Y);
        var ny = (b.Z - a.Z) * (c.X - a.X) - (b.X - a.X) * (c.Z - a.Z);
        var nz = Cross(a, b, c);
        return Math.Sqrt(nx * nx + ny * ny + nz * nz) / 2.0;
    }

    /// <summary>
    /// Keeps points whose distance is at least −tolerance and inserts a crossing point on each edge
    /// that changes side. The distances are linear, so t = prev/(prev − cur) is exact: 2 and −2
    /// give the midpoint. The clamp keeps t in range when both distances have the same sign but
    /// fall either side of −tolerance.
    /// </summary>
    private static List<Point3D> Clip(List<Point3D> input, Func<Point3D, double> distance, double tolerance)
    {
        var result = new List<Point3D>();
        if (input.Count == 0)
            return result;
        var previous = input[^1];
        var previousDistance = distance(previous);
        foreach (var current in input)
        {
            var currentDistance = distance(current);
            var previousInside = previousDistance >= -tolerance;
            var currentInside = currentDistance >= -tolerance;
            if (previousInside != currentInside)
            {
                var t = Math.Clamp(previousDistance / (previousDistance - currentDistance), 0.0, 1.0);
                result.Add(new Point3D(
                    previous.X + t * (current.X - previous.X),
                    previous.Y + t * (current.Y - previous.Y),
                    previous.Z + t * (current.Z - previous.Z)));
            }
            if (currentInside)
                result.Add(current);
            previous = current;
            previousDistance = currentDistance;
        }
        return result;
    }

    private sealed record Patch(ProjectionFace Face, double MinX, double MinY, double MaxX, double MaxY);

    private sealed class Node
    {
        public double MinX, MinY, MaxX, MaxY;
        public Node? Left, Right;
        public Patch[] Patches = [];
    }

    /// <summary>
    /// Leaves hold at most 12 patches, and larger sets split in half at the median box centre along
    /// the longer side. An empty face list makes Min throw.
    /// </summary>
    private static Node BuildTree(Patch[] faces, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        var node = new Node
        {
            MinX = faces.Min(f => f.MinX), MinY = faces.Min(f => f.MinY),
            MaxX = faces.Max(f => f.MaxX), MaxY = faces.Max(f => f.MaxY)
        };
        if (faces.Length <= 12)
        {
            node.Patches = faces;
            return node;
        }
        var sortByX = node.MaxX - node.MinX >= node.MaxY - node.MinY;
        var sorted = faces.OrderBy(f => sortByX ? f.MinX / 2.0 + f.MaxX / 2.0 : f.MinY / 2.0 + f.MaxY / 2.0).ToArray();
        node.Left = BuildTree(sorted[..(sorted.Length / 2)], token);
        node.Right = BuildTree(sorted[(sorted.Length / 2)..], token);
        return node;
    }
}
