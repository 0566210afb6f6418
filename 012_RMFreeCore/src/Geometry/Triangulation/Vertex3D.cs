/*
 * Vertex extended with a public mutable Z coordinate beside X, Y.
 */
using DalleTo;

namespace RMFreeCore.Geometry.Triangulation;

internal class Vertex3D : Vertex
{
    public double Z;

    public Vertex3D(double x, double y, double z) : base(x, y)
    {
        Z = z;
    }
}
