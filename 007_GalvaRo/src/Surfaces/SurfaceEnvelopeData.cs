/*
 * Immutable value records for triangles and progress counts, plus a result class whose get-only
 * collections are filled in place rather than replaced.
 */
using GarmeRen;

namespace GalvaRo.Surfaces;

public readonly record struct EnvelopeTriangle(int A, int B, int C, int Source);
public readonly record struct EnvelopeProgress(int Processed, int Total);

public sealed class SurfaceEnvelopeResult
{
    public List<Point3D> Vertices { get; } = new();
    public List<EnvelopeTriangle> Triangles { get; } = new();
    public List<LineSegment> Contact { get; } = new();
    public Dictionary<int, List<SurfaceSegment>> SourceSurfaceSegments { get; } = new();
    /// <summary>
    /// Only code in this assembly can set this count; other code can only read it.
    /// </summary>
    public int OmittedVerticalFaces { get; internal set; }
}
