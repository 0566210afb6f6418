/*
 * Grows a closed bench boundary outward, one ore footprint at a time, until each footprint's
 * outside targets lie within it, and meshes the ground gained. Expand drives the loop: it checks
 * the access road, calls Extend to swap one stretch of the ring for a convex detour, then runs
 * Refine both ways so the old and new rings share vertices before AddPatches fills the gap.
 * Distances are measured in plan (X, Y). In planning mode, conflicts and unresolved footprints are
 * skipped or approximated instead of thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GarmeRen;
using DalleTo;

namespace GalvaRo.Earthworks.BenchedSurface;

internal static class LocalOreHullExpansion
{
    /// <summary>
    /// Each pass replaces line with the accepted candidate, so later footprints are tested against
    /// the grown ring and section order matters.
    /// </summary>
    internal static OrderedPolyline3D Expand(OrderedPolyline3D source, IReadOnlyList<Point3D[]> sections, BenchedSurfaceMeshBuilder mesh, CancellationToken token, bool planning = false, double roadProtection = 0)
    {
        var line = source; foreach (var footprint in sections)
        {
            token.ThrowIfCancellationRequested(); var targets = OreBlockEnvelope.OutsideTargets(line, [footprint], token);
            if (targets.Count == 0)
                continue;
            var road = line.AccessRoadSection;
            // A road segment whose interior passes through the footprint blocks expansion:
            // planning skips the footprint, otherwise a diagnostic lists the footprint edges and
            // the road segment.
            if (road != null && CrossesRoad(footprint, road))
            {
                if (!planning)
                    throw new BenchedSurfaceGeometryException(new BenchedSurfaceDiagnostic("Ore.RoadConflict", [.. Enumerable.Range(0, footprint.Length).Select(i => new LineSegment { StartPoint = footprint[i], EndPoint = footprint[(i + 1) % footprint.Length] }), new() { StartPoint = road.Inner, EndPoint = road.Outer }], false), null);
                continue;
            }
            OrderedPolyline3D candidate;
            // Only in planning mode, and only without a road, an unresolved footprint falls back
            // to the hull of ring plus footprint, reversed when the ring's signed area is
            // negative.
            try { candidate = Extend(line, footprint, targets, token, roadProtection); } catch (ArgumentException impossible) when (planning && impossible.Message == "Ore.Unresolved") { if (line.AccessRoadSection != null) continue; var hull = Hull([.. line.Vertices, .. footprint]); if (PolylineOffsetEngine.SignedArea(line) < 0) hull.Reverse(); candidate = new([.. hull], true); }
            // Each ring gains the other's vertices that lie on its edges, so AddPatches can match
            // shared points by exact equality.
            candidate = Refine(candidate, line, token); var deactivation = Refine(line, candidate, token); mesh.RefineBoundary(line, deactivation, 0, token); AddPatches(deactivation, candidate, mesh, token); line = candidate;
        }
        if (!planning && OreBlockEnvelope.OutsideTargets(line, sections, token).Count > 0)
            throw new ArgumentException("Ore.Unresolved");
        return line;
    }

    /// <summary>
    /// Finds the target projected farthest from the movable part of the ring, opens an arc-length
    /// window around it and replaces that arc with a convex detour. The window widens over 16
    /// rounds. The first candidate that keeps the ring's orientation, validates, contains every old
    /// vertex and leaves no target outside is returned.
    /// </summary>
    private static OrderedPolyline3D Extend(OrderedPolyline3D line, Point3D[] footprint, List<Point3D> targets, CancellationToken token, double roadProtection)
    {
        // Cumulative plan length at each vertex, with starts[Count] equal to the perimeter; a 10
        // by 20 rectangle gives 0, 10, 30, 40, 60.
        var starts = new double[line.Count + 1]; for (var i = 0; i < line.Count; i++) starts[i + 1] = starts[i] + Distance(line.Vertices[i], line.Vertices[(i + 1) % line.Count]); var perimeter = starts[^1];
        var sign = Math.Sign(PolylineOffsetEngine.SignedArea(line));
        var level = line.AccessRoadSection?.Inner.Z ?? line.Vertices[0].Z;
        // Maps any arc position into [0, perimeter); -5 on a perimeter of 60 gives 55.
        double Wrap(double s) => (s % perimeter + perimeter) % perimeter;
        // A segment is protected if either end is off level, or if it is the road segment in
        // either direction.
        bool protectedSegment(int i)
        { var a = line.Vertices[i]; var b = line.Vertices[(i + 1) % line.Count]; if (Math.Abs(a.Z - level) <= 1e-6 && Math.Abs(b.Z - level) <= 1e-6) { var road = line.AccessRoadSection; return road != null && ((a.Equals(road.Inner) && b.Equals(road.Outer)) || (a.Equals(road.Outer) && b.Equals(road.Inner))); } return true; }
        Point3D PointAt(double s)
        {
            // On an exact hit the vertex is returned; otherwise ~index - 1 is the segment holding
            // s, and Z is interpolated too.
            s = Wrap(s); var index = Array.BinarySearch(starts, s);
            if (index >= 0) return line.Vertices[index % line.Count];
            index = ~index - 1; var a = line.Vertices[index]; var b = line.Vertices[(index + 1) % line.Count]; var f = (s - starts[index]) / (starts[index + 1] - starts[index]);
            return new(a.X + f * (b.X - a.X), a.Y + f * (b.Y - a.Y), a.Z + f * (b.Z - a.Z));
        }
        // If every segment is protected, the distance stays infinite and the position stays 0.
        var projections = targets.Select(p => {
            var best = double.PositiveInfinity; double bestS = 0;
            for (var i = 0; i < line.Count; i++)
            {
                if (protectedSegment(i)) continue;
                var a = line.Vertices[i]; var b = line.Vertices[(i + 1) % line.Count]; var dx = b.X - a.X; var dy = b.Y - a.Y; var length = dx * dx + dy * dy;
                var t = Math.Clamp(((p.X - a.X) * dx + (p.Y - a.Y) * dy) / length, 0, 1);
                var distance = Math.Pow(p.X - a.X - t * dx, 2) + Math.Pow(p.Y - a.Y - t * dy, 2); if (distance < best) { best = distance; bestS = Wrap(starts[i] + t * Math.Sqrt(length)); }
            }
            return (S: bestS, Distance: best);
        }).ToArray();
        // Each protected segment caps the window: high stops at that segment's start ahead of
        // center, and low at its end behind center.
        var center = projections.MaxBy(v => v.Distance).S; var lowLimit = center - perimeter; var highLimit = center + perimeter;
        for (var i = 0; i < line.Count; i++)
            if (protectedSegment(i))
            {
                var before = Wrap(starts[i] - center); var after = Wrap(center - starts[i + 1]); highLimit = Math.Min(highLimit, center + before); lowLimit = Math.Max(lowLimit, center - after);
            }
        if (line.AccessRoadSection != null) { lowLimit += roadProtection; highLimit -= roadProtection; }
        // Folds each offset into [-perimeter/2, perimeter/2]; on a perimeter of 60, position 55
        // against center 5 gives -10.
        var offsets = projections.Select(v => { var d = v.S - center; if (d > perimeter / 2) d -= perimeter; if (d < -perimeter / 2) d += perimeter; return d; }).ToArray();
        var scale = Math.Max(footprint.Max(v => v.X) - footprint.Min(v => v.X), footprint.Max(v => v.Y) - footprint.Min(v => v.Y));
        // Each footprint vertex is ringed by 32 points at 1% of the footprint's larger extent, so
        // the hull keeps a small clearance.
        var extremes = new List<Point3D>(); foreach (var a in footprint) for (var i = 0; i < 32; i++)
            {
                var angle = 2 * Math.PI * i / 32; extremes.Add(new(a.X + scale * .01 * Math.Cos(angle), a.Y + scale * .01 * Math.Sin(angle), level));
            }
        for (var r = 0; r < 16; r++)
        {
            // With scale 100, the padding is 35 in round 0, 52.5 in round 1 and about 15,300 by
            // round 15.
            token.ThrowIfCancellationRequested(); var distance = scale * .35 * Math.Pow(1.5, r);
            var low = Math.Max(lowLimit, center + offsets.Min() - distance); var high = Math.Min(highLimit, center + offsets.Max() + distance);
            if (high - low < 1e-6) continue;
            // Without a road, a window covering 90% of the perimeter ends the search with
            // Ore.Unresolved.
            if (line.AccessRoadSection == null && high - low >= perimeter * .9)
                break;
            var start = PointAt(low); var end = PointAt(high);
            // Both window ends must lie at level, and no protected segment may start inside the
            // window or run across its low end.
            if (Math.Abs(start.Z - level) > 1e-6 || Math.Abs(end.Z - level) > 1e-6 || Enumerable.Range(0, line.Count).Any(i => { var s = Wrap(starts[i] - Wrap(low)); return protectedSegment(i) && (s < high - low - 1e-7 || s + starts[i + 1] - starts[i] > perimeter + 1e-7); }))
                continue;
            // These are the vertices strictly inside the window. Together with the window ends and
            // the clearance points, their hull forms the detour, which must keep both window ends
            // as corners.
            var trimmed = starts.Take(line.Count).Select(s => (S: low + Wrap(s - Wrap(low)), P: PointAt(s))).Where(v => v.S > low + 1e-7 && v.S < high - 1e-7).OrderBy(v => v.S).ToArray();
            var arcPoints = Hull(new[] { start }.Concat(trimmed.Select(v => v.P)).Append(end).Concat(extremes));
            var startIndex = arcPoints.IndexOf(start); var endIndex = arcPoints.IndexOf(end);
            if (startIndex < 0 || endIndex < 0) continue;
            // Vertices outside the window, ordered from high round to low; they are kept
            // unchanged.
            var chain = starts.Take(line.Count).Select(s => (S: Wrap(s - Wrap(high)), P: PointAt(s))).Where(v => v.S > 1e-7 && v.S < perimeter - (high - low) - 1e-7).OrderBy(v => v.S).Select(v => v.P).ToArray();
            foreach (var direction in new[] { 1, -1 })
            {
                // The two walk directions give the two arcs of the hull; the orientation check
                // rejects the arc that would reverse the ring.
                var boundary = new List<Point3D> { start }; for (var i = (startIndex + direction + arcPoints.Count) % arcPoints.Count; i != endIndex; i = (i + direction + arcPoints.Count) % arcPoints.Count) boundary.Add(arcPoints[i]); boundary.Add(end);
                var vertices = boundary.Concat(chain).ToList(); if (vertices.Count > 10000) throw new ArgumentException("Ore.Complexity");
                var candidate = new OrderedPolyline3D(vertices, true, line.AccessRoadSection); var road = line.AccessRoadSection; if (road != null && (!candidate.Vertices.Contains(road.Inner) || !candidate.Vertices.Contains(road.Outer))) continue;
                if (Math.Sign(PolylineOffsetEngine.SignedArea(candidate)) != sign) continue;
                try { PolylineOffsetEngine.Validate(candidate, 1e-6, token, line.AccessRoadSection != null, true); } catch (ArgumentException) { continue; }
                if (line.Vertices.Any(v => !OreBlockEnvelope.Contains(candidate, v)))
                    continue;
                if (OreBlockEnvelope.OutsideTargets(candidate, [footprint], token).Count > 0)
                    continue;
                // The rounded version is returned only if it validates; otherwise the sharp
                // candidate is returned.
                var outerCandidate = RoundShoulders(candidate, line, scale, sign);
                try { PolylineOffsetEngine.Validate(outerCandidate, 1e-6, token, line.AccessRoadSection != null, true); return outerCandidate; } catch (ArgumentException) { return candidate; }
            }
        }
        throw new ArgumentException("Ore.Unresolved");
    }
    /// <summary>
    /// Splits the road at its crossings with footprint edges and tests the midpoint of each piece
    /// longer than 1e-6. A midpoint counts only if it is inside the footprint and off every edge's
    /// line, so a road that touches the footprint or runs along an edge does not count.
    /// </summary>
    private static bool CrossesRoad(Point3D[] footprint, AccessRoadSection road)
    { var fractions = new List<double> { 0, 1 }; for (var i = 0; i < footprint.Length; i++) if (OreBlockEnvelope.Intersection(road.Inner, road.Outer, footprint[i], footprint[(i + 1) % footprint.Length], out var valid, out _)) fractions.Add(valid); fractions.Sort(); var polygon = new OrderedPolyline3D(footprint, true); for (var i = 1; i < fractions.Count; i++) { if ((fractions[i] - fractions[i - 1]) * Distance(road.Inner, road.Outer) < 1e-6) continue; var x = (fractions[i] + fractions[i - 1]) / 2; var point = new Point3D(road.Inner.X + x * (road.Outer.X - road.Inner.X), road.Inner.Y + x * (road.Outer.Y - road.Inner.Y), road.Inner.Z); if (OreBlockEnvelope.Contains(polygon, point) && !Enumerable.Range(0, footprint.Length).Any(j => { var a = footprint[j]; var b = footprint[(j + 1) % footprint.Length]; return Math.Abs(OreBlockEnvelope.Cross(a, b, point)) <= 1e-7 * Distance(a, b); })) return true; } return false; }
    /// <summary>
    /// Each new vertex that turns against the ring's area sign is replaced by a quadratic Bézier
    /// with control point p. The curve runs between points d back along each adjacent edge, where d
    /// is the smaller of 10% of scale and a quarter of the shorter edge.
    /// </summary>
    private static OrderedPolyline3D RoundShoulders(OrderedPolyline3D line, OrderedPolyline3D original, double scale, double sign)
    {
        var points = new List<Point3D>(); var originalVertices = original.Vertices.ToHashSet();
        for (var i = 0; i < line.Count; i++)
        {
            var previous = line.Vertices[(i + line.Count - 1) % line.Count]; var p = line.Vertices[i]; var next = line.Vertices[(i + 1) % line.Count];
            if (OreBlockEnvelope.Cross(previous, p, next) * sign >= -1e-9 || originalVertices.Contains(p)) points.Add(p); else
            {
                var d0 = Distance(previous, p); var d1 = Distance(p, next); var d = Math.Min(scale * .1, Math.Min(d0, d1) * .25);
                var a = new Point3D(p.X + (previous.X - p.X) * d / d0, p.Y + (previous.Y - p.Y) * d / d0, p.Z); var b = new Point3D(p.X + (next.X - p.X) * d / d1, p.Y + (next.Y - p.Y) * d / d1, p.Z);
                var angle = Math.Acos(Math.Clamp(((p.X - previous.X) * (next.X - p.X) + (p.Y - previous.Y) * (next.Y - p.Y)) / (d0 * d1), -1, 1));
                // One step per 6 degrees of turn, with at least 2; a 90 degree turn gives 15 steps
                // and 16 points.
                var steps = Math.Max(2, (int)Math.Ceiling(angle * 180 / Math.PI / 6));
                for (var j = 0; j <= steps; j++) { var t = j / (double)steps; var u = 1 - t; points.Add(new(a.X + 2 * u * t * (p.X - a.X) + t * t * (b.X - a.X), a.Y + 2 * u * t * (p.Y - a.Y) + t * t * (b.Y - a.Y), p.Z)); }
            }
        }
        return new(points, true, line.AccessRoadSection);
    }
    /// <summary>
    /// Monotone-chain hull on deduplicated points sorted by X then Y. Non-positive turns are
    /// popped, so collinear points drop. A single distinct point yields an empty list.
    /// </summary>
    private static List<Point3D> Hull(IEnumerable<Point3D> source)
    {
        var points = source.Distinct().OrderBy(v => v.X).ThenBy(v => v.Y).ToArray(); var hull = new List<Point3D>(); foreach (var p in points) { while (hull.Count >= 2 && OreBlockEnvelope.Cross(hull[^2], hull[^1], p) <= 0) hull.RemoveAt(hull.Count - 1); hull.Add(p); } var low = hull.Count; for (var i = points.Length - 2; i >= 0; i--) { while (hull.Count > low && OreBlockEnvelope.Cross(hull[^2], hull[^1], points[i]) <= 0) hull.RemoveAt(hull.Count - 1); hull.Add(points[i]); } hull.RemoveAt(hull.Count - 1); return hull;
    }
    /// <summary>
    /// On each source edge, inserts output vertices lying strictly between the edge's ends in plan,
    /// at the interpolated height, sorted along the edge.
    /// </summary>
    private static OrderedPolyline3D Refine(OrderedPolyline3D source, OrderedPolyline3D output, CancellationToken token)
    {
        var vertices = new List<Point3D>();
        for (var i = 0; i < source.Count; i++)
        {
            token.ThrowIfCancellationRequested(); var a = source.Vertices[i]; var b = source.Vertices[(i + 1) % source.Count]; vertices.Add(a);
            var dx = b.X - a.X; var dy = b.Y - a.Y; var l = dx * dx + dy * dy;
            var inserted = new List<(double Fraction, Point3D Point)>();
            foreach (var p in output.Vertices)
            {
                var f = ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / l;
                if (f <= 1e-9 || f >= 1 - 1e-9 || Math.Abs(p.Z - a.Z - f * (b.Z - a.Z)) > 1e-7 || Math.Pow(p.X - a.X - f * dx, 2) + Math.Pow(p.Y - a.Y - f * dy, 2) > 1e-14) continue;
                inserted.Add((f, p));
            }
            vertices.AddRange(inserted.DistinctBy(v => v.Point).OrderBy(v => v.Fraction).Select(v => v.Point));
        }
        return new(vertices, true, source.AccessRoadSection);
    }
    /// <summary>
    /// Shared vertices cut the rings into stretches, and each stretch that is not an edge of both
    /// rings gets a patch. The patch runs forward along input and then back along output. With
    /// fewer than two shared vertices, one nested patch spans the whole rings.
    /// </summary>
    private static void AddPatches(OrderedPolyline3D input, OrderedPolyline3D output, BenchedSurfaceMeshBuilder mesh, CancellationToken token)
    {
        var positions = output.Vertices.Select((p, i) => (p, i)).ToDictionary(v => v.p, v => v.i);
        var preserved = Enumerable.Range(0, input.Count).Where(i => positions.ContainsKey(input.Vertices[i])).ToArray();
        if (preserved.Length < 2) { mesh.AddNestedPlanarPatch(input, output, token); return; }
        for (var pair = 0; pair < preserved.Length; pair++)
        {
            token.ThrowIfCancellationRequested(); var a = preserved[pair]; var b = preserved[(pair + 1) % preserved.Length];
            var outerA = positions[input.Vertices[a]]; var outerB = positions[input.Vertices[b]];
            if ((a + 1) % input.Count == b && (outerA + 1) % output.Count == outerB) continue;
            var patch = new List<Point3D> { input.Vertices[a] };
            for (var i = (a + 1) % input.Count; i != b; i = (i + 1) % input.Count) patch.Add(input.Vertices[i]);
            patch.Add(input.Vertices[b]); for (var i = (outerB - 1 + output.Count) % output.Count; i != outerA; i = (i - 1 + output.Count) % output.Count) patch.Add(output.Vertices[i]);
            mesh.AddPlanarPatch(patch, token);
        }
    }
    /// <summary>
    /// Plan distance only; Z is ignored.
    /// </summary>
    private static double Distance(Point3D a, Point3D b) => Math.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y));
}
