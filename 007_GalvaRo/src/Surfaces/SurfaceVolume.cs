using GarmeRen;

namespace GalvaRo.Surfaces;

/// <summary>
/// Aggregate progress of a surface volume calculation, as processed units out of the total.
/// </summary>
public readonly record struct SurfaceVolumeProgress(long Processed, long Total);

/// <summary>Partial accounting and optional true-3D mesh produced while computing one surface subtraction.</summary>
public sealed class SurfaceVolumeResult
{
    /// <summary>
    /// Setters are internal, so only this assembly fills these figures and callers can only read
    /// them.
    /// </summary>
    public double Volume { get; internal set; }
    public double PositiveArea { get; internal set; }
    public double OverlapArea { get; internal set; }
    public double UpperSurfaceArea { get; internal set; }
    public double LowerSurfaceArea { get; internal set; }
    public long TotalCells { get; internal set; }
    public long PositiveCells { get; internal set; }
    public long NoDataCells { get; internal set; }
    public long NonPositiveCells { get; internal set; }
    /// <summary>
    /// The mesh lists start empty and stay empty unless the calculation produces a mesh.
    /// </summary>
    public List<Point3D> Vertices { get; } = new();
    public List<Triangle> Triangles { get; } = new();
}
