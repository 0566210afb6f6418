/*
 * Builds a camera path from line segments and samples positions and look-at targets along it by
 * distance or by 0..1 progress. The constructor checks the segments, drops near-zero ones, and
 * requires them to chain into exactly one sequence. It then caches the vertices, their cumulative
 * distances, a unit direction for each segment and a turn half-width at each interior vertex.
 * Position interpolates linearly between vertices. Heading blends the directions of neighbouring
 * segments inside a window around each interior vertex, so the camera turns smoothly instead of
 * snapping.
 */
using GarmeRen;

namespace GalvaRo.Lines;

/// <summary>Camera path along a continuous open poly-line with smoothed turns.</summary>
public sealed class CameraLinePath {
    private readonly Point3D[] points;
    /// <summary>
    /// Cumulative arc length at each vertex, starting at 0. Segments under 1e-6 are dropped before
    /// this is built, so the values strictly increase, which the binary searches rely on.
    /// </summary>
    private readonly double[] distances;
    private readonly Point3D[] directions;
    /// <summary>
    /// Each window is 0.2 of the shorter neighbouring segment, and the end entries stay 0. Two
    /// windows on one segment cover at most 0.4 of its length, so they never overlap.
    /// </summary>
    private readonly double[] turnHalfWidths;
    public double Length => distances[^1];

