/*
 * Snaps each surface point that lies within a tolerance of an earlier point onto that earlier
 * point. It then drops non-finite, collapsed and repeated edges or triangles, keeping the first
 * copy of each in input order. Segments and Faces each build a fresh PointMap, which turns
 * coordinates into vertex indices, and the degeneracy and duplicate checks work on those indices.
 * Kept geometry is rewritten to the stored vertex positions. Both methods return the survivors
 * with counts of each kind of rejection and of snapped points.
 */
using GarmeRen;
using GalvaRo.Lines;
using System.Threading;

namespace GalvaRo.Surfaces;

/// <summary>Counts of corrections made while preparing a survey surface.</summary>
public sealed record GeometryCleanupReport(int Duplicates, int Degenerate, int Invalid, int UnifiedCoordinates);
/// <summary>Edges after validation, degeneracy, duplicate and consistency cleanup.</summary>
public sealed record CleanedSurfaceSegments(List<LineSegment> Segments, GeometryCleanupReport Report);
/// <summary>Surface faces after validation, degeneracy, duplicate and consistency cleanup.</summary>
public sealed record CleanedSurfaceFaces(GalvaRo.Lines.ProjectionFace[] Faces, GeometryCleanupReport Report);

/// <summary>Cleans surface geometry while preserving the first representative of each undirected duplicate.</summary>
public static class SurfaceGeometryCleanup
{
    /// <summary>
    /// An edge whose two endpoints snap to the same vertex counts as degenerate, and an edge whose
    /// index pair matches an earlier one in either direction counts as a duplicate.
    /// </summary>
    public static CleanedSurfaceSegments Segments(IEnumerable<LineSegment> source,
        CancellationToken cancellation = default, double tolerance = 1e-8)
    {
        ValidateTolerance(tolerance);
        cancellation.ThrowIfCancellationRequested();
        var points = new PointMap(tolerance);
        var lines = new HashSet<(int,int)>();
        var result = new List<LineSegment>();
        int duplicates = 0, degenerate = 0, invalid = 0;
        foreach (var line in source)
        {
            cancellation.ThrowIfCancellationRequested();
            if (!Finite(line.StartPoint) || !Finite(line.EndPoint)) { invalid++; continue; }
            int a = points.Add(line.StartPoint), b = points.Add(line.EndPoint);
            if (a == b) { degenerate++; continue; }
            if (!lines.Add((Math.Min(a, b), Math.Max(a, b)))) { duplicates++; continue; }
            // Copies the edge and replaces its endpoints with the stored vertices, so the snapped
            // endpoints of neighbouring edges become exactly equal.
            var edge = line; edge.StartPoint = points.Vertices[a]; edge.EndPoint = points.Vertices[b];
            result.Add(edge);
        }
        return new(result, new(duplicates, degenerate, invalid, points.Corrections));
    }

    /// <summary>
    /// invalidIndices seeds the invalid count, so rejections found before this call appear in the
    /// report. rejectedFace receives the zero-based position of each invalid or degenerate face and
    /// acceptedFace the position of each kept one; duplicates trigger neither callback.
    /// </summary>
    public static CleanedSurfaceFaces Faces(IEnumerable<GalvaRo.Lines.ProjectionFace> source,
        CancellationToken cancellation = default, int invalidIndices = 0, double tolerance = 1e-8,
        Action<int>? rejectedFace = null, Action<int>? acceptedFace = null)
    {
        ValidateTolerance(tolerance);
        cancellation.ThrowIfCancellationRequested();
        var points = new PointMap(tolerance);
        var triangles = new HashSet<(int,int,int)>();
        var result = new List<GalvaRo.Lines.ProjectionFace>();
        int duplicates = 0, degenerate = 0, invalid = invalidIndices;
        int faceIndex = -1;
        foreach (var face in source)
        {
            faceIndex++;
            cancellation.ThrowIfCancellationRequested();
            if (!Finite(face.A) || !Finite(face.B) || !Finite(face.C)) { invalid++; rejectedFace?.Invoke(faceIndex); continue; }
            int a = points.Add(face.A), b = points.Add(face.B), c = points.Add(face.C);
            var p0 = points.Vertices[a]; var p1 = points.Vertices[b]; var p2 = points.Vertices[c];
            if (a == b || b == c || c == a || Degenerate(p0,p1,p2,tolerance)) { degenerate++; rejectedFace?.Invoke(faceIndex); continue; }
            int min = Math.Min(a,Math.Min(b,c)), max = Math.Max(a,Math.Max(b,c));
            // With three distinct indices, XOR-ing all three with min and max leaves the middle
            // one, e.g. (7,2,5) gives 7^2^5^2^7 = 5 and the key (2,5,7); because the key is sorted
            // it ignores winding, so a reversed face counts as a duplicate.
            if (!triangles.Add((min, a ^ b ^ c ^ min ^ max, max))) { duplicates++; continue; }
            result.Add(new(p0,p1,p2));
            acceptedFace?.Invoke(faceIndex);
        }
        return new(result.ToArray(), new(duplicates, degenerate, invalid, points.Corrections));
    }

