/*
 * Simplifies 3D polylines by removing short or nearly straight vertices, and offsets polylines in
 * plan by distances that change from vertex to vertex according to the sectors of a slope rosette.
 * Split adds vertices where edges cross the rays from the rosette origin at sector starts, at the
 * edges of the blend band around each start, and optionally at sector centres. Distance gives a
 * bench width or a slope run for a point, blending linearly across that same band, which
 * BlendWidth sizes for both methods. Offset shifts each edge by the distances of its two end
 * vertices and joins neighbouring edges at corners, rounding some convex corners.
 * ResolveVanishingEdges then merges corners whose offset edge has reversed, and the result is
 * checked before it is returned.
 */
using GarmeRen;
using DalleTo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>Removal of vertices on short or nearly straight stretches of a polyline.</summary>
internal static class PolylineVertexCleaner
{
    /// <summary>
    /// Vertices are unlinked through the previous and next index arrays, and a queue keeps
    /// rechecking them. A vertex is removed when its shorter adjacent edge is within distance and
    /// the turn is at most angle degrees, or that edge is within shortEdgeDistance. Example:
    /// a=(0,0,0), point=(1,0,0), b=(2,0.1,0) gives squared lengths 1 and 1.01 and a turn of
    /// atan2(0.1, 1) ≈ 5.71°, so with distance 2 and angle 10 the point goes.
    /// </summary>
    internal static OrderedPolyline3D Clean(
        OrderedPolyline3D line,
        double distance,
        double angle,
        ISet<Point3D> protectedPoints,
        CancellationToken token,
        Func<Point3D, Point3D, bool>? collapse = null,
        double shortEdgeDistance = 0)
    {
        var vertices = line.Vertices;
        int n = line.Count;
        // Lines already at the floor of three vertices (closed) or two (open) come back as the
        // same instance, and the loop keeps to that same floor.
        if (n <= (line.IsClosed ? 3 : 2)) return line;
        // The links wrap even for open lines, but open endpoints are never processed, so the
        // wrapped links at the ends are never followed.
        int[] previous = [.. Enumerable.Range(0, n).Select(i => (i + n - 1) % n)];
        int[] next = [.. Enumerable.Range(0, n).Select(i => (i + 1) % n)];
        bool[] removed = new bool[n];
        var queue = new Queue<int>(Enumerable.Range(0, n));
        int active = n;
        while (queue.TryDequeue(out int i))
        {
            token.ThrowIfCancellationRequested();
            if (removed[i] || active <= (line.IsClosed ? 3 : 2) ||
                (!line.IsClosed && (i == 0 || i == n - 1))) continue;
            Point3D point = vertices[i];
            if (protectedPoints.Contains(point)) continue;
            if (line.AccessRoadSection is { } access &&
                (point.Equals(access.Inner) || point.Equals(access.Outer))) continue;
            Point3D a = vertices[previous[i]], b = vertices[next[i]];
            double ax = point.X - a.X, ay = point.Y - a.Y, az = point.Z - a.Z;
            double bx = b.X - point.X, by = b.Y - point.Y, bz = b.Z - point.Z;
            double a2 = ax * ax + ay * ay + az * az, b2 = bx * bx + by * by + bz * bz;
            // Squared lengths are compared so no square root is needed; only a vertex whose
            // shorter edge is within distance goes on.
            if (Math.Min(a2, b2) > distance * distance) continue;
            double dot = ax * bx + ay * by + az * bz;
            // A non-positive dot product means a turn of 90° or more, and such a vertex is kept
            // even when its edges fall under shortEdgeDistance.
            if (dot <= 0) continue;
            double cx = ay * bz - az * by, cy = az * bx - ax * bz, cz = ax * by - ay * bx;
            // Atan2 of the cross product's length and the dot product gives the unsigned angle
            // between the two edge directions, here below 90°.
            double turn = Math.Atan2(Math.Sqrt(cx * cx + cy * cy + cz * cz), dot) * 180 / Math.PI;
            if (turn > angle + 1e-10 && Math.Min(a2, b2) > shortEdgeDistance * shortEdgeDistance)
                continue;
            // The vertex is said to collapse onto its nearer neighbour; on equal lengths the next
            // vertex is chosen.
            Point3D target = a2 < b2 ? a : b;
            // When the callback refuses, the vertex stays, but it can be checked again if removing
            // a neighbour puts it back in the queue.
            if (collapse != null && !collapse(point, target)) continue;
            removed[i] = true;
            active--;
            next[previous[i]] = next[i];
            previous[next[i]] = previous[i];
            // Both neighbours now have a new edge, so they are queued again; open endpoints queued
            // here are skipped by the checks above.
            queue.Enqueue(previous[i]);
            queue.Enqueue(next[i]);
        }
        // If nothing was removed, the input instance is returned rather than a copy.
        if (active == n) return line;
        var retained = vertices.Where((_, i) => !removed[i]);
        return new OrderedPolyline3D(retained, line.IsClosed, line.AccessRoadSection);
    }
}