    public CameraLinePath(IEnumerable<LineSegment> source) {
        LineSegment[] lines = source.ToArray();
        foreach (LineSegment line in lines)
            foreach (Point3D p in new[] { line.StartPoint, line.EndPoint })
                if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z)) throw new System.ArgumentException("InvalidPath");
        lines = lines.Where(line => Distance(line.StartPoint, line.EndPoint) > 1e-6).ToArray();
        if (lines.Length == 0) throw new System.ArgumentException("InvalidPath");
        // The 1e-6 tolerance matches the length filter above. The result must hold exactly one
        // ordered run of segments.
        var path = LineEditingAlgorithms.SplitContinuous(lines, 1e-6);
        if (path.Count != 1) throw new System.ArgumentException("DisconnectedPath");
        LineSegment[] order = path[0];
        // The vertices are the first start point followed by every segment's end point, so n
        // segments give n + 1 points.
        points = new[] { order[0].StartPoint }.Concat(order.Select(s => s.EndPoint)).ToArray();
        distances = new double[points.Length];
        for (int i = 1; i < points.Length; i++) distances[i] = distances[i - 1] + Distance(points[i - 1], points[i]);
        if (!double.IsFinite(Length) || Length <= 1e-6) throw new System.ArgumentException("InvalidPath");
        directions = new Point3D[points.Length - 1];
        turnHalfWidths = new double[points.Length];
        for (int i = 0; i < directions.Length; i++) {
            Point3D a = points[i], b = points[i + 1];
            double d = distances[i + 1] - distances[i];
            directions[i] = new Point3D((b.X - a.X) / d, (b.Y - a.Y) / d, (b.Z - a.Z) / d);
        }
        for (int i = 1; i < points.Length - 1; i++)
            turnHalfWidths[i] = 0.2 * System.Math.Min(distances[i] - distances[i - 1], distances[i + 1] - distances[i]);
    }

    public Point3D Position(double distance) {
        if (!double.IsFinite(distance)) throw new System.ArgumentOutOfRangeException(nameof(distance));
        distance = System.Math.Clamp(distance, 0, Length);
        int index = System.Array.BinarySearch(distances, distance);
        // An exact hit is a vertex. Otherwise ~index is the first larger entry, and it is at least
        // 1 because distances[0] is 0 and the clamp keeps distance at or above it.
        if (index >= 0) return points[index];
        index = ~index;
        double fraction = (distance - distances[index - 1]) / (distances[index] - distances[index - 1]);
        Point3D a = points[index - 1], b = points[index];
        return new Point3D(a.X + (b.X - a.X) * fraction, a.Y + (b.Y - a.Y) * fraction, a.Z + (b.Z - a.Z) * fraction);
    }

    public (Point3D Position, Point3D Target) Sample(double progress, bool reverse) {
        if (!double.IsFinite(progress)) throw new System.ArgumentOutOfRangeException(nameof(progress));
        double distance = System.Math.Clamp(progress, 0, 1) * Length;
        if (reverse) distance = Length - distance;
        Point3D position = Position(distance);
        Point3D heading = Heading(distance);
        // The look-ahead is 2% of the length but at least 1 unit: 100 gives 2 and 20 gives 1. It
        // is negated when reversed, so the target stays ahead in the direction of travel.
        double delta = System.Math.Max(1, Length * .02) * (reverse ? -1 : 1);
        Point3D look = new(position.X + heading.X * delta, position.Y + heading.Y * delta, position.Z + heading.Z * delta);
        return (position, look);
    }

    private Point3D Heading(double distance) {
        int index = System.Array.BinarySearch(distances, distance);
        // An exact hit on the last vertex would index one past the last segment, so the index is
        // clamped back into 0..directions.Length-1.
        int segment = System.Math.Clamp(index >= 0 ? index : ~index - 1, 0, directions.Length - 1);
        int turn = -1;
        if (segment > 0 && distance <= distances[segment] + turnHalfWidths[segment]) turn = segment;
        else if (segment + 1 < directions.Length && distance >= distances[segment + 1] - turnHalfWidths[segment + 1]) turn = segment + 1;
        if (turn < 0) return directions[segment];
        // The window maps from 0 to 1. For example, neighbouring segments of 10 and 5 give a
        // half-width of 1 at the vertex at 10, so 9..11 maps to 0..1 and 10 maps to 0.5. The 6t^5
        // - 15t^4 + 10t^3 curve keeps 0.5 at 0.5 and flattens both ends.
        double progress = System.Math.Clamp((distance - distances[turn] + turnHalfWidths[turn]) / (2 * turnHalfWidths[turn]), 0, 1);
        progress = progress * progress * progress * (progress * (progress * 6 - 15) + 10);
        return BlendDirections(directions[turn - 1], directions[turn], progress);
    }

    /// <summary>
    /// Spherical interpolation between unit vectors rotates a toward b by t times the angle between
    /// them.
    /// </summary>
    private static Point3D BlendDirections(Point3D a, Point3D b, double t) {
        if (t <= 0) return a;
        if (t >= 1) return b;
        double dot = System.Math.Clamp(a.X * b.X + a.Y * b.Y + a.Z * b.Z, -1, 1);
        // When the directions are nearly parallel, acos is unstable, so a normalized linear blend
        // is used instead.
        if (dot > .999999) return Normalize(new Point3D(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t, a.Z + (b.Z - a.Z) * t));
        Point3D basis = new(b.X - a.X * dot, b.Y - a.Y * dot, b.Z - a.Z * dot);
        // Opposite directions leave no perpendicular component, so any vector perpendicular to a
        // is chosen. The choice avoids a cross-axis that would vanish when a lies along Z.
        if (Distance(basis, default) < 1e-8) basis = System.Math.Abs(a.Z) < .99 ? new(-a.Y, a.X, 0) : new(0, -a.Z, a.Y);
        basis = Normalize(basis);
        double angle = System.Math.Acos(dot) * t, cos = System.Math.Cos(angle), sin = System.Math.Sin(angle);
        return Normalize(new Point3D(a.X * cos + basis.X * sin, a.Y * cos + basis.Y * sin, a.Z * cos + basis.Z * sin));
    }

    private static Point3D Normalize(Point3D vector) {
        double n = Distance(vector, default); return new Point3D(vector.X / n, vector.Y / n, vector.Z / n);
    }
    private static double Distance(Point3D a, Point3D b) => System.Math.Sqrt((b.X - a.X) * (b.X - a.X) + (b.Y - a.Y) * (b.Y - a.Y) + (b.Z - a.Z) * (b.Z - a.Z));
}
