using RMFreeCore.Models;

namespace RMFreeCore.Geometry.Triangulation;

/// <summary>
/// Regular-mesh helpers over a TIN; the triangulator's spatial index reads Z through it.
/// </summary>
public class RegularMeshGenerator
{
    /// <summary>
    /// Interpolates Z at (x, y) on the plane of triangle a-b-c. False when the point lies outside the
    /// triangle in plan (a small tolerance keeps points on a shared edge) or the triangle is degenerate.
    /// </summary>
    public static bool TryInterpolateZ(double x, double y, TriPoint a, TriPoint b, TriPoint c, out double z)
    {
        z = 0;
        double det = (b.Y - c.Y) * (a.X - c.X) + (c.X - b.X) * (a.Y - c.Y);
        if (Math.Abs(det) < 1e-12) return false;
        double l1 = ((b.Y - c.Y) * (x - c.X) + (c.X - b.X) * (y - c.Y)) / det;
        double l2 = ((c.Y - a.Y) * (x - c.X) + (a.X - c.X) * (y - c.Y)) / det;
        double l3 = 1 - l1 - l2;
        const double tolerance = -1e-9;
        if (l1 < tolerance || l2 < tolerance || l3 < tolerance) return false;
        z = l1 * a.Z + l2 * b.Z + l3 * c.Z;
        return true;
    }
}