    private static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);
    /// <summary>
    /// Rejects NaN, infinite, zero and negative tolerances before any input is read.
    /// </summary>
    private static void ValidateTolerance(double tolerance)
    { if (!double.IsFinite(tolerance) || tolerance <= 0) throw new ArgumentOutOfRangeException(nameof(tolerance)); }
    /// <summary>
    /// Compares the squared cross product with tolerance² times the longer of AB and AC, which
    /// rejects the face when the remaining vertex lies within tolerance of the line along that
    /// longer edge; e.g. A=(0,0,0), B=(1,0,0), C=(0.5,1e-9,0) gives cross length 1e-9, squared
    /// 1e-18, below 1e-16·1, so the face is degenerate at tolerance 1e-8.
    /// </summary>
    private static bool Degenerate(Point3D a, Point3D b, Point3D c, double tolerance)
    {
        double ux=b.X-a.X, uy=b.Y-a.Y, uz=b.Z-a.Z, vx=c.X-a.X, vy=c.Y-a.Y, vz=c.Z-a.Z;
        double cx=uy*vz-uz*vy, cy=uz*vx-ux*vz, cz=ux*vy-uy*vx;
        return cx*cx+cy*cy+cz*cz <= tolerance*tolerance*Math.Max(ux*ux+uy*uy+uz*uz, vx*vx+vy*vy+vz*vz);
    }

    /// <summary>
    /// Buckets vertices into cubic cells of side tolerance, keyed by floored offsets from the first
    /// added point; a match lies within one tolerance on each axis, so it can only be in the 27
    /// cells around the new point's cell.
    /// </summary>
    private sealed class PointMap
    {
        private readonly double tolerance;
        public readonly List<Point3D> Vertices = new();
        public int Corrections { get; private set; }
        private Point3D origin;
        private readonly Dictionary<(double,double,double), List<int>> cells = new();
        public PointMap(double tolerance) => this.tolerance = tolerance;
        public int Add(Point3D p)
        {
            if (Vertices.Count == 0) origin = p;
            double cx = Math.Floor((p.X-origin.X)/tolerance), cy = Math.Floor((p.Y-origin.Y)/tolerance), cz = Math.Floor((p.Z-origin.Z)/tolerance);
            for (int dx=-1;dx<=1;dx++) for (int dy=-1;dy<=1;dy++) for (int dz=-1;dz<=1;dz++)
                if (cells.TryGetValue((cx+dx,cy+dy,cz+dz), out var ids)) foreach (int id in ids)
                {
                    var q = Vertices[id];
                    if (Math.Abs(p.X-q.X) <= tolerance && Math.Abs(p.Y-q.Y) <= tolerance && Math.Abs(p.Z-q.Z) <= tolerance)
                    {
                        // Returns the first match in scan order, not necessarily the nearest, and
                        // counts a correction only when the coordinates differ; e.g. at tolerance
                        // 1e-8, a point 0.9e-8 from a stored one along x reuses its index and adds
                        // one correction.
                        if (p.X != q.X || p.Y != q.Y || p.Z != q.Z) Corrections++; return id;
                    }
                }
            if (!cells.TryGetValue((cx,cy,cz), out var owner)) cells.Add((cx,cy,cz), owner = new());
            // A new vertex keeps its own coordinates and becomes a snapping target for later
            // points.
            int index = Vertices.Count; Vertices.Add(p); owner.Add(index); return index;
        }
    }
}
