/*
 * Answers slope-design queries against a snapshot of block-model cells, each of which may carry a
 * slope angle read from one value field. The constructor validates the cells and finds their
 * axis-aligned boxes. It records the level top and bottom elevations of blocks whose sides are
 * upright, then builds a median-split box tree over the cells. Sample, SegmentBreaks,
 * ElevationBreaks and TouchesTransition all prune that tree by box before doing exact tests in
 * each block's local frame. When allowMissing is set, points outside every block or in cells
 * without an angle fall back to fallbackFace instead of throwing.
 */
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Text.Json;
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

public sealed class BlockSlopeDesignField : IBenchedSurfaceDesignField
{
    /// <summary>
    /// Slack used by every inside test and by the slab clipping, so points on a shared block face
    /// count as inside both blocks.
    /// </summary>
    private const double ParameterTolerance = 1e-8;
    private readonly BlockSlopeCell[] cells;
    private readonly Box[] bounds;
    /// <summary>
    /// Permutation of cell indices that Build sorts in place; each tree node owns the contiguous
    /// range order[Start..Start+Count).
    /// </summary>
    private readonly int[] order;
    private readonly Node root;
    /// <summary>
    /// When true, stored angles are overall angles spanning face plus berm, and Sample converts
    /// them to face angles.
    /// </summary>
    private readonly bool meanAngle;
    private readonly bool allowMissing;
    private readonly double berm;
    private readonly double fallbackFace;
    /// <summary>
    /// Sorted distinct Min.Z and Max.Z of the horizontal blocks only.
    /// </summary>
    private readonly double[] levels;
    /// <summary>
    /// Sorted ascending distinct valid angles, so angles[0] is the flattest and the last is the
    /// steepest.
    /// </summary>
    private readonly double[] angles;
    private readonly bool[] horizontal;
    public int Count => cells.Length;
    /// <summary>
    /// Shares every array and the tree with this instance and changes only the berm; for example,
    /// berm 6 with fraction 0.5 gives 3.
    /// </summary>
    internal BlockSlopeDesignField WithBermScale(double fraction)
    {
        return new BlockSlopeDesignField(this, berm * fraction);
    }

    private BlockSlopeDesignField(BlockSlopeDesignField source, double scaledBerm)
    {
        cells = source.cells; bounds = source.bounds; order = source.order; root = source.root;
        meanAngle = source.meanAngle; allowMissing = source.allowMissing; fallbackFace = source.fallbackFace;
        levels = source.levels; angles = source.angles; horizontal = source.horizontal;
        berm = scaledBerm;
    }

