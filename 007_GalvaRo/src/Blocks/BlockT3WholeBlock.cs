/*
 * Runs exact whole-block tests of an axis-aligned block against a prepared scene for the filter
 * and fraction passes. Volume first checks all eight corners with the same interval membership
 * used for centroids. It then rejects the block if any scene face in its U/V rectangle meets the
 * box, resized by Tolerance, using a separating-axis test. Vertical subtracts the XY projection of
 * each scene triangle from the block footprint. It fails as soon as a covering piece is not clear
 * of the block in the requested direction, and succeeds when almost no footprint area is left
 * uncovered. The faces, hits and intervals buffers are overwritten on every call.
 */
using GarmeRen;

using static GalvaRo.Blocks.VolumeBlockFiller;

namespace GalvaRo.Blocks;

/// <summary>
/// Exact whole-block tests for T3 block filtering.
/// </summary>
internal sealed class BlockT3WholeBlock(
    PreparedVolume volume,
    CancellationToken cancellation)
{
    /// <summary>
    /// Reusable candidate scene faces.
    /// </summary>
    private readonly List<Face> faces = [];

    /// <summary>
    /// Reusable scan-line penetrations.
    /// </summary>
    private readonly List<double> hits = [];

    /// <summary>
    /// Reusable material intervals.
    /// </summary>
    private readonly List<double> intervals = [];
    /// <summary>
    /// The primary-constructor parameters are copied into fields read by every test.
    /// </summary>
    private PreparedVolume _volume = volume;
    private CancellationToken _cancellation = cancellation;

    /// <summary>
    /// Axis index 0, 1, 2 selects X, Y, Z.
    /// </summary>
    private static double C(Point3D p, int axis)
        => axis == 0 ? p.X : axis == 1 ? p.Y : p.Z;

    private static Point3D Sub(Point3D a, Point3D b)
        => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);

    private static Point3D Cross(Point3D a, Point3D b)
        => new(
            a.Y * b.Z - a.Z * b.Y,
            a.Z * b.X - a.X * b.Z,
            a.X * b.Y - a.Y * b.X);

    private static double Dot(Point3D a, Point3D b)
        => a.X * b.X + a.Y * b.Y + a.Z * b.Z;

    /// <summary>
    /// Fails on any non-finite or non-positive size or non-finite centre; otherwise min and max are
    /// centre ∓ half size. Example: centre 10, size 4 gives 8 to 12.
    /// </summary>
    private static bool Bounds(
        BlockEntity block,
        out double[] min,
        out double[] max)
    {
        var size = new[] { block.SizeX, block.SizeY, block.SizeZ };
        min = new double[3];
        max = new double[3];
        for (int a = 0; a < 3; a++)
        {
            if (!double.IsFinite(size[a]) ||
                size[a] <= 0 ||
                !double.IsFinite(C(block.Center, a)))
                return false;
            min[a] = C(block.Center, a) - size[a] / 2;
            max[a] = C(block.Center, a) + size[a] / 2;
        }
        return true;
    }

    /// <summary>
    /// True when the whole block lies in the requested inside or outside region.
    /// Returns null for invalid blocks or unpaired material intervals.
    /// </summary>
    internal bool? Volume(
        BlockEntity block,
        BlockT3Region region,
        bool centerInside)
    {
        if (!Bounds(block, out var min, out var max))
            return null;
        // A centroid on the wrong side already proves the whole block is not in the region.
        bool inside = region == BlockT3Region.Inside;
        if (centerInside != inside)
            return false;

        // Bits 0, 1 and 2 of mask choose min or max on X, Y and Z, covering all eight corners.
        // Example: mask 5 (binary 101) is max X, min Y, max Z.
        for (int mask = 0; mask < 8; mask++)
        {
            _cancellation.ThrowIfCancellationRequested();
            double Value(int a) => (mask & (1 << a)) == 0
                ? min[a]
                : max[a];
            _volume.Intervals(
                Value(_volume.UAxis),
                Value(_volume.VAxis),
                hits,
                intervals);
            // Unpaired crossings at a corner make the answer unknown.
            if ((intervals.Count & 1) != 0)
                return null;

            bool isInside = false;
            for (int i = 0; i < intervals.Count; i += 2)
            {
                if (Value(_volume.Axis) >=
                        intervals[i] - _volume.Tolerance &&
                    Value(_volume.Axis) <=
                        intervals[i + 1] + _volume.Tolerance)
                {
                    isInside = true;
                    break;
                }
            }
            // Any corner on the other side means the scene passes through the block.
            if (isInside != inside)
                return false;
        }

        // Corners alone can miss scene features that poke into the block between them, so every
        // face in the block's U/V rectangle is also tested.
        _volume.FacesInRectangle(
            min[_volume.UAxis],
            max[_volume.UAxis],
            min[_volume.VAxis],
            max[_volume.VAxis],
            faces);
        // For inside, the box shrinks by Tolerance, so faces within Tolerance of a block face are
        // allowed. For outside, it grows, so faces that near are treated as cutting it. Math.Max
        // keeps each half-extent non-negative.
        double sign = inside ? -1 : 1;
        var half = new Point3D(
            Math.Max(0, block.SizeX / 2 + sign * _volume.Tolerance),
            Math.Max(0, block.SizeY / 2 + sign * _volume.Tolerance),
            Math.Max(0, block.SizeZ / 2 + sign * _volume.Tolerance));
        foreach (var face in faces)
        {
            _cancellation.ThrowIfCancellationRequested();
            if (Intersects(face, block.Center, half))
                return false;
        }
        return true;
    }

    /// <summary>
    /// Separating-axis test of a triangle against a box centred on the origin after translation. It
    /// checks 13 axes: the three box axes, the triangle normal and nine edge-by-axis cross
    /// products. Overlap is reported only when none of them separates.
    /// </summary>
    private static bool Intersects(Face f, Point3D center, Point3D half)
    {
        var a = Sub(f.A, center);
        var b = Sub(f.B, center);
        var c = Sub(f.C, center);

        bool Separated(Point3D axis)
        {
            // Closed separation axis test.
            double min = Math.Min(
                Dot(a, axis),
                Math.Min(Dot(b, axis), Dot(c, axis)));
            double max = Math.Max(
                Dot(a, axis),
                Math.Max(Dot(b, axis), Dot(c, axis)));
            double radius =
                half.X * Math.Abs(axis.X) +
                half.Y * Math.Abs(axis.Y) +
                half.Z * Math.Abs(axis.Z);
            // Strict comparisons make touching projections count as overlapping.
            return min > radius || max < -radius;
        }

        var u0 = Sub(b, a);
        var u1 = Sub(c, b);
        var u2 = Sub(a, c);
        var normal = Cross(u0, u1);
        var box = new[]
        {
            new Point3D(1, 0, 0),
            new Point3D(0, 1, 0),
            new Point3D(0, 0, 1)
        };
        foreach (var axis in box)
            if (Separated(axis))
                return false;
        if (Separated(normal))
            return false;
        // An edge parallel to a box axis gives a zero cross product, whose projections are all
        // zero, so it never separates.
        foreach (var edge in new[] { u0, u1, u2 })
            foreach (var axis in box)
                if (Separated(Cross(edge, axis)))
                    return false;
        return true;
    }

    /// <summary>
    /// Vertical cross-sectional test for a horizontal block and a valid
    /// upper or lower height-field scene.
    /// </summary>
    internal bool? Vertical(
        BlockEntity block,
        BlockT3Region region,
        bool coverageOnly = false)
    {
        if (!Bounds(block, out var min, out var max))
            return null;
        // Holds the still-uncovered parts of the footprint as convex XY polygons, starting with
        // the whole rectangle.
        var blockPiece = new List<List<Point3D>>
        {
            new()
            {
                new Point3D(min[0], min[1], 0),
                new Point3D(max[0], min[1], 0),
                new Point3D(max[0], max[1], 0),
                new Point3D(min[0], max[1], 0)
            }
        };

        // The search rectangle uses X and Y directly, matching the XY projection below.
        _volume.FacesInRectangle(
            min[0],
            max[0],
            min[1],
            max[1],
            faces);
        foreach (var scene in faces)
        {
            _cancellation.ThrowIfCancellationRequested();
            // Zero signed area means a degenerate or vertical face that covers no footprint area.
            // Others are reordered counter-clockwise so Side(a, b, p) ≥ 0 means p is on the
            // triangle's side of edge a→b.
            double sign = Side(scene.A, scene.B, scene.C);
            if (sign == 0)
                continue;

            var p = sign > 0
                ? new[] { scene.A, scene.B, scene.C }
                : [scene.A, scene.C, scene.B];
            var piece = p.ToList();
            // Four half-plane clips cut the triangle down to the footprint.
            piece = Clip(piece, point => point.X - min[0]);
            piece = Clip(piece, point => max[0] - point.X);
            piece = Clip(piece, point => point.Y - min[1]);
            piece = Clip(piece, point => max[1] - point.Y);
            if (piece.Count == 0)
                continue;

            // A planar piece reaches its extreme Z at a vertex, so checking vertices suffices. For
            // Above, a piece at or over the block bottom within Tolerance fails the block; for
            // Below, a piece at or under its top does.
            if (!coverageOnly &&
                (region == BlockT3Region.Above
                    ? piece.Any(point => min[2] <= point.Z + _volume.Tolerance)
                    : piece.Any(point => max[2] >= point.Z - _volume.Tolerance)))
                return false;

            // Each uncovered polygon is split against the triangle's three edges. The part outside
            // an edge is kept if it has area, and the rest carries on. What remains after three
            // edges lies inside the triangle and is dropped.
            var next = new List<List<Point3D>>();
            foreach (var q in blockPiece)
            {
                _cancellation.ThrowIfCancellationRequested();
                var rest = q;
                for (int i = 0; i < 3 && rest.Count > 0; i++)
                {
                    var a = p[i];
                    var b = p[(i + 1) % 3];
                    var sideOut = Clip(rest, point => -Side(a, b, point));
                    if (Area(sideOut) > 0)
                        next.Add(sideOut);
                    rest = Clip(rest, point => Side(a, b, point));
                }
            }
            blockPiece = next;
        }
        // Leftover area up to Tolerance × (SizeX + SizeY) counts as covered. Example: Tolerance
        // 0.01 on a 10 × 10 block allows 0.2. Larger gaps give null, not false.
        return blockPiece.Sum(Area) <=
            _volume.Tolerance * (block.SizeX + block.SizeY)
            ? true : null;
    }

    /// <summary>
    /// Z component of (b − a) × (p − a): twice the signed area, positive when p is left of a→b.
    /// </summary>
    private static double Side(Point3D a, Point3D b, Point3D p)
        => (b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X);

    /// <summary>
    /// Fan triangulation from the first vertex, which holds for the convex polygons the clips
    /// produce.
    /// </summary>
    private static double Area(List<Point3D> polygon)
    {
        double area = 0;
        for (int i = 1; i + 1 < polygon.Count; i++)
            area += Side(polygon[0], polygon[i], polygon[i + 1]);
        return Math.Abs(area) / 2;
    }

    /// <summary>
    /// Sutherland–Hodgman clip keeping the side where distance ≥ 0. A crossing edge adds the point
    /// at t where the distance reaches zero, with Z interpolated too.
    /// </summary>
    private static List<Point3D> Clip(
        List<Point3D> polygon,
        Func<Point3D, double> distance)
    {
        var result = new List<Point3D>();
        if (polygon.Count == 0)
            return result;
        var previous = polygon[^1];
        double previousDistance = distance(previous);
        foreach (var current in polygon)
        {
            double currentDistance = distance(current);
            if ((previousDistance >= 0) != (currentDistance >= 0))
            {
                double t = previousDistance /
                    (previousDistance - currentDistance);
                result.Add(new(
                    previous.X + t * (current.X - previous.X),
                    previous.Y + t * (current.Y - previous.Y),
                    previous.Z + t * (current.Z - previous.Z)));
            }
            if (currentDistance >= 0)
                result.Add(current);
            previous = current;
            previousDistance = currentDistance;
        }
        return result;
    }
}
