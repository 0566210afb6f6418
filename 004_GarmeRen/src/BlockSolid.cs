namespace GarmeRen;

using System.Drawing;

/// <summary>
/// Oriented-box primitives on top of the extended block record.
///
/// <para>
/// A block carries an optional <see cref="BlockEntity.Pose"/>; when it is
/// absent every box method below reduces to the axis-aligned formula.
/// <see cref="RequireAxisAligned"/> is the guard a consumer raises at the
/// boundary of routines that only support axis-aligned blocks: no hidden
/// approximation, a named error instead.
/// </para>
/// </summary>
public static class BlockSolid
{
    /// <summary>
    /// Raises if any block is oriented, so the caller gets an explicit
    /// language key instead of a silent, wrong box.
    /// </summary>
    public static void RequireAxisAligned(IEnumerable<BlockEntity> blocks)
    {
        if (blocks.Any(IsOriented))
        {
            // The message is a key for lookup rather than display text.
            throw new ArgumentException("OrientedBlocks");
        }
    }

    /// <summary>
    /// Convex hull (Andrew monotone chain) of a 2-D point set, in counter
    /// clockwise order. Degenerate inputs (0..2 distinct points) return the
    /// distinct points themselves. Points are sorted by x, then by y.
    ///
    /// <para>
    /// A point in the chain is removed when the turn through it is clockwise
    /// or exactly collinear (<c>cross &lt;= 0</c>), so collinear boundary
    /// points are dropped. Duplicates are removed up front by <c>Distinct</c>.
    /// The emitted vertices are exactly points passed in: this method only
    /// reorders and filters, never computes new coordinates.
    /// </para>
    /// </summary>
    public static PointF[] Hull2D(IEnumerable<PointF> source)
    {
        // Distinct compares PointF by exact value, so points that differ by rounding noise are
        // both kept.
        var pts = source.Distinct().OrderBy(v => v.X).ThenBy(v => v.Y).ToArray();
        // Zero, one or two distinct points are returned as they are, already sorted.
        if (pts.Length < 3) return pts;

        // Computed in double, so float coordinates do not lose precision in the products.
        static double Cross(PointF i, PointF k, PointF l) =>
            (double)(k.X - i.X) * (double)(l.Y - i.Y) - (double)(k.Y - i.Y) * (double)(l.X - i.X);

        var hull = new List<PointF>();
        foreach (var p in pts)
        {
            // Lower chain: pop while the last turn is not strictly counter-clockwise, which drops
            // collinear points too.
            while (hull.Count >= 2 && Cross(hull[^2], hull[^1], p) <= 0)
            {
                hull.RemoveAt(hull.Count - 1);
            }
            hull.Add(p);
        }
        // Pops during the upper pass must never reach back into the finished lower chain.
        int lower = hull.Count;
        // Walk back from the second-to-last point, since the last point already ends the lower
        // chain.
        for (int i = pts.Length - 2; i >= 0; i--)
        {
            while (hull.Count > lower && Cross(hull[^2], hull[^1], pts[i]) <= 0)
            {
                hull.RemoveAt(hull.Count - 1);
            }
            hull.Add(pts[i]);
        }
        // The upper pass ends on the first point, which already begins the hull.
        hull.RemoveAt(hull.Count - 1);
        return hull.ToArray();
    }

    /// <summary>
    /// Whether the block carries a pose that moves any of the unit axes.
    /// </summary>
    public static bool IsOriented(BlockEntity b)
    {
        if (b.Pose == null)
        {
            return false;
        }
        // Exact equality is used, so a pose that is identity only up to rounding still counts as
        // oriented.
        return !b.Pose.Vector(new Point3D(1, 0, 0)).Equals(new Point3D(1, 0, 0))
            || !b.Pose.Vector(new Point3D(0, 1, 0)).Equals(new Point3D(0, 1, 0))
            || !b.Pose.Vector(new Point3D(0, 0, 1)).Equals(new Point3D(0, 0, 1));
    }

