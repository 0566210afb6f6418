/*
 * Two-dimensional point with settable coordinates implementing DelaunatorNetStd's IPoint.
 */
namespace RMFreeCore.Geometry.Triangulation;

public class DPoint : DelaunatorNetStd.IPoint
{
    public double X { get; set; }
    public double Y { get; set; }

    public DPoint(double x, double y)
    {
        X = x;
        Y = y;
    }
}
