/*
 * Turns a drillhole's 3D polyline and a set of depth intervals into polyline pieces that follow
 * the same path. CreateWholeHole keeps the whole path. Create drops bad intervals and merges the
 * rest, sums segment lengths along Puntos3D, and cuts each merged interval out of the path by
 * linear interpolation inside segments. Invalid geometry yields an empty Paths list.
 */
namespace GarmeRen;

/// <summary>Immutable host projection of one or more visible assay intervals on a drillhole path.</summary>
public sealed class SondeoIntervalHighlight
{
    /// <summary>Represents one assay interval measured along a drillhole path.</summary>
    /// <param name="From">Start depth, in metres.</param>
    /// <param name="To">End depth, in metres.</param>
    public readonly record struct Interval(double From, double To);

    /// <summary>Gets the source hole.</summary>
    public Sondeo Hole { get; }

    /// <summary>Valid polyline segments covering the intervals. Empty when no exact segment can be projected.</summary>
    public IReadOnlyList<IReadOnlyList<Point3D>> Paths { get; }

    private SondeoIntervalHighlight(Sondeo hole, IReadOnlyList<IReadOnlyList<Point3D>> paths)
    {
        Hole = hole;
        Paths = paths;
    }

    /// <summary>Creates a highlight covering the whole hole path.</summary>
    public static SondeoIntervalHighlight CreateWholeHole(Sondeo hole)
    {
        static bool Valid(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);
        // Copies the path; a hole with no path points falls back to its collar point alone, giving
        // a one-point path.
        var points = hole.Puntos3D?.ToArray() ?? Array.Empty<Point3D>();
        if (points.Length == 0) points = new[]
        {
            new Point3D(hole.X0, hole.Y0, hole.Z0)
        };
        // One non-finite coordinate drops everything, so Paths holds either the full path or
        // nothing.
        return new SondeoIntervalHighlight(hole, points.All(Valid)
            ? new[] { points }
            : Array.Empty<IReadOnlyList<Point3D>>());
    }

    /// <summary>Projects valid intervals onto the same hole path used by the displayed geometry.</summary>
    public static SondeoIntervalHighlight Create(Sondeo hole, IEnumerable<Interval> intervals)
    {
        // Removes NaN, infinite, empty and reversed intervals such as (5,5) or (8,3), and sorts by
        // start so merging needs one pass.
        var ordered = intervals
            .Where(i => double.IsFinite(i.From) && double.IsFinite(i.To) && i.To > i.From)
            .OrderBy(i => i.From)
            .ToArray();
        if (ordered.Length == 0)
            return new SondeoIntervalHighlight(hole, Array.Empty<IReadOnlyList<Point3D>>());

        var merged = new List<Interval>();
        foreach (var interval in ordered)
        {
            // Overlapping or touching intervals join: (0,2), (1,3), (3,5) become (0,5).
            if (merged.Count > 0 && interval.From <= merged[^1].To)
                merged[^1] = merged[^1] with { To = Math.Max(merged[^1].To, interval.To) };
            else
                merged.Add(interval);
        }

        var points = hole.Puntos3D;
        var curves = new List<IReadOnlyList<Point3D>>();
        if (points == null || points.Count < 2)
            return new SondeoIntervalHighlight(hole, curves);

        // Use the exact cumulative distances produced by the same model geometry.
        var distances = new double[points.Count];
        for (var i = 1; i < points.Count; i++)
        {
            var dx = points[i].X - points[i - 1].X;
            var dy = points[i].Y - points[i - 1].Y;
            var dz = points[i].Z - points[i - 1].Z;
            var length = Math.Sqrt(dx * dx + dy * dy + dz * dz);
            // A NaN or overflowing segment length makes all later depths unusable, so no highlight
            // is projected.
            if (!double.IsFinite(length))
                return new SondeoIntervalHighlight(hole, curves);
            distances[i] = distances[i - 1] + length;
        }

        foreach (var interval in merged)
        {
            // Clips to the measured path; an interval wholly past its end gives end <= start and
            // is skipped.
            var start = Math.Max(0.0, interval.From);
            var end = Math.Min(distances[^1], interval.To);
            if (end <= start) continue;
            var clipped = new List<Point3D>();
            var i = Array.BinarySearch(distances, start);
            // BinarySearch gives an exact hit or the complement of the first larger distance;
            // either way i ends the first segment that may hold start, and it is kept at 1 or more
            // so i - 1 is valid.
            i = i >= 0 ? Math.Max(1, i) : Math.Max(1, ~i);
            var startBoundary = 0.0;
            var endBoundary = 1.0;
            // Reads i, startBoundary and endBoundary as captured variables, so it is only correct
            // after the loop has set them for the current segment.
            Point3D Interpolate(double depth)
            {
                var ratio = (depth - startBoundary) / (endBoundary - startBoundary);
                var p1 = points[i - 1];
                var p2 = points[i];
                return new Point3D(p1.X + (p2.X - p1.X) * ratio, p1.Y + (p2.Y - p1.Y) * ratio,
                    p1.Z + (p2.Z - p1.Z) * ratio);
            }
            while (i < points.Count && distances[i - 1] < end)
            {
                startBoundary = distances[i - 1];
                endBoundary = distances[i];
                // A zero-length segment would divide by zero in Interpolate, and a segment ending
                // at or before start adds nothing.
                if (endBoundary <= startBoundary || endBoundary <= start)
                {
                    i++;
                    continue;
                }
                // With distances 0, 10, 20 and interval (5,15), this adds the midpoint of the
                // first segment, then the second point, then the midpoint of the second segment.
                if (clipped.Count == 0) clipped.Add(Interpolate(Math.Max(start, startBoundary)));
                clipped.Add(Interpolate(Math.Min(end, endBoundary)));
                i++;
            }
            // A piece with fewer than two points has no segment, so it is dropped.
            if (clipped.Count >= 2) curves.Add(clipped.AsReadOnly());
        }

        return new SondeoIntervalHighlight(hole, curves.AsReadOnly());
    }
}
