/*
 * Collects the output of a geometry cleanup pass: the surviving lines, points and triangle mesh,
 * plus counters for what was removed, merged, closed or found wrong, and an optional volume or the
 * reason it failed. Mark gathers diagnostic edges and points into two lists that share one size
 * cap.
 */
using GarmeRen;

namespace GalvaRo.Cleanup;

public sealed class CleanupResult
{
    public LineSegment[] Lines { get; set; } = Array.Empty<LineSegment>();
    public PointEntity[] Points { get; set; } = Array.Empty<PointEntity>();
    public TriVertex[] Vertices { get; set; } = Array.Empty<TriVertex>();
    public Triangle[] Triangles { get; set; } = Array.Empty<Triangle>();
    public bool Changed { get; set; }
    public bool ClosedLine { get; set; }
    public int Original { get; set; }
    public int Remaining { get; set; }
    public int Invalid { get; set; }
    public int Degenerate { get; set; }
    public int Duplicates { get; set; }
    public int Welded { get; set; }
    public int Conflicts { get; set; }
    public int InvalidValues { get; set; }
    public int RepeatedNumbers { get; set; }
    public int OpenChains { get; set; }
    public int ClosedChains { get; set; }
    public int Branches { get; set; }
    public int ClosingEdges { get; set; }
    public int BoundaryEdges { get; set; }
    public int NonManifoldEdges { get; set; }
    public int Reoriented { get; set; }
    public int OrientationConflicts { get; set; }
    public int Intersections { get; set; }
    public int Components { get; set; }
    public int HolesFilled { get; set; }
    public bool ClosureRejected { get; set; }
    public double? Volume { get; set; }
    public string VolumeFailure { get; set; } = "";
    public List<LineSegment> DiagnosticEdges { get; } = new();
    public List<Point3D> DiagnosticPoints { get; } = new();
    public bool DiagnosticsLimited { get; set; }

    /// <summary>
    /// Records a diagnostic: an edge when b is given and finite, otherwise the point a alone.
    /// </summary>
    public void Mark(Point3D a, Point3D? b = null)
    {
        // The cap counts both lists together, so 10000 points leave no room for edges. Once it is
        // reached, later marks only set the flag.
        if (DiagnosticEdges.Count + DiagnosticPoints.Count >= 10000)
        {
            DiagnosticsLimited = true;
            return;
        }

        // A non-finite a is dropped entirely. A non-finite b makes the call fall back to recording
        // a as a point.
        if (!GeometryCleanup.Finite(a)) return;
        if (b is { } b2 && GeometryCleanup.Finite(b2))
            DiagnosticEdges.Add(new LineSegment { StartPoint = a, EndPoint = b2 });
        else
            DiagnosticPoints.Add(a);
    }
}