/// <summary>Offsetting of polylines with sector-dependent slope rosettes.</summary>
internal static class RosetteOffsetEngine
{
    private static double Hypot(double x, double y) => Math.Sqrt(x * x + y * y);

    /// <summary>
    /// Each edge is cut where it crosses an axis ray, so the vertices this adds can each take their
    /// own distance. Example: origin (0,0) and axis 90° give a ray pointing along +X, and the edge
    /// (5,-1)–(5,1) is cut at p=0.5, at (5,0).
    /// </summary>
    internal static OrderedPolyline3D Split(
        OrderedPolyline3D input,
        SlopeRosette rosette,
        CancellationToken token,
        bool includeSectorCentres = true)
    {
        // When all sectors share slope and bench width no distance can change, so a clone is
        // returned without cuts.
        if (rosette.Sectors.All(s => s.MeanSlopeDegrees == rosette.Sectors[0].MeanSlopeDegrees &&
            s.BenchWidth == rosette.Sectors[0].BenchWidth)) return input.Clone();
        double[] axes = rosette.Sectors.SelectMany((s, i) => new[]
        {
            s.StartAzimuth,
            (s.StartAzimuth - BlendWidth(rosette, i) + 360) % 360,
            (s.StartAzimuth + BlendWidth(rosette, i)) % 360,
        }.Concat(includeSectorCentres ? [(s.StartAzimuth + s.EndAzimuth) / 2] : [])).ToArray();
        var points = new List<Point3D>();
        for (int s = 0; s < input.EdgeCount; s++)
        {
            token.ThrowIfCancellationRequested();
            var a = input.Vertices[s];
            var b = input.Vertices[(s + 1) % input.Count];
            // The access road edge from its outer to its inner point is never cut; only its start
            // is emitted.
            if (input.AccessRoadSection is { } access && a.Equals(access.Outer) && b.Equals(access.Inner))
            {
                points.Add(a);
                continue;
            }

            double dx = b.X - a.X, dy = b.Y - a.Y;
            var ps = new List<double> { 0 };
            foreach (double axis in axes)
            {
                double angle = axis * Math.PI / 180;
                double sin = Math.Sin(angle), cos = Math.Cos(angle);
                // The cross product of the edge direction with the ray direction (sin, cos); near
                // zero the edge runs parallel to the ray and is skipped.
                double denom = dx * cos - dy * sin;
                if (Math.Abs(denom) < 1e-12) continue;
                double p = ((rosette.OriginX - a.X) * cos - (rosette.OriginY - a.Y) * sin) / denom;
                // Crossings within 1e-6 of either end vertex are dropped, so no near-duplicate
                // vertices appear.
                if (p * Hypot(dx, dy) <= 1e-6 || (1 - p) * Hypot(dx, dy) <= 1e-6) continue;
                double x = a.X + p * dx, y = a.Y + p * dy;
                // Only crossings on the ray side of the origin are kept, not on the opposite side
                // of the same line.
                if ((x - rosette.OriginX) * sin + (y - rosette.OriginY) * cos >= 0) ps.Add(p);
            }
            // Parameter 0 emits the edge start; rounding to nine decimals removes crossings shared
            // by several axes. The edge end comes from the next edge, or from the last vertex for
            // open lines.
            foreach (double p in ps.Order().DistinctBy(t => Math.Round(t, 9)))
                points.Add(new Point3D(a.X + p * dx, a.Y + p * dy, a.Z + p * (b.Z - a.Z)));
        }
        if (!input.IsClosed) points.Add(input.Vertices[^1]);
        return new OrderedPolyline3D(points, input.IsClosed, input.AccessRoadSection);
    }

