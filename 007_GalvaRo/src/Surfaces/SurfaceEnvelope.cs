/*
 * Computes the upper or lower envelope, seen along Z, of two triangle sets, plus the lines where
 * the two sets meet on that envelope. Generate drops faces with no XY footprint, orients the rest
 * counter-clockwise and indexes them in a bounding-box tree. For each face it then removes every
 * footprint region where another face lies beyond it, using the convex-polygon helpers Clip and
 * Intersect. The surviving convex pieces are fan-triangulated into welded vertices through
 * VertexMap, which writes into the result's vertex list. Contact segments collected between faces
 * of different sources are clipped against a second tree built over the output triangles, and are
 * kept only where they lie on the envelope.
 */
namespace GalvaRo.Surfaces;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using GalvaRo.Lines;
using GarmeRen;

public static class SurfaceEnvelope
{
    /// <summary>
    /// upper selects the envelope that keeps the highest Z at each XY point; otherwise the lowest
    /// is kept. Progress runs from 0 to 90 during face processing, from 90 to 99 during contact
    /// clipping, and ends at 100.
    /// </summary>
    public static SurfaceEnvelopeResult Generate(IReadOnlyList<ProjectionFace> first, IReadOnlyList<ProjectionFace> second, bool upper, CancellationToken cancellation = default, IProgress<EnvelopeProgress>? progress = null, bool omitVerticalFaces = false)
    {
        cancellation.ThrowIfCancellationRequested();
        if (first.Count == 0 || second.Count == 0)
        {
            throw new ArgumentException("EmptySource");
        }
        var all = first.Concat(second).SelectMany(f => new[] { f.A, f.B, f.C }).ToArray();
        if (all.Any(p => !double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z)))
        {
            throw new ArgumentException("InvalidGeometry");
        }
        var minimumX = all.Min(p => p.X);
        var minimumY = all.Min(p => p.Y);
        var zMinimum = all.Min(p => p.Z);
        // scale is the XY distance tolerance used throughout: the larger XY extent times 1e-10,
        // but never below 1e-8. For example, an extent of 1000 gives 1e-7, while an extent of 10
        // gives 1e-8.
        var scale = Math.Max(1e-8, Math.Max(all.Max(p => p.X) - minimumX, all.Max(p => p.Y) - minimumY) * 1e-10);
        var zTolerance = Math.Max(1e-8, (all.Max(p => p.Z) - zMinimum) * 1e-10);
        var faces = new List<Face>();
        var omittedVerticalFaces = 0;
        for (var source = 0; source < 2; source++)
        {
            var before = faces.Count;
            foreach (var projected in source == 0 ? first : second)
            {
                cancellation.ThrowIfCancellationRequested();
                var a = projected.A;
                var b = projected.B;
                var c = projected.C;
                var triangleArea2 = Cross(a, b, c);
                var maximumEdgeSquared = Math.Max(((b.X - a.X) * (b.X - a.X)) + ((b.Y - a.Y) * (b.Y - a.Y)), Math.Max((((c.X - a.X) * (c.X - a.X)) + ((c.Y - a.Y) * (c.Y - a.Y))), (((c.X - b.X) * (c.X - b.X)) + ((c.Y - b.Y) * (c.Y - b.Y)))));
                var maximumEdge = Math.Sqrt(maximumEdgeSquared);
                // Twice the footprint area divided by the longest edge is roughly the footprint's
                // height. At or below scale, the triangle is treated as having no footprint.
                if (Math.Abs(triangleArea2) <= scale * Math.Max(maximumEdge, scale))
                {
                    // plane2A and plane2B are the X and Y components of the 3D normal (b-a)×(c-a).
                    // If they are large, the triangle stands upright. If both are near zero, the
                    // triangle is collapsed in 3D as well and is skipped without being counted.
                    var plane2A = ((b.Y - a.Y) * (c.Z - a.Z)) - ((b.Z - a.Z) * (c.Y - a.Y));
                    var plane2B = ((b.Z - a.Z) * (c.X - a.X)) - ((b.X - a.X) * (c.Z - a.Z));
                    if (Math.Abs(plane2A) + Math.Abs(plane2B) > scale * zTolerance)
                    {
                        if (!omitVerticalFaces)
                        {
                            throw new ArgumentException("VerticalFaces");
                        }
                        omittedVerticalFaces++;
                    }
                    continue;
                }
                // Swapping b and c makes every stored face counter-clockwise. Intersect keeps the
                // left side of each edge, and Height divides by this area, so both rely on that
                // orientation.
                if (triangleArea2 < 0)
                {
                    (b, c) = (c, b);
                }
                faces.Add(new Face
                {
                    A = a,
                    B = b,
                    C = c,
                    Id = faces.Count,
                    Source = source,
                    MinX = Math.Min(a.X, Math.Min(b.X, c.X)),
                    MaxX = Math.Max(a.X, Math.Max(b.X, c.X)),
                    MinY = Math.Min(a.Y, Math.Min(b.Y, c.Y)),
                    MaxY = Math.Max(a.Y, Math.Max(b.Y, c.Y))
                });
            }
            // Each source must keep at least one face after the filtering above, or the call fails
            // with EmptySource.
            if (faces.Count == before)
            {
                throw new ArgumentException("EmptySource");
            }
        }
        var tree = Build(faces.ToArray(), cancellation);
        var result = new SurfaceEnvelopeResult { OmittedVerticalFaces = omittedVerticalFaces };
        // The map appends to result.Vertices, so every index it returns is an index into the
        // result's vertex list.
        var map = new VertexMap(result.Vertices, minimumX, minimumY, zMinimum, scale, zTolerance);
        var contact = new List<LineSegment>();
        var sw = Stopwatch.StartNew();
        foreach (var source in faces)
        {
            cancellation.ThrowIfCancellationRequested();
            var candidates = new List<Face>();
            Query(tree, source.MinX, source.MinY, source.MaxX, source.MaxY, scale, candidates);
            // visible starts as the whole triangle and shrinks as each dominating face's region is
            // subtracted. Every piece stays convex, because it is only ever cut by half-planes.
            var visible = new List<Piece> { new(new List<Point3D> { source.A, source.B, source.C }) };
            foreach (var other in candidates)
            {
                cancellation.ThrowIfCancellationRequested();
                if (other.Id == source.Id)
                {
                    continue;
                }
                double difference(Point3D p)
                {
                    // The value is positive where the other face lies beyond the source in the
                    // envelope direction, for example above it when upper is true.
                    return (upper ? 1 : -1) * (other.Height(p.X, p.Y) - source.Height(p.X, p.Y));
                }
                var overlap = Intersect([source.A, source.B, source.C], [other.A, other.B, other.C], scale);
                if (!HasArea(overlap, scale))
                {
                    continue;
                }
                // The Id comparison means a contact line is computed once per cross-source pair,
                // from the lower-Id face.
                if (other.Source != source.Source && other.Id > source.Id)
                {
                    AddContact(overlap, source, difference, zTolerance, scale, contact);
                }
                // When both faces lie in one plane within zTolerance, the lower-Id face keeps the
                // shared region and only the higher-Id face is cut by the whole other triangle.
                // Without this rule, the two faces would erase each other's overlap.
                var coplanar = new[] { other.A, other.B, other.C }.All(p => Math.Abs(difference(p)) <= zTolerance);
                if (coplanar && other.Id > source.Id)
                {
                    continue;
                }
                // For non-coplanar faces, the cutter is the part of the other triangle where it
                // dominates. Since it is a triangle clipped by one half-plane, it is convex and
                // counter-clockwise.
                var cutter = coplanar ? new List<Point3D> { other.A, other.B, other.C } : Clip([other.A, other.B, other.C], difference, zTolerance);
                if (!HasArea(cutter, scale))
                {
                    continue;
                }
                var cutterPiece = new Piece(cutter);
                var outside = new List<Piece>();
                var polygonIndex = 0;
                foreach (var piece in visible)
                {
                    if ((polygonIndex++ & 63) == 0)
                    {
                        cancellation.ThrowIfCancellationRequested();
                    }
                    // A cheap bounding-box test runs first. Pieces that do not overlap the cutter
                    // with real area are kept unchanged.
                    if (!piece.Overlaps(cutterPiece, scale) || !HasArea(Intersect(piece.Points, cutter, scale), scale))
                    {
                        outside.Add(piece);
                        continue;
                    }
                    var remaining = piece.Points;
                    // Each cutter edge splits off the part of remaining on its outer (right) side
                    // as a new visible piece, and continues with the inner part. Whatever is still
                    // left after the last edge lies inside the cutter and is dropped.
                    for (var i = 0; i < cutter.Count && remaining.Count >= 3; i++)
                    {
                        var a = cutter[i];
                        var b = cutter[(i + 1) % cutter.Count];
                        var length = Math.Sqrt(((b.X - a.X) * (b.X - a.X)) + ((b.Y - a.Y) * (b.Y - a.Y)));
                        if (length <= scale)
                        {
                            continue;
                        }
                        var containing = Clip(remaining, p => -(Cross(a, b, p) / length), scale);
                        if (HasArea(containing, scale))
                        {
                            outside.Add(new Piece(containing));
                            // More than 100000 pieces for one face aborts the whole call with
                            // TooComplex.
                            if (outside.Count > 100000)
                            {
                                throw new ArgumentException("TooComplex");
                            }
                        }
                        remaining = Clip(remaining, p => Cross(a, b, p) / length, scale);
                    }
                }
                visible = outside;
                _ = visible.Count;
            }
            foreach (var visiblePiece in visible)
            {
                var polygon = visiblePiece.Points;
                // A fan from the first point is valid because every piece is convex.
                for (var i = 1; i < polygon.Count - 1; i++)
                {
                    var A = polygon[0]; var B = polygon[i]; var C = polygon[i + 1];
                    // Fan triangles whose doubled area is at most scale² are slivers and are
                    // skipped.
                    if (Math.Abs(Cross(A, B, C)) <= scale * scale)
                    {
                        continue;
                    }
                    var a = map.Add(A); var b = map.Add(B); var c = map.Add(C);
                    // Welding can merge two corners of a tiny triangle into one vertex; such
                    // triangles are dropped.
                    if (a == b || b == c || c == a)
                    {
                        continue;
                    }
                    // Orientation is decided from the unwelded points, so stored triangles are
                    // counter-clockwise in the original coordinates.
                    result.Triangles.Add(Cross(A, B, C) > 0 ? new EnvelopeTriangle(a, b, c, source.Source) : new EnvelopeTriangle(a, c, b, source.Source));
                }
            }
            if (sw.ElapsedMilliseconds >= 100)
            {
                // Reports are throttled to about one per 100 ms. For example, face Id 49 of 100
                // faces reports 90*50/100 = 45.
                progress?.Report(new EnvelopeProgress(90 * (source.Id + 1) / faces.Count, 100));
                sw.Restart();
            }
        }
        if (result.Triangles.Count == 0)
        {
            throw new ArgumentException("EmptyResult");
        }
        // Welding may move vertices, so each output triangle is reoriented counter-clockwise again
        // before the Height and edge-side tests below use it. The Id here is the triangle's index.
        var finishedTree = Build(result.Triangles.Select((t, id) =>
        {
            var a = result.Vertices[t.A];
            var b = result.Vertices[t.B];
            var c = result.Vertices[t.C];
            if (Cross(a, b, c) < 0)
            {
                (b, c) = (c, b);
            }
            return new Face
            {
                A = a,
                B = b,
                C = c,
                Id = id,
                Source = t.Source,
                MinX = Math.Min(a.X, Math.Min(b.X, c.X)),
                MaxX = Math.Max(a.X, Math.Max(b.X, c.X)),
                MinY = Math.Min(a.Y, Math.Min(b.Y, c.Y)),
                MaxY = Math.Max(a.Y, Math.Max(b.Y, c.Y))
            };
        }).ToArray(), cancellation);
        // Keying on the ordered vertex pair stores a segment only once, whichever direction it was
        // found in.
        var duplicates = new HashSet<(int, int)>();
        var contactIndex = 0;
        foreach (var segment in contact)
        {
            cancellation.ThrowIfCancellationRequested();
            if (sw.ElapsedMilliseconds >= 100)
            {
                progress?.Report(new EnvelopeProgress(90 + 9 * contactIndex / Math.Max(1, contact.Count), 100));
                sw.Restart();
            }
            contactIndex++;
            var candidates = new List<Face>();
            var a = segment.StartPoint;
            var b = segment.EndPoint;
            Query(finishedTree, Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), scale, candidates);
            var intervals = new List<(double Start, double End)>();
            foreach (var face in candidates)
            {
                // inside and outside are the entry and exit parameters of the segment a→b within
                // one triangle (parametric clipping against each edge). A negative side value
                // means that endpoint lies right of the edge, which is outside. For example, with
                // edge (0,0)→(1,0), a=(0.5,-1) and b=(0.5,1), the side values are -1 and 1, so the
                // segment enters at t = -1/(-1-1) = 0.5.
                var inside = 0.0;
                var outside = 1.0;
                foreach (var edge in new[] { (face.A, face.B), (face.B, face.C), (face.C, face.A) })
                {
                    var startSide = Cross(edge.Item1, edge.Item2, a);
                    var endSide = Cross(edge.Item1, edge.Item2, b);
                    if (startSide < 0 && endSide < 0) { outside = -1; break; }
                    if (startSide < 0) inside = Math.Max(inside, startSide / (startSide - endSide));
                    if (endSide < 0) outside = Math.Min(outside, startSide / (startSide - endSide));
                }
                if (outside > inside)
                {
                    var start = Interpolate(a, b, inside);
                    var end = Interpolate(a, b, outside);
                    // The span is kept only if both ends match this envelope triangle's height.
                    // Parts of the contact hidden beneath another face are therefore discarded.
                    if (Math.Abs(face.Height(start.X, start.Y) - start.Z) <= zTolerance && Math.Abs(face.Height(end.X, end.Y) - end.Z) <= zTolerance) intervals.Add((inside, outside));
                }
            }
            intervals.Sort((x, y) => x.Start.CompareTo(y.Start));
            for (var i = 0; i < intervals.Count; i++)
            {
                var start = intervals[i].Start;
                var end = intervals[i].End;
                // Spans that overlap or touch within 1e-10 in the parameter are merged into one
                // run.
                while (i + 1 < intervals.Count && intervals[i + 1].Start <= end + 1e-10)
                {
                    end = Math.Max(end, intervals[++i].End);
                }
                var s = Interpolate(a, b, start);
                var e = Interpolate(a, b, end);
                // Endpoints go through the same weld map, so contact segments share vertex indices
                // with triangle corners they touch.
                var p = map.Add(s);
                var q = map.Add(e);
                if (p != q && duplicates.Add((Math.Min(p, q), Math.Max(p, q))))
                {
                    result.Contact.Add(new LineSegment { StartPoint = result.Vertices[p], EndPoint = result.Vertices[q] });
                }
            }
        }
        cancellation.ThrowIfCancellationRequested();
        progress?.Report(new EnvelopeProgress(100, 100));
        return result;
    }

    private sealed class Face
    {
        public Point3D A;
        public Point3D B;
        public Point3D C;
        public int Id;
        public int Source;
        public double MinX;
        public double MinY;
        public double MaxX;
        public double MaxY;

        /// <summary>
        /// The result is the Z of the face's plane at (x, y), using barycentric weights: alpha is
        /// the weight of B and beta the weight of C. For example, with A=(0,0,0), B=(1,0,1) and
        /// C=(0,1,2), point (0.5,0.5) gives alpha=beta=0.5 and height 1.5.
        /// </summary>
        public double Height(double x, double y)
        {
            var area = Cross(A, B, C);
            var alpha = ((x - A.X) * (C.Y - A.Y) - (y - A.Y) * (C.X - A.X)) / area;
            var beta = ((B.X - A.X) * (y - A.Y) - (B.Y - A.Y) * (x - A.X)) / area;
            return A.Z + alpha * (B.Z - A.Z) + beta * (C.Z - A.Z);
        }
    }

    /// <summary>
    /// The result is twice the signed XY area of a, b, c. It is positive when c lies left of a→b;
    /// for example, (0,0),(1,0),(0,1) gives 1.
    /// </summary>
    private static double Cross(Point3D a, Point3D b, Point3D c) => ((b.X - a.X) * (c.Y - a.Y)) - ((b.Y - a.Y) * (c.X - a.X));

    /// <summary>
    /// Sums a fan of signed cross products, which is the shoelace area. The sign follows the
    /// orientation, and fewer than three points give zero.
    /// </summary>
    private static double Area(List<Point3D> points)
    {
        if (points.Count < 3)
        {
            return 0;
        }
        var area = 0.0;
        for (var i = 1; i < points.Count - 1; i++)
        {
            area += Cross(points[0], points[i], points[i + 1]);
        }
        return area / 2;
    }

    private static bool HasArea(List<Point3D> points, double tolerance)
    {
        if (points.Count < 3)
        {
            return false;
        }
        var maximumEdgeSquared = 0.0;
        for (var i = 0; i < points.Count; i++)
        {
            var a = points[i];
            var b = points[(i + 1) % points.Count];
            maximumEdgeSquared = Math.Max(maximumEdgeSquared, ((b.X - a.X) * (b.X - a.X)) + ((b.Y - a.Y) * (b.Y - a.Y)));
        }
        // A polygon counts as having area only if its doubled area exceeds tolerance times its
        // longest edge, which means it is wider than about tolerance across. Short polygons use
        // tolerance itself in place of the edge length.
        return Math.Abs(Area(points)) * 2 > tolerance * Math.Max(tolerance, Math.Sqrt(maximumEdgeSquared));
    }

    private static Point3D Interpolate(Point3D a, Point3D b, double t) => new(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z));

    /// <summary>
    /// This is Sutherland–Hodgman clipping against one half-plane, keeping points where side is at
    /// least zero. Values within tolerance are snapped to zero, so near-boundary points are kept as
    /// boundary points. Crossing points are interpolated in Z as well, so they stay on the
    /// polygon's plane.
    /// </summary>
    private static List<Point3D> Clip(List<Point3D> points, Func<Point3D, double> side, double tolerance)
    {
        var result = new List<Point3D>();
        if (points.Count == 0)
        {
            return result;
        }
        var previous = points[^1];
        var previousValue = side(previous);
        if (Math.Abs(previousValue) <= tolerance)
        {
            previousValue = 0;
        }
        foreach (var current in points)
        {
            var currentValue = side(current);
            if (Math.Abs(currentValue) <= tolerance)
            {
                currentValue = 0;
            }
            if (previousValue >= 0 != currentValue >= 0)
            {
                result.Add(Interpolate(previous, current, Math.Clamp(previousValue / (previousValue - currentValue), 0, 1)));
            }
            if (currentValue >= 0)
            {
                result.Add(current);
            }
            previous = current;
            previousValue = currentValue;
        }
        return result;
    }

    private static List<Point3D> Intersect(List<Point3D> polygon, List<Point3D> footprint, double tolerance)
    {
        // Clips polygon to the left of each edge of footprint. The result is their overlap only
        // when footprint is convex and counter-clockwise. Dividing by length turns the side value
        // into a distance, so tolerance applies in XY units. Edges no longer than tolerance are
        // skipped.
        for (var i = 0; i < footprint.Count && polygon.Count > 0; i++)
        {
            var a = footprint[i];
            var b = footprint[(i + 1) % footprint.Count];
            var length = Math.Sqrt(((b.X - a.X) * (b.X - a.X)) + ((b.Y - a.Y) * (b.Y - a.Y)));
            if (length > tolerance)
            {
                polygon = Clip(polygon, p => Cross(a, b, p) / length, tolerance);
            }
        }
        return polygon;
    }

    private static void AddContact(List<Point3D> polygon, Face face, Func<Point3D, double> difference, double zTolerance, double xyTolerance, List<LineSegment> contact)
    {
        // A footprint where the two faces are coplanar everywhere has no single crossing line, so
        // no contact is recorded.
        if (polygon.All(p => Math.Abs(difference(p)) <= zTolerance))
        {
            return;
        }
        // The boundary collects polygon vertices lying on the crossing and the interpolated points
        // where the height difference changes sign along an edge.
        var boundary = new List<Point3D>();
        for (var i = 0; i < polygon.Count; i++)
        {
            var a = polygon[i];
            var b = polygon[(i + 1) % polygon.Count];
            var aDifference = difference(a);
            var bDifference = difference(b);
            if (Math.Abs(aDifference) <= zTolerance) boundary.Add(a);
            if (aDifference * bDifference < 0) boundary.Add(Interpolate(a, b, aDifference / (aDifference - bDifference)));
        }
        if (boundary.Count < 2) return;
        var maximum = 0.0;
        var start = default(Point3D);
        var end = default(Point3D);
        // The two boundary points farthest apart in XY become the segment ends. Their Z comes from
        // face's plane.
        foreach (var a in boundary)
        {
            foreach (var b in boundary)
            {
                var squared = ((a.X - b.X) * (a.X - b.X)) + ((a.Y - b.Y) * (a.Y - b.Y));
                if (squared > maximum)
                {
                    maximum = squared; start = new Point3D(a.X, a.Y, face.Height(a.X, a.Y)); end = new Point3D(b.X, b.Y, face.Height(b.X, b.Y));
                }
            }
        }
        // Segments no longer than xyTolerance are dropped.
        if (maximum > xyTolerance * xyTolerance) contact.Add(new LineSegment { StartPoint = start, EndPoint = end });
    }

    /// <summary>
    /// A tree node with the union box of its faces. Leaves hold up to 16 faces and no children;
    /// inner nodes have both children and no faces.
    /// </summary>
    private sealed class Node
    {
        public double MinX;
        public double MinY;
        public double MaxX;
        public double MaxY;
        public Face[] Faces = [];
        public Node? Left;
        public Node? Right;
    }

    /// <summary>
    /// A convex polygon whose bounding box is cached for the quick overlap test in the cutting
    /// loop. The points must be non-empty, since Min and Max throw on an empty sequence.
    /// </summary>
    private sealed class Piece
    {
        public readonly List<Point3D> Points;
        public readonly double MinX;
        public readonly double MaxX;
        public readonly double MinY;
        public readonly double MaxY;

        public Piece(List<Point3D> points)
        {
            Points = points;
            MinX = points.Min(p => p.X);
            MaxX = points.Max(p => p.X);
            MinY = points.Min(p => p.Y);
            MaxY = points.Max(p => p.Y);
        }

        public bool Overlaps(Piece other, double tolerance) => MinX <= other.MaxX + tolerance && MaxX >= other.MinX - tolerance && MinY <= other.MaxY + tolerance && MaxY >= other.MinY - tolerance;
    }

    /// <summary>
    /// Welds points into a shared vertex list using a hash grid. Cells are one tolerance wide on
    /// each axis, measured from the input minimum.
    /// </summary>
    private sealed class VertexMap
    {
        private List<Point3D> vertices;
        private double x;
        private double y;
        private double z;
        private double xyTolerance;
        private double zTolerance;
        private readonly Dictionary<(long X, long Y, long Z), List<int>> cells;

        public VertexMap(List<Point3D> vertices, double x, double y, double z, double xyTolerance, double zTolerance)
        {
            this.vertices = vertices;
            this.x = x;
            this.y = y;
            this.z = z;
            this.xyTolerance = xyTolerance;
            this.zTolerance = zTolerance;
            cells = [];
        }

        public int Add(Point3D p)
        {
            var cx = (long)Math.Floor((p.X - x) / xyTolerance);
            var cy = (long)Math.Floor((p.Y - y) / xyTolerance);
            var cz = (long)Math.Floor((p.Z - z) / zTolerance);
            // Because each cell is one tolerance wide, any stored point within tolerance on every
            // axis lies in one of these 27 cells. The first such point found is reused, so the
            // result depends on insertion order.
            for (var dx = -1; dx <= 1; dx++)
            {
                for (var dy = -1; dy <= 1; dy++)
                {
                    for (var dz = -1; dz <= 1; dz++)
                    {
                        if (!cells.TryGetValue((cx + dx, cy + dy, cz + dz), out var candidates))
                        {
                            continue;
                        }
                        foreach (var candidate in candidates)
                        {
                            var q = vertices[candidate];
                            if (Math.Abs(p.X - q.X) <= xyTolerance && Math.Abs(p.Y - q.Y) <= xyTolerance && Math.Abs(p.Z - q.Z) <= zTolerance)
                            {
                                return candidate;
                            }
                        }
                    }
                }
            }
            if (!cells.TryGetValue((cx, cy, cz), out var bucket))
            {
                cells.Add((cx, cy, cz), bucket = []);
            }
            var id = vertices.Count;
            vertices.Add(p);
            bucket.Add(id);
            return id;
        }
    }

    /// <summary>
    /// Requires at least one face, since Min throws on an empty array. Sorting the array passed in
    /// is harmless here, because callers pass fresh arrays.
    /// </summary>
    private static Node Build(Face[] faces, CancellationToken cancellation)
    {
        cancellation.ThrowIfCancellationRequested();
        var node = new Node
        {
            MinX = faces.Min(f => f.MinX),
            MaxX = faces.Max(f => f.MaxX),
            MinY = faces.Min(f => f.MinY),
            MaxY = faces.Max(f => f.MaxY)
        };
        if (faces.Length <= 16)
        {
            node.Faces = faces;
            return node;
        }
        // The split is along the longer axis of the node's box, sorted by each face's box centre
        // (min+max is twice the centre). The halves are taken at the median, and the slices are
        // copies.
        var useX = node.MaxX - node.MinX >= node.MaxY - node.MinY;
        Array.Sort(faces, (a, b) => ((useX ? a.MinX + a.MaxX : a.MinY + a.MaxY)).CompareTo(useX ? b.MinX + b.MaxX : b.MinY + b.MaxY));
        var middle = faces.Length / 2;
        node.Left = Build(faces[..middle], cancellation);
        node.Right = Build(faces[middle..], cancellation);
        return node;
    }

    /// <summary>
    /// Appends every face whose box overlaps the query box expanded by tolerance. Faces that only
    /// touch within tolerance are therefore included.
    /// </summary>
    private static void Query(Node node, double minX, double minY, double maxX, double maxY, double tolerance, List<Face> faces)
    {
        if (maxX < node.MinX - tolerance || minX > node.MaxX + tolerance || maxY < node.MinY - tolerance || minY > node.MaxY + tolerance)
        {
            return;
        }
        if (node.Left is not null && node.Right is not null)
        {
            Query(node.Left, minX, minY, maxX, maxY, tolerance, faces);
            Query(node.Right, minX, minY, maxX, maxY, tolerance, faces);
            return;
        }
        foreach (var face in node.Faces)
        {
            if (maxX >= face.MinX - tolerance && minX <= face.MaxX + tolerance && maxY >= face.MinY - tolerance && minY <= face.MaxY + tolerance)
            {
                faces.Add(face);
            }
        }
    }
}
