using GarmeRen;
using System.Linq;

namespace GalvaRo.Sections;

/// <summary>
/// Generates the wall profile of a straight vertical section. Every model triangle
/// crossing the cut is intersected with the cut plane; edges are collected by their
/// rounded station and depth, so an edge found in several triangles is produced only once.
/// Triangle facets lying in the cut plane are kept as coplanar support: profiles drawn
/// against such facets therefore survive while an edge that separates two coplanar facets
/// disappears.
/// </summary>
public static class SectionProfiles
{
    public static List<LineSegment> FromTriangles(SectionFrame frame,
        IEnumerable<Triangle> triangles, IReadOnlyList<TriVertex> vertices, CancellationToken cancellation = default)
    {
        var output = new Collector(frame);
        var points = new Point3D[3];
        var distance = new double[3];

        foreach (var triangle in triangles)
        {
            cancellation.ThrowIfCancellationRequested();
            // The unsigned cast also rejects negative indices; triangles that point outside the
            // vertex list are skipped.
            if ((uint)triangle.V0 >= (uint)vertices.Count
                || (uint)triangle.V1 >= (uint)vertices.Count
                || (uint)triangle.V2 >= (uint)vertices.Count)
                continue;

            points[0] = vertices[triangle.V0].Position;
            points[1] = vertices[triangle.V1].Position;
            points[2] = vertices[triangle.V2].Position;
            // Triangles with a non-finite vertex are skipped.
            if (!SectionFrame.Finite(points[0])
                || !SectionFrame.Finite(points[1])
                || !SectionFrame.Finite(points[2]))
                continue;

            // Up to three vertex contacts and three edge crossings can be recorded, so six slots
            // cover every case.
            var intersections = new Point3D[6];
            var contactCount = 0;
            var planarCount = 0;
            for (var i = 0; i < 3; i++)
            {
                var value = frame.SignedDistance(points[i]);
                // Vertices very near the cut are part of that cut.
                distance[i] = Math.Abs(value) <= 1e-7 ? 0 : value;
                if (distance[i] == 0)
                {
                    intersections[contactCount++] = points[i];
                    planarCount++;
                }
            }

            if (planarCount == 3)
            {
                // A triangular facet may extend beyond the stations of the section.
                // Clip it in plan against both ends of the section.
                var loop = new List<Point3D> { points[0], points[1], points[2] };
                // Each pass keeps the part of the loop with a non-negative distance from one end:
                // first station 0, then the station equal to the frame length. A crossing point is
                // inserted wherever an edge changes sign.
                for (var end = 0; end < 2; end++)
                {
                    var clipped = new List<Point3D>();
                    var reverse = end == 1;
                    for (var i = 0; i < loop.Count; i++)
                    {
                        var a = loop[i];
                        var b = loop[(i + 1) % loop.Count];
                        var da = reverse ? frame.Length - frame.Station(a) : frame.Station(a);
                        var db = reverse ? frame.Length - frame.Station(b) : frame.Station(b);
                        if (da >= 0) clipped.Add(a);
                        if ((da < 0 && db > 0) || (da > 0 && db < 0))
                            clipped.Add(SectionFrame.Crossing(a, b, da, db));
                    }
                    loop = clipped;
                }
                // Clipped facet edges go in as coplanar, so the odd-count rule in the collector
                // removes edges shared between adjacent flat facets.
                for (var i = 0; i < loop.Count; i++)
                    output.Add(loop[i], loop[(i + 1) % loop.Count], coplanar: true);
                continue;
            }

            for (var i = 0; i < 3; i++)
            {
                var j = (i + 1) % 3;
                if ((distance[i] < 0 && distance[j] > 0) || (distance[i] > 0 && distance[j] < 0))
                    intersections[contactCount++] = SectionFrame.Crossing(points[i], points[j], distance[i], distance[j]);
            }
            // A vertex-only contact is not a segment. Two contacts define the
            // intersection segment.
            if (contactCount >= 2)
                output.Add(intersections[0], intersections[1]);
        }

        return output.Result();
    }