    /// <summary>
    /// The i-th corner (mask bits 1=x, 2=y, 4=z; bit set = positive side) of
    /// the block in world coordinates: the axis-aligned cuboid extents
    /// through the block center, then the rotation.
    /// </summary>
    public static Point3D Corner(BlockEntity b, int mask, double shrink = 1.0)
    {
        // Example: mask 5 sets x and z positive and y negative, giving (+SizeX/2, -SizeY/2,
        // +SizeZ/2) scaled by shrink.
        var local = new Point3D(
            (((mask & 1) == 0 ? -0.5 : 0.5) * b.SizeX) * shrink,
            (((mask & 2) == 0 ? -0.5 : 0.5) * b.SizeY) * shrink,
            (((mask & 4) == 0 ? -0.5 : 0.5) * b.SizeZ) * shrink);
        // Shrink is applied before rotation, so the corner moves toward the center along the
        // block's own axes.
        var vector = b.Pose != null ? b.Pose.Vector(local) : local;
        return new Point3D(b.Center.X + vector.X, b.Center.Y + vector.Y, b.Center.Z + vector.Z);
    }

    /// <summary>All eight corners in world coordinates.</summary>
    public static Point3D[] Corners(BlockEntity b, double shrink = 1.0) =>
        Enumerable.Range(0, 8).Select(i => Corner(b, i, shrink)).ToArray();

    /// <summary>
    /// World-space support of the block: the per-axis projection half-extent
    /// of the oriented box (half = Σ_axis |component|·half-size).
    /// </summary>
    public static Point3D HalfExtents(BlockEntity b)
    {
        if (b.Pose == null)
        {
            // Without a pose the half extents are simply the half sizes.
            return new Point3D(b.SizeX / 2.0, b.SizeY / 2.0, b.SizeZ / 2.0);
        }
        var ex = b.Pose.Vector(new Point3D(b.SizeX / 2.0, 0, 0));
        var ey = b.Pose.Vector(new Point3D(0, b.SizeY / 2.0, 0));
        var ez = b.Pose.Vector(new Point3D(0, 0, b.SizeZ / 2.0));
        // Example: a 2x1 box rotated 90 degrees about Z yields half extents (0.5, 1, 0.5 of
        // SizeZ).
        return new Point3D(
            Math.Abs(ex.X) + Math.Abs(ey.X) + Math.Abs(ez.X),
            Math.Abs(ex.Y) + Math.Abs(ey.Y) + Math.Abs(ez.Y),
            Math.Abs(ex.Z) + Math.Abs(ey.Z) + Math.Abs(ez.Z));
    }

    /// <summary>
    /// Local offset of a world offset, measured from the block center.
    /// </summary>
    public static Point3D LocalVector(BlockEntity b, Point3D vector)
    {
        // Inverse throws on a singular pose, so this call can raise InvalidResult.
        return b.Pose != null ? b.Pose.Inverse(vector) : new Point3D(vector.X, vector.Y, vector.Z);
    }

    /// <summary>
    /// World point mapped into the block's local frame (origin = center).
    /// </summary>
    public static Point3D LocalPoint(BlockEntity b, Point3D p) =>
        LocalVector(b, new Point3D(p.X - b.Center.X, p.Y - b.Center.Y, p.Z - b.Center.Z));

    /// <summary>
    /// Volume of the block: the axis product of its sizes times
    /// <see cref="VolumeFactor"/>.
    /// </summary>
    public static double Volume(BlockEntity b) => (double)b.SizeX * b.SizeY * b.SizeZ * VolumeFactor(b);

    /// <summary>
    /// <c>|det(Model·Added)|</c>, or 1 when axis-aligned.
    /// </summary>
    public static double VolumeFactor(BlockEntity b)
    {
        // A scaling pose changes the volume; Abs keeps mirrored poses positive.
        return b.Pose != null ? Math.Abs(b.Pose.Model.Determinant() * b.Pose.Added.Determinant()) : 1.0;
    }
}
