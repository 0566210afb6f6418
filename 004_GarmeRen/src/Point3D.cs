/*
 * Mutable value type holding three double coordinates set through its constructor.
 */
namespace GarmeRen
{
    public struct Point3D(double x, double y, double z)
    {
        public double X = x;
        public double Y = y;
        public double Z = z;
    }
}