    /// <summary>
    /// Intersects surface contour segments with the cut plane. A contour edge lying in the
    /// plane is retained as a profile edge.
    /// </summary>
    public static List<LineSegment> FromSurface(SectionFrame frame,
        IEnumerable<SurfaceSegment> segments, CancellationToken cancellation = default)
    {
        var output = new Collector(frame);
        // Crossing points are deduplicated by the same rounded key the collector uses, so a
        // contour vertex shared by two segments gives one point.
        var crossings = new Dictionary<Key, Point3D>();
        void Point(Point3D p)
        {
            p = frame.OnPlane(p);
            crossings.TryAdd(output.KeyOf(p), p);
        }
        foreach (var segment in segments)
        {
            cancellation.ThrowIfCancellationRequested();
            var a = segment.StartPoint;
            var b = segment.EndPoint;
            if (!SectionFrame.Finite(a) || !SectionFrame.Finite(b)) continue;
            var da = frame.SignedDistance(a);
            var db = frame.SignedDistance(b);
            var aCoplanar = Math.Abs(da) <= 1e-7;
            var bCoplanar = Math.Abs(db) <= 1e-7;
            // A contour segment lying in the plane is kept as an edge after axis clipping. Its
            // ends also join the polyline walk.
            if (aCoplanar && bCoplanar)
            {
                if (!frame.ClipAxis(ref a, ref b)) continue;
                output.Add(a, b);
                Point(a); Point(b);
                continue;
            }
            // A segment touching the plane at only one end gives a single point, never a crossing.
            if (aCoplanar) { Point(a); continue; }
            if (bCoplanar) { Point(b); continue; }
            if ((da < 0 && db > 0) || (da > 0 && db < 0))
                Point(SectionFrame.Crossing(a, b, da, db));
        }

        // A surface cross-section is a polyline, not a triangulated wall. Its
        // intersection points are walked by station, then by depth.
        var ordered = crossings.Values.OrderBy(frame.Station).ThenBy(frame.Depth).ToArray();
        // Consecutive points in station order are joined. With fewer than two points, no polyline
        // edges are added.
        for (var i = 1; i < ordered.Length; i++)
            output.Add(ordered[i - 1], ordered[i]);
        return output.Result();
    }

    private readonly record struct Key(long Station, long Depth);

    private sealed class Edge
    {
        public Point3D A, B;
        public bool Regular;
        public int Coplanar;
    }

    private sealed class Collector
    {
        private SectionFrame frame;
        private readonly Dictionary<(Key, Key), Edge> _edges;

        public Collector(SectionFrame frame)
        {
            this.frame = frame;
            _edges = new();
        }

        /// <summary>
        /// Keys quantize station and depth to steps of 1e-7, so endpoints found from different
        /// triangles that differ by less than about that amount map to the same key and merge.
        /// </summary>
        public Key KeyOf(Point3D point) =>
            new((long)Math.Round(frame.Station(point) / 1e-7),
                (long)Math.Round(frame.Depth(point) / 1e-7));

        public void Add(Point3D a, Point3D b, bool coplanar = false)
        {
            a = frame.OnPlane(a);
            b = frame.OnPlane(b);
            if (!frame.ClipAxis(ref a, ref b)) return;
            var ka = KeyOf(a);
            var kb = KeyOf(b);
            // An edge that collapses to a single key after rounding is dropped.
            if (ka == kb) return;
            // Endpoints are ordered by station, then depth, so the same edge met in either
            // direction lands on one dictionary entry.
            if (ka.Station > kb.Station || (ka.Station == kb.Station && ka.Depth > kb.Depth))
            {
                (ka, kb) = (kb, ka);
                (a, b) = (b, a);
            }
            if (!_edges.TryGetValue((ka, kb), out var edge))
                _edges.Add((ka, kb), edge = new Edge { A = a, B = b });
            if (coplanar) edge.Coplanar++;
            else edge.Regular = true;
        }

        /// <summary>
        /// An edge survives if any non-coplanar triangle produced it, or if an odd number of
        /// in-plane facets did. A seam shared by two coplanar facets is counted twice and dropped;
        /// the outline edge of a flat area is counted once and kept.
        /// </summary>
        public List<LineSegment> Result() => _edges.Values
            .Where(e => e.Regular || e.Coplanar % 2 == 1)
            .Select(e => new LineSegment { StartPoint = e.A, EndPoint = e.B, ViewStart = e.A, ViewEnd = e.B })
            .ToList();
    }
}