    /// <summary>
    /// With bench set the sector's bench width is used; otherwise the plan run of a face of the
    /// given height at the sector's mean slope, less the bench width.
    /// </summary>
    internal static double Distance(SlopeRosette rosette, Point3D point,
        double height, bool bench)
    {
        double Value(SlopeRosetteSector s)
            => bench ? s.BenchWidth
                : height / Math.Tan(s.MeanSlopeDegrees * Math.PI / 180) - s.BenchWidth;
        // A point on the rosette origin has no azimuth, so it is refused.
        if (Hypot(point.X - rosette.OriginX, point.Y - rosette.OriginY) < 1e-6)
            throw new ArgumentException("Rosette.OriginOnLine");
        var sector = rosette.At(point);
        double azimuth = rosette.Azimuth(point);
        for (int i = 0; i < rosette.Sectors.Count; i++)
        {
            // Maps the angle from the sector start into -180 to 180. Example: azimuth 1 and start
            // 359 give (1 - 359 + 540) % 360 - 180 = 2.
            double delta = ((azimuth - rosette.Sectors[i].StartAzimuth + 540) % 360) - 180;
            double blend = BlendWidth(rosette, i);
            if (Math.Abs(delta) > blend) continue;
            double previous = Value(rosette.Sectors[
                (i + rosette.Sectors.Count - 1) % rosette.Sectors.Count]);
            double current = Value(rosette.Sectors[i]);
            // Linear blend from the previous sector's value at -blend to this sector's at +blend;
            // at delta 0 it is the mean of the two. The first sector whose band holds the azimuth
            // wins.
            return previous + (current - previous) * (delta + blend) / (2 * blend);
        }
        return Value(sector);
    }

    /// <summary>
    /// Half-width of the blend band: at most 2°, and at most half of the narrower span of this
    /// sector and the one before. Example: spans of 3° and 10° give 1.5°.
    /// </summary>
    private static double BlendWidth(SlopeRosette rosette, int index)
    {
        var current = rosette.Sectors[index];
        var previous = rosette.Sectors[(index + rosette.Sectors.Count - 1) % rosette.Sectors.Count];
        return Math.Min(2, Math.Min(current.EndAzimuth - current.StartAzimuth,
            previous.EndAzimuth - previous.StartAzimuth) / 2);
    }

