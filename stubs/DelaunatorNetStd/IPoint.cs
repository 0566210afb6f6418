// Stand-in for the outside DelaunatorNetStd library: the point interface that its callers implement.
namespace DelaunatorNetStd;

/// <summary>A point in the plane handed to <see cref="Delaunator"/>.</summary>
public interface IPoint
{
    double X { get; set; }
    double Y { get; set; }
}