    /// <summary>
    /// Tangent of the flattest angle, or of fallbackFace when no angles exist, capped at
    /// fallbackFace if fallback is allowed. With angles [30, 45] and fallback 50 this gives tan 30°
    /// ≈ 0.577.
    /// </summary>
    internal double MinimumTangent => Math.Tan(Math.Min(angles.Length == 0 ? fallbackFace : angles[0], allowMissing ? fallbackFace : 89.999999) * Math.PI / 180d);
    /// <summary>
    /// Steepest face tangent any cell can yield for this bench height, never below the fallback
    /// tangent when fallback is allowed. In mean-angle mode, angles at or above atan2(height, berm)
    /// leave no face run and are skipped. Example: height 10, berm 5, angles [40, 60, 70]: the
    /// search key 63.43° inserts at 2, so the index is 1 (60°), bottom = 5.774 − 5 = 0.774, and the
    /// value is ≈ 12.93.
    /// </summary>
    internal double MaximumTangent(double height)
    {
        double value = allowMissing ? Math.Tan(fallbackFace * Math.PI / 180d) : 0d;
        int index = angles.Length - 1;
        if (meanAngle)
        {
            int exact = Array.BinarySearch(angles, Math.Atan2(height, berm) * 180d / Math.PI);
            index = exact >= 0 ? exact - 1 : ~exact - 1;
        }
        if (index >= 0)
        {
            double bottom = height / Math.Tan(angles[index] * Math.PI / 180d) - (meanAngle ? berm : 0d);
            if (bottom > 0)
                value = Math.Max(value, meanAngle ? height / bottom : Math.Tan(angles[index] * Math.PI / 180d));
        }
        return value;
    }
    /// <summary>
    /// Builds cells from active blocks only. An angle is kept only if the field value parses to a
    /// finite number strictly between 0 and 90. Null, DBNull, booleans, out-of-range indices and
    /// unparsable text give a null angle but still keep the cell.
    /// </summary>
    public static BlockSlopeCell[] Capture(IEnumerable<BlockEntity> blocks, int fieldIndex, CancellationToken token = default)
    {
        var result = new List<BlockSlopeCell>();
        foreach (var block in blocks)
        {
            token.ThrowIfCancellationRequested();
            if (!block.Active)
                continue;
            object? value = block.Values is { } values && fieldIndex >= 0 && fieldIndex < values.Length ? values[fieldIndex] : null;
            double? angle = null;
            if (value is not null and not DBNull and not bool)
            {
                if (value is JsonElement element) value = element.ToString();
                // Replacing commas lets text such as "37,5" parse as 37.5 under the invariant
                // culture.
                if (double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture)?.Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out double parsed)
                    && double.IsFinite(parsed) && parsed > 0 && parsed < 90)
                    angle = parsed;
            }
            // The stored geometry drops its Values array, because the angle has already been
            // extracted.
            var copy = block with { Values = null };
            result.Add(new BlockSlopeCell(copy, angle));
        }
        return [.. result];
    }

    /// <summary>
    /// Throws ArgumentException for an empty snapshot, a negative or non-finite berm, a fallback
    /// outside (0, 90), or any block with non-finite centre or extents, a non-positive size, or a
    /// pose that cannot map its own centre.
    /// </summary>
    public BlockSlopeDesignField(IReadOnlyList<BlockSlopeCell> snapshot, bool anglesIncludeBerm, double benchWidth, bool useFallback, double fallbackFaceDegrees, CancellationToken token = default)
    {
        cells = snapshot.ToArray();
        meanAngle = anglesIncludeBerm;
        berm = benchWidth;
        allowMissing = useFallback;
        fallbackFace = fallbackFaceDegrees;
        angles = cells.Where(c => c.Angle is { } v && double.IsFinite(v) && v > 0 && v < 90).Select(c => c.Angle!.Value).Distinct().Order().ToArray();
        if (!double.IsFinite(berm) || berm < 0 || !double.IsFinite(fallbackFace) || fallbackFace <= 0 || fallbackFace >= 90) throw new ArgumentException("BlockSlope.Values");
        if (cells.Length == 0) throw new ArgumentException("BlockSlope.Empty");
        bounds = new Box[cells.Length];
        order = Enumerable.Range(0, cells.Length).ToArray();
        for (int i = 0; i < cells.Length; i++)
        {
            token.ThrowIfCancellationRequested();
            BlockEntity geometry = cells[i].Geometry;
            var extents = BlockSolid.HalfExtents(geometry);
            if (!Finite(geometry.Center) || !Finite(extents) || geometry.SizeX <= 0 || geometry.SizeY <= 0 || geometry.SizeZ <= 0)
                throw new ArgumentException("BlockSlope.Geometry");
            if (geometry.Pose is not null)
            {
                try { BlockSolid.LocalPoint(geometry, geometry.Center); }
                catch (ArgumentException) { throw new ArgumentException("BlockSlope.Geometry"); }
            }
            // Axis-aligned bounds are the centre plus or minus the half extents that BlockSolid
            // reports for the block.
            bounds[i] = new Box(new(geometry.Center.X - extents.X, geometry.Center.Y - extents.Y, geometry.Center.Z - extents.Z),
                                new(geometry.Center.X + extents.X, geometry.Center.Y + extents.Y, geometry.Center.Z + extents.Z));
        }
        var levelSet = new SortedSet<double>();
        horizontal = new bool[cells.Length];
        for (int i = 0; i < cells.Length; i++)
        {
            var pose = cells[i].Geometry.Pose;
            // A block is horizontal when its rotated x and y axes have no vertical component; only
            // such blocks have level tops and bottoms worth reporting as elevation breaks.
            var x = pose?.Vector(new Point3D(1, 0, 0)) ?? new Point3D(1, 0, 0);
            var y = pose?.Vector(new Point3D(0, 1, 0)) ?? new Point3D(0, 1, 0);
            horizontal[i] = Math.Abs(x.Z) < 1e-12 && Math.Abs(y.Z) < 1e-12;
            if (horizontal[i]) { levelSet.Add(bounds[i].Min.Z); levelSet.Add(bounds[i].Max.Z); }
        }
        levels = [.. levelSet];
        // The tree is built last because it needs the finished bounds and reorders order.
        root = Build(0, cells.Length, token);
    }

    /// <summary>
    /// Among all blocks containing the point, picks the smallest by volume, breaking ties toward
    /// the lower cell index. The fallback result is returned as stored and is not converted by the
    /// mean-angle rule.
    /// </summary>
    public BenchedSurfaceLocalDesign Sample(BenchedSurfaceDesignQuery query)
    {
        Point3D p = query.EvaluationPoint;
        int chosen = -1;
        double volume = double.PositiveInfinity;
        BenchedSurfaceLocalDesign Missing(string key)
        {
            if (!allowMissing) throw new BlockSlopeDesignException(key, p);
            return new BenchedSurfaceLocalDesign(fallbackFace, berm);
        }
        void Visit(Node node)
        {
            if (!Contains(node.Bounds, p)) return;
            if (node.Left is not null) { Visit(node.Left); Visit(node.Right!); return; }
            for (int k = node.Start; k < node.Start + node.Count; k++)
            {
                int i = order[k];
                BlockEntity g = cells[i].Geometry;
                if (!Contains(bounds[i], p)) continue;
                Point3D l = BlockSolid.LocalPoint(g, p);
                // The box test above is only coarse for rotated blocks, so this checks the point
                // against the half sizes in the block's own frame.
                if (Math.Abs(l.X) > g.SizeX / 2d + ParameterTolerance || Math.Abs(l.Y) > g.SizeY / 2d + ParameterTolerance || Math.Abs(l.Z) > g.SizeZ / 2d + ParameterTolerance) continue;
                double v = BlockSolid.Volume(g);
                if (v < volume || (v == volume && (chosen < 0 || i < chosen))) { chosen = i; volume = v; }
            }
        }
        Visit(root);
        if (chosen < 0) return Missing("BlockSlope.Outside");
        if (cells[chosen].Angle is not { } angle || !double.IsFinite(angle) || angle <= 0 || angle >= 90) return Missing("BlockSlope.MissingValue");
        // One bench spans a run of BenchHeight / tan(overall), and removing the berm leaves the
        // face run. Example: height 10, overall 45°, berm 4 gives a run of 6, so the face angle is
        // atan2(10, 6) ≈ 59.04°. A berm at least as wide as the run throws FaceSpace.
        if (meanAngle)
        {
            double bottomSpace = query.BenchHeight / Math.Tan(angle * Math.PI / 180d) - berm;
            if (bottomSpace <= 0 || !double.IsFinite(bottomSpace)) throw new BlockSlopeDesignException("BlockSlope.FaceSpace", p);
            angle = Math.Atan2(query.BenchHeight, bottomSpace) * 180d / Math.PI;
        }
        return new BenchedSurfaceLocalDesign(angle, berm);
    }
    /// <summary>
    /// Returns sorted, deduplicated parameters t in (0, 1) where the segment start + t(end − start)
    /// enters or leaves any block, clipped in each block's local frame. Contacts whose parameter
    /// length is at most 1e-12 are ignored.
    /// </summary>
    public IEnumerable<double> SegmentBreaks(Point3D start, Point3D end)
    {
        var cuts = new SortedSet<double>();
        void Visit(Node node)
        {
            if (!Clip(start, end, node.Bounds.Min, node.Bounds.Max, out double _, out double __)) return;
            if (node.Left is not null) { Visit(node.Left); Visit(node.Right!); return; }
            for (int k = node.Start; k < node.Start + node.Count; k++)
            {
                BlockEntity g = cells[order[k]].Geometry;
                Point3D a = BlockSolid.LocalPoint(g, start), b = BlockSolid.LocalPoint(g, end);
                if (Clip(a, b, new(-g.SizeX / 2d, -g.SizeY / 2d, -g.SizeZ / 2d), new(g.SizeX / 2d, g.SizeY / 2d, g.SizeZ / 2d), out double enter, out double exit)
                    && exit - enter > 1e-12)
                { if (enter > 0 && enter < 1) cuts.Add(enter); if (exit > 0 && exit < 1) cuts.Add(exit); }
            }
        }
        Visit(root); return cuts;
    }
    /// <summary>
    /// Elevations strictly between the two bounds, in either order.
    /// </summary>
    public IEnumerable<double> ElevationBreaks(double from, double to) => levels.Where(z => z > Math.Min(from, to) && z < Math.Max(from, to));
    /// <summary>
    /// Same as the overload above, but limited to horizontal blocks whose plan box overlaps the
    /// contour's box, widened by eight times the flattest horizontal run plus padding and berm.
    /// Example: from 0 to 20, MinimumTangent 0.5, padding 2, berm 3 widens by 8 × (40 + 2 + 3) =
    /// 360. An empty contour yields nothing.
    /// </summary>
    public IEnumerable<double> ElevationBreaks(IReadOnlyList<Point3D> contour, double from, double to, double padding)
    {
        if (contour.Count == 0) return [];
        double horizontalPadding = 8d * (Math.Abs(to - from) / Math.Max(1e-12, MinimumTangent) + padding + berm);
        double minX = contour.Min(p => p.X) - horizontalPadding, maxX = contour.Max(p => p.X) + horizontalPadding,
               minY = contour.Min(p => p.Y) - horizontalPadding, maxY = contour.Max(p => p.Y) + horizontalPadding;
        double low = Math.Min(from, to), high = Math.Max(from, to);
        var result = new SortedSet<double>();
        void Visit(Node node)
        {
            Box b = node.Bounds;
            // Nodes lying wholly at or below low, or at or above high, cannot contribute a break
            // strictly inside the range.
            if (b.Max.X < minX || b.Min.X > maxX || b.Max.Y < minY || b.Min.Y > maxY || b.Max.Z <= low || b.Min.Z >= high) return;
            if (node.Left is not null) { Visit(node.Left); Visit(node.Right!); return; }
            for (int k = node.Start; k < node.Start + node.Count; k++)
            {
                int i = order[k];
                b = bounds[i];
                if (!horizontal[i] || b.Max.X < minX || b.Min.X > maxX || b.Max.Y < minY || b.Min.Y > maxY) continue;
                if (b.Min.Z > low && b.Min.Z < high) result.Add(b.Min.Z);
                if (b.Max.Z > low && b.Max.Z < high) result.Add(b.Max.Z);
            }
        }
        Visit(root);
        return result;
    }

    /// <summary>
    /// Reports whether the design angle changes within one bench footprint of any point. The six
    /// axis probes sit at distance h, the face run plus the berm. Example: height 10, angle 45°,
    /// berm 5 gives h = 15. A probe outside the blocks or without a value also counts. Exceptions
    /// from sampling the point itself, and FaceSpace errors from probes, propagate.
    /// </summary>
    internal bool TouchesTransition(IEnumerable<Point3D> points, double height)
    {
        double Reference(Point3D q) => Sample(new BenchedSurfaceDesignQuery(q, q, q, q, q, height)).FaceSlopeDegrees;
        foreach (var point in points)
        {
            double angle = Reference(point);
            double h = Math.Max(1e-6, height / Math.Tan(angle * Math.PI / 180d) + berm);
            var probes = new[]
            {
                new Point3D(point.X - h, point.Y, point.Z), new Point3D(point.X + h, point.Y, point.Z),
                new Point3D(point.X, point.Y - h, point.Z), new Point3D(point.X, point.Y + h, point.Z),
                new Point3D(point.X, point.Y, point.Z - h), new Point3D(point.X, point.Y, point.Z + h)
            };
            foreach (var probe in probes)
                try { if (Math.Abs(Reference(probe) - angle) > 1e-8) return true; }
                catch (BlockSlopeDesignException exception) when (exception.Message is "BlockSlope.Outside" or "BlockSlope.MissingValue") { return true; }
        }
        return false;
    }

    /// <summary>
    /// Axis-aligned box; Node is a leaf when Left is null, otherwise both children are set and
    /// together cover its range.
    /// </summary>
    readonly record struct Box(Point3D Min, Point3D Max);
    sealed record Node(Box Bounds, int Start, int Count, Node? Left = null, Node? Right = null);
    private static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);
    /// <summary>
    /// Inclusive test widened by ParameterTolerance on every side.
    /// </summary>
    private static bool Contains(Box b, Point3D p) => p.X >= b.Min.X - ParameterTolerance && p.X <= b.Max.X + ParameterTolerance && p.Y >= b.Min.Y - ParameterTolerance && p.Y <= b.Max.Y + ParameterTolerance && p.Z >= b.Min.Z - ParameterTolerance && p.Z <= b.Max.Z + ParameterTolerance;
    /// <summary>
    /// Slab clipping of the segment a + t(b − a) against a box, narrowing [0, 1] axis by axis. A
    /// near-zero delta on an axis only checks that the coordinate lies within that slab. The enter
    /// and exit values are meaningful only when it returns true.
    /// </summary>
    private static bool Clip(Point3D a, Point3D b, Point3D min, Point3D max, out double enter, out double exit)
    {
        double first = 0, last = 1;
        bool Axis(double origin, double delta, double low, double high)
        {
            if (Math.Abs(delta) < 1e-20) return origin >= low - ParameterTolerance && origin <= high + ParameterTolerance;
            double p = (low - origin) / delta, q = (high - origin) / delta;
            if (p > q) (p, q) = (q, p);
            first = Math.Max(first, p); last = Math.Min(last, q);
            return first <= last;
        }
        bool result = Axis(a.X, b.X - a.X, min.X, max.X) && Axis(a.Y, b.Y - a.Y, min.Y, max.Y) && Axis(a.Z, b.Z - a.Z, min.Z, max.Z);
        enter = first; exit = last; return result;
    }
    /// <summary>
    /// Leaves hold at most 12 cells. Larger ranges are sorted by block centre along the longest
    /// axis of their union box, with ties broken by index so the tree is deterministic, and split
    /// at count / 2. For example, 25 cells split into 12 and 13, and the 13 then split into 6 and
    /// 7.
    /// </summary>
    private Node Build(int start, int count, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        Box b = bounds[order[start]];
        for (int k = start + 1; k < start + count; k++)
        {
            var other = bounds[order[k]];
            b = new(new(Math.Min(b.Min.X, other.Min.X), Math.Min(b.Min.Y, other.Min.Y), Math.Min(b.Min.Z, other.Min.Z)),
                    new(Math.Max(b.Max.X, other.Max.X), Math.Max(b.Max.Y, other.Max.Y), Math.Max(b.Max.Z, other.Max.Z)));
        }
        if (count <= 12) return new Node(b, start, count);
        double sx = b.Max.X - b.Min.X, sy = b.Max.Y - b.Min.Y, sz = b.Max.Z - b.Min.Z;
        int axis = sx >= sy && sx >= sz ? 0 : sy >= sz ? 1 : 2;
        double Center(int i)
        {
            Point3D c = cells[i].Geometry.Center;
            return axis == 0 ? c.X : axis == 1 ? c.Y : c.Z;
        }
        Array.Sort(order, start, count, Comparer<int>.Create((a, c) => Center(a).CompareTo(Center(c)) == 0 ? a.CompareTo(c) : Center(a).CompareTo(Center(c))));
        int split = count / 2;
        return new Node(b, start, count, Build(start, split, token), Build(start + split, count - split, token));
    }
}