    internal static PolylineOffsetEngine.OffsetResult Offset(
        OrderedPolyline3D input,
        double[] distances,
        GenerationSide side,
        double elevation,
        int? quality,
        CancellationToken token)
    {
        // Distances equal within 1e-10 go to the uniform offset instead.
        if (distances.All(d => Math.Abs(d - distances[0]) < 1e-10))
            return PolylineOffsetEngine.OffsetWithCorners(input, distances[0], side,
                elevation, 1e-6, token, quality);
        // Side sets the sign of the unit normal (-dy, dx), picking which side of each edge is
        // shifted.
        double s = side == GenerationSide.Left ? 1 : -1;
        var starts = new Point3D[input.EdgeCount];
        var ends = new Point3D[input.EdgeCount];
        for (int i = 0; i < input.EdgeCount; i++)
        {
            token.ThrowIfCancellationRequested();
            int next = (i + 1) % input.Count;
            var a = input.Vertices[i];
            var b = input.Vertices[next];
            double length = Hypot(b.X - a.X, b.Y - a.Y);
            double nx = -(b.Y - a.Y) / length * s, ny = (b.X - a.X) / length * s;
            // The edge start takes its own vertex's distance and the end takes the next vertex's,
            // so an offset edge need not run parallel to its input edge.
            starts[i] = new Point3D(a.X + nx * distances[i], a.Y + ny * distances[i], elevation);
            ends[i] = new Point3D(b.X + nx * distances[next], b.Y + ny * distances[next], elevation);
        }
        var points = new List<Point3D>();
        var corners = new (int Start, int Count)[input.Count];
        for (int i = 0; i < input.Count; i++)
        {
            token.ThrowIfCancellationRequested();
            // Each vertex records where its corner points start in the output and how many there
            // are.
            corners[i] = (points.Count, 1);
            if (!input.IsClosed && i == 0) { points.Add(starts[0]); continue; }
            if (!input.IsClosed && i == input.Count - 1) { points.Add(ends[^1]); continue; }
            int incoming = (i + input.EdgeCount - 1) % input.EdgeCount;
            var a = starts[incoming];
            var b = ends[incoming];
            var c = starts[i];
            var d = ends[i];
            double segmentDx = c.X - b.X, segmentDy = c.Y - b.Y;
            // When the two offset edges nearly meet, their midpoint is the corner.
            if (Hypot(segmentDx, segmentDy) <= 1e-6)
            {
                points.Add(new Point3D(b.X + (c.X - b.X) / 2, b.Y + (c.Y - b.Y) / 2, elevation));
                continue;
            }
            double dx = b.X - a.X;
            double dy = b.Y - a.Y;
            double fx = d.X - c.X;
            double fy = d.Y - c.Y;
            double denominator = dx * fy - dy * fx;
            // Nearly parallel offset edges have no usable intersection, so the midpoint of the gap
            // is taken.
            if (Math.Abs(denominator) < 1e-12 * Math.Max(1, Hypot(dx, dy) * Hypot(fx, fy)))
            {
                points.Add(new Point3D((b.X + c.X) / 2, (b.Y + c.Y) / 2, elevation));
                continue;
            }
            var inputCorner = input.Vertices[incoming];
            var middle = input.Vertices[i];
            var outgoing = input.Vertices[(i + 1) % input.Count];
            double inLength = middle.X - inputCorner.X;
            double inHeight = middle.Y - inputCorner.Y;
            double outLength = outgoing.X - middle.X;
            double outHeight = outgoing.Y - middle.Y;
            double turn = Math.Atan2(inLength * outHeight - inHeight * outLength,
                inLength * outLength + inHeight * outHeight);
            // The plan turn at the vertex decides the corner type. A turn away from the offset
            // side, with a positive distance and a turn beyond the quality's allowed angle, is
            // filled with arc points around the vertex.
            if (quality is int quality1 && turn * s < -1e-9 &&
                distances[i] > 1e-6 && Math.Abs(turn) * 180 / Math.PI >
                PolylineOffsetEngine.MaximumCurveAngleDegrees(quality1) + 1e-10)
            {
                // Example: a 90° turn with a 30° limit gives three steps of 30°, with points at
                // 15°, 45° and 75° from b.
                int splits = Math.Max(1, (int)Math.Ceiling(Math.Abs(turn) * 180 / Math.PI /
                    PolylineOffsetEngine.MaximumCurveAngleDegrees(quality1)));
                double angle0 = Math.Atan2(b.Y - middle.Y, b.X - middle.X);
                double step = turn / splits;
                points.Add(b);
                for (int point = 0; point < splits; point++)
                {
                    double angle = angle0 + step * (point + .5);
                    // Putting points at the half-steps at distance / cos(step/2) makes each chord
                    // between them tangent to the circle whose radius is the distance.
                    double distance = distances[i] / Math.Cos(step / 2);
                    points.Add(new Point3D(middle.X + distance * Math.Cos(angle),
                        middle.Y + distance * Math.Sin(angle), elevation));
                }
                points.Add(c);
                corners[i] = (corners[i].Start, points.Count - corners[i].Start);
                continue;
            }
            // Otherwise the corner is where the two offset edge lines cross, found as parameter t
            // along the incoming edge.
            double t = ((c.X - a.X) * fy - (c.Y - a.Y) * fx) / denominator;
            points.Add(new Point3D(a.X + t * dx, a.Y + t * dy, elevation));
        }
        (points, corners) = ResolveVanishingEdges(input, points, corners, starts, ends,
            elevation, token);
        var result = new OrderedPolyline3D(points, input.IsClosed);
        PolylineOffsetEngine.Validate(result, 1e-6, token);
        if (!input.IsClosed)
            PolylineOffsetEngine.ValidateOpenStrip(input, result, 1e-6, token);
        else
        {
            double area = PolylineOffsetEngine.SignedArea(input);
            double resultArea = PolylineOffsetEngine.SignedArea(result);
            // Opposite signs of input area and side mean the offset should enclose more area than
            // the input, and otherwise less. A change of sign, or a change of size the wrong way,
            // throws.
            bool innerWasInput = area * s < 0;
            if (Math.Sign(area) != Math.Sign(resultArea) || (innerWasInput
                ? Math.Abs(resultArea) <= Math.Abs(area)
                : Math.Abs(resultArea) >= Math.Abs(area)))
                throw BenchedSurfaceDiagnostic.Region(
                    "El desplazamiento de la roseta invierte o colapsa el contorno.", result);
            // Nesting is only checked when every distance is positive.
            if (distances.All(d => d > 1e-6))
                PolylineOffsetEngine.EnsureNested(innerWasInput ? input : result,
                    innerWasInput ? result : input, 1e-6, token);
        }
        return new PolylineOffsetEngine.OffsetResult(result, corners);
    }

