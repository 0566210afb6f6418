/*
 * Wraps the adaptive orientation test: the sign tells which side of line ab c lies on, and zero
 * means collinear.
 */
namespace DalleTo
{
    public static class GeometryPredicates
    {
        public static double CounterClockwise(Point a, Point b, Point c)
        {
            return CDT.Predicates.PredicatesAdaptive.Orient2d(a.X, a.Y, b.X, b.Y, c.X, c.Y);
        }
    }
}
