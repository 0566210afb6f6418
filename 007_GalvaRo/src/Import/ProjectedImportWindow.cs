/*
 * Decides whether imported geometry touches an axis-aligned rectangle lying in one of three
 * coordinate planes, matching a 2D viewport. FromViewport turns screen offsets, size and zoom into
 * the rectangle. Every test first maps points to (U, V) with Project. Triangle and Polyline build
 * on the point and segment tests, and all bounds are inclusive.
 */
namespace GalvaRo.Import;

using GarmeRen;

/// <summary>Import window in the same plane as the current 2D viewport.</summary>
public sealed class ProjectedImportWindow
{
    public int Plane { get; }
    public double MinU { get; }
    public double MinV { get; }
    public double MaxU { get; }
    public double MaxV { get; }

    public ProjectedImportWindow(int plane, double minU, double minV, double maxU, double maxV)
    {
        // Plane must be 0, 1 or 2 to match the cases in Project, and a window whose min equals its
        // max is allowed.
        if (plane is < 0 or > 2 ||
            new[] { minU, minV, maxU, maxV }.Any(v => !double.IsFinite(v)) ||
            minU > maxU || minV > maxV)
        {
            throw new ArgumentException("Invalid 2D import window.");
        }
        Plane = plane;
        MinU = minU; MinV = minV; MaxU = maxU; MaxV = maxV;
    }

    /// <summary>
    /// Builds the visible rectangle from the 2D viewport state, including
    /// mirrored horizontal axes.
    /// </summary>
    public static ProjectedImportWindow FromViewport(
        int plane, bool mirrored, double originU, double originV, double zoom,
        double offsetX, double offsetY, double width, double height)
    {
        if (new[] { zoom, offsetX, offsetY, width, height }.Any(v => !double.IsFinite(v)) ||
            zoom <= 0 || width <= 0 || height <= 0)
            throw new ArgumentException("Invalid 2D viewport dimensions.");

        // Mirroring flips only the horizontal axis: origin 0, zoom 2, offsetX 100 and width 400
        // give U from -50 to 150, or from -150 to 50 when mirrored.
        var direction = mirrored ? -1.0 : 1.0;
        var u0 = originU - direction * offsetX / zoom;
        var u1 = originU + direction * (width - offsetX) / zoom;
        // Screen Y grows downward, so V falls across the height: offsetY 100, height 300 and zoom
        // 2 give 50 and -100 from the origin, and Min and Max then order each pair.
        var v0 = originV + offsetY / zoom;
        var v1 = originV + (offsetY - height) / zoom;
        return new ProjectedImportWindow(plane,
            Math.Min(u0, u1), Math.Min(v0, v1), Math.Max(u0, u1), Math.Max(v0, v1));
    }

    public bool Contains(Point3D p)
    {
        var (u, v) = Project(p);
        return u >= MinU && u <= MaxU && v >= MinV && v <= MaxV;
    }

    public bool Segment(Point3D a, Point3D b)
    {
        var pa = Project(a);
        var pb = Project(b);
        if (!double.IsFinite(pa.U) || !double.IsFinite(pa.V) || !double.IsFinite(pb.U) || !double.IsFinite(pb.V))
            return false;
        // enter and exit bound the part of a→b still inside the window, starting at [0, 1]. Both
        // Clip calls narrow this shared range, and the V call runs only if the U call leaves it
        // non-empty.
        double enter = 0, exit = 1;
        // Liang–Barsky clipping against one axis of the rectangle.
        bool Clip(double start, double delta, double min, double max)
        {
            // A segment parallel to this axis is either wholly inside or wholly outside the slab,
            // depending on its fixed coordinate.
            if (delta == 0)
                return start >= min && start <= max;
            var first = (min - start) / delta;
            var second = (max - start) / delta;
            enter = Math.Max(enter, Math.Min(first, second));
            exit = Math.Min(exit, Math.Max(first, second));
            return enter <= exit;
        }
        return Clip(pa.U, pb.U - pa.U, MinU, MaxU) && Clip(pa.V, pb.V - pa.V, MinV, MaxV);
    }

    /// <summary>
    /// Returns whether a finite triangle projection touches the import window.
    /// Besides vertex and edge tests, the window corners are checked for
    /// lying inside the triangle.
    /// </summary>
    public bool Triangle(Point3D a, Point3D b, Point3D c)
    {
        if (Contains(a) || Contains(b) || Contains(c) || Segment(a, b) || Segment(b, c) || Segment(c, a))
            return true;
        var p = Project(a);
        var q = Project(b);
        var r = Project(c);
        // The sign of the area fixes the winding, so Inside accepts both orientations. A collinear
        // triangle is already fully covered by the edge tests above.
        var area = Cross(p, q, r);
        if (!double.IsFinite(area) || area == 0)
            return false;
        bool Inside((double U, double V) point)
        {
            var cross1 = Cross(p, q, point);
            var cross2 = Cross(q, r, point);
            var cross3 = Cross(r, p, point);
            return area > 0
                ? cross1 >= 0 && cross2 >= 0 && cross3 >= 0
                : cross1 <= 0 && cross2 <= 0 && cross3 <= 0;
        }
        // With no vertex inside and no edge crossing, the window can only touch by lying wholly
        // inside the triangle, so one corner inside is enough.
        return Inside((MinU, MinV)) || Inside((MinU, MaxV)) ||
            Inside((MaxU, MinV)) || Inside((MaxU, MaxV));
    }

    /// <summary>Returns whether a polyline projection touches the import window.</summary>
    public bool Polyline(IReadOnlyList<Point3D> points)
    {
        // An empty list skips the loop and returns false.
        if (points.Count == 1)
            return Contains(points[0]);
        for (var i = 1; i < points.Count; i++)
        {
            if (Segment(points[i - 1], points[i]))
                return true;
        }
        return false;
    }

    public (double U, double V) Project(Point3D p) => Plane switch
    {
        0 => (p.X, p.Y),
        1 => (p.X, p.Z),
        _ => (p.Y, p.Z)
    };

    /// <summary>
    /// Twice the signed area of a, b, c, which is positive when c lies to the left of a→b.
    /// </summary>
    private static double Cross((double U, double V) a, (double U, double V) b, (double U, double V) c)
        => (b.U - a.U) * (c.V - a.V) - (b.V - a.V) * (c.U - a.U);
}