    /// <summary>
    /// Each corner becomes a chain with its points, its source vertices and its incoming and
    /// outgoing edge indices, where -1 marks a missing edge at an open end.
    /// </summary>
    private static (List<Point3D> Points, (int Start, int Count)[] Corners)
        ResolveVanishingEdges(
        OrderedPolyline3D input,
        List<Point3D> points,
        (int Start, int Count)[] corners,
        Point3D[] starts,
        Point3D[] ends,
        double elevation,
        CancellationToken token)
    {
        var chains = corners.Select((c, i) => new Corner(
            points.GetRange(c.Start, c.Count), [i],
            input.IsClosed ? (i + input.EdgeCount - 1) % input.EdgeCount : i - 1,
            !input.IsClosed && i == input.Count - 1 ? -1 : i)).ToList();
        bool changed;
        do
        {
            token.ThrowIfCancellationRequested();
            changed = false;
            // Open lines skip the pair from the last corner back to the first.
            for (int c = 0; c < (input.IsClosed ? chains.Count : chains.Count - 1); c++)
            {
                int next = (c + 1) % chains.Count;
                var current = chains[c];
                var successor = chains[next];
                int outgoing = current.Outgoing;
                double dx = ends[outgoing].X - starts[outgoing].X;
                double dy = ends[outgoing].Y - starts[outgoing].Y;
                var a = current.Points[^1];
                var b = successor.Points[0];
                // The step from one corner to the next must move forward along their shared offset
                // edge. Example: edge direction (10,0) with a step from (5,0) to (4,0) gives -10,
                // so that edge has vanished.
                if ((b.X - a.X) * dx + (b.Y - a.Y) * dy > 1e-6 * Hypot(dx, dy)) continue;
                // A merge is only allowed between two single-point corners that both have outer
                // edges, while more than the minimum number of corners remain; anything else
                // throws.
                if (current.Incoming < 0 || successor.Outgoing < 0 ||
                    chains.Count <= (input.IsClosed ? 3 : 2) || current.Points.Count != 1 ||
                    successor.Points.Count != 1)
                    throw BenchedSurfaceDiagnostic.At(
                        "Un segmento de la roseta desaparece sin una unión local segura.", input,
                        [current.Incoming, current.Outgoing, successor.Outgoing]);
                var p = starts[current.Incoming];
                var q = starts[successor.Outgoing];
                double pdx = ends[current.Incoming].X - p.X;
                double pdy = ends[current.Incoming].Y - p.Y;
                double qdx = ends[successor.Outgoing].X - q.X;
                double qdy = ends[successor.Outgoing].Y - q.Y;
                double denominator = pdx * qdy - pdy * qdx;
                if (Math.Abs(denominator) <= 1e-12 * Hypot(pdx, pdy) * Hypot(qdx, qdy))
                    throw BenchedSurfaceDiagnostic.At(
                        "La roseta produce un colapso entre segmentos paralelos.", input,
                        [current.Incoming, successor.Outgoing]);
                // The merged corner is where the incoming edge of the first corner meets the
                // outgoing edge of the second, which drops the vanished edge.
                double t = ((q.X - p.X) * qdy - (q.Y - p.Y) * qdx) / denominator;
                var joined = new Point3D(p.X + t * pdx, p.Y + t * pdy, elevation);
                chains[c] = new Corner([joined], [.. current.Origins, .. successor.Origins],
                    current.Incoming, successor.Outgoing);
                chains.RemoveAt(next);
                changed = true;
                // The scan restarts after each merge, since the chain list and indices have
                // shifted, and repeats until a full pass merges nothing.
                break;
            }
        } while (changed);
        var merged = new List<Point3D>();
        var result = new (int, int)[input.Count];
        foreach (var chain in chains)
        {
            // Each source vertex points at the chain it ended in, so merged vertices share one
            // start and count.
            foreach (int origin in chain.Origins) result[origin] = (merged.Count, chain.Points.Count);
            merged.AddRange(chain.Points);
        }
        return (merged, result);
    }

    /// <summary>
    /// Points, source vertex indices and the edges entering and leaving a corner while vanishing
    /// edges are merged.
    /// </summary>
    private sealed record Corner(List<Point3D> Points, List<int> Origins, int Incoming, int Outgoing);
}
