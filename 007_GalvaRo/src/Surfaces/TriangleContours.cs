/*
 * Slices a triangle mesh with evenly spaced planes perpendicular to one axis and returns the cut
 * lines as segments. Generate cleans the faces and finds the range of level indices the mesh
 * spans. For each face and each level it touches, it records the cut as an edge in a per-level
 * dictionary, keyed by snapped endpoints so that neighbouring faces share entries. Faces lying
 * within a level plane add all three sides as coplanar edges. A final pass keeps crossing edges
 * and coplanar edges used by exactly one face, so shared interior sides of flat regions drop out
 * while their outline remains.
 */
using System.Diagnostics;

using GalvaRo.Lines;

using GarmeRen;

namespace GalvaRo.Surfaces;

public readonly record struct ContourProgress(int Processed, int Total);

public sealed class TriangleContourResult {

    public List<LineSegment> Segments { get; } = [];
    public int LevelCount { get; internal set; }

}

public static class TriangleContours {

    /// <summary>
    /// Returns the height along the axis normal to the plane: Z for XY, Y for XZ, X for YZ.
    /// </summary>
    public static double Coordinate(Point3D point, ContourPlane plane) =>
        plane switch {
            ContourPlane.XY => point.Z,
            ContourPlane.XZ => point.Y,
            ContourPlane.YZ => point.X,
            _ => throw new ArgumentOutOfRangeException(nameof(plane))
        };

    public static TriangleContourResult Generate(IReadOnlyList<ProjectionFace> input, ContourPlane plane,
        double interval, double origin, CancellationToken cancellation = default, IProgress<ContourProgress>? progress = null) {
        cancellation.ThrowIfCancellationRequested();
        if (!double.IsFinite(interval) || interval <= 0 || !double.IsFinite(origin)) {
            throw new ArgumentException("InvalidParameters");
        }
        // Probing with a default point makes an unknown plane value throw before any geometry
        // work.
        _ = Coordinate(default, plane);
        ProjectionFace[] faces = SurfaceGeometryCleanup.Faces(input, cancellation).Faces;
        if (faces.Length == 0) {
            throw new ArgumentException("EmptySource");
        }
        Point3D[] points = faces.SelectMany(f => new[] { f.A, f.B, f.C }).ToArray();
        Point3D anchor = new(points.Min(p => p.X), points.Min(p => p.Y), points.Min(p => p.Z));
        double span = Math.Max(points.Max(p => p.X) - anchor.X,
            Math.Max(points.Max(p => p.Y) - anchor.Y, points.Max(p => p.Z) - anchor.Z));
        // Example: interval 1 and span 1000 give min(1e-7, max(1e-8, 1e-7)) = 1e-7.
        double tolerance = Math.Min(interval * 1e-7, Math.Max(1e-8, span * 1e-10));
        double minimum = points.Min(p => Coordinate(p, plane));
        double maximum = points.Max(p => Coordinate(p, plane));
        // Levels sit at origin + k * interval with k >= 0 only, and the tolerance admits vertices
        // just off a level. Example: origin 0, interval 2, heights 3..9 give first = ceil(1.5) = 2
        // and last = floor(4.5) = 4, so elevations 4, 6 and 8.
        double first = Math.Max(0, Math.Ceiling((minimum - origin - tolerance) / interval));
        double last = Math.Floor((maximum - origin + tolerance) / interval);
        TriangleContourResult result = new();
        // No level in range, for example when the mesh lies wholly below origin, gives an empty
        // result with LevelCount 0.
        if (last < first) {
            return result;
        }
        // Allows at most 1,000,001 levels and caps the highest index at the fixed bound.
        if (!double.IsFinite(first) || !double.IsFinite(last) || last > 9_007_199_254_740_991 || last - first > 1_000_000) {
            throw new ArgumentException("TooManyLevels");
        }
        // SortedDictionary makes the final pass emit levels in ascending index order.
        SortedDictionary<long, Dictionary<(PointKey A, PointKey B), Edge>> levels = [];
        Stopwatch timer = Stopwatch.StartNew();
        for (int index = 0; index < faces.Length; index++) {
            cancellation.ThrowIfCancellationRequested();
            ProjectionFace face = faces[index];
            Point3D[] vertices = [face.A, face.B, face.C];
            double[] values = vertices.Select(p => Coordinate(p, plane)).ToArray();
            // Same formulas as the global range, applied to this face's heights and clamped to
            // that range.
            long levelFirst = (long)Math.Max(first,
                Math.Ceiling((values.Min() - origin - tolerance) / interval));
            long levelLast = (long)Math.Min(last,
                Math.Floor((values.Max() - origin + tolerance) / interval));
            for (long level = levelFirst; level <= levelLast; level++) {
                cancellation.ThrowIfCancellationRequested();
                double elevation = origin + level * interval;
                bool[] flat = values.Select(h => Math.Abs(h - elevation) <= tolerance).ToArray();
                // The whole face lies in the level plane, so its three sides are counted as
                // coplanar edges.
                if (flat.All(value => value)) {
                    add(vertices[0], vertices[1], true);
                    add(vertices[1], vertices[2], true);
                    add(vertices[2], vertices[0], true);
                    continue;
                }
                List<Point3D> intersections = new(3);
                // Snaps the point exactly onto the level and drops it if it is within tolerance of
                // one already found.
                void include(Point3D point) {
                    point = OnPlane(point, plane, elevation);
                    if (!intersections.Any(q => Near(point, q, tolerance))) {
                        intersections.Add(point);
                    }
                }
                for (int vertex = 0; vertex < 3; vertex++) {
                    if (flat[vertex]) {
                        include(vertices[vertex]);
                    }
                    int next = (vertex + 1) % 3;
                    // A strict side change between two off-plane vertices is interpolated
                    // linearly. Example: heights 0 and 10 at elevation 4 give factor 0.4.
                    if (!flat[vertex] && !flat[next] && (values[vertex] < elevation) != (values[next] < elevation)) {
                        double factor = (elevation - values[vertex]) / (values[next] - values[vertex]);
                        include(new(vertices[vertex].X + factor * (vertices[next].X - vertices[vertex].X),
                            vertices[vertex].Y + factor * (vertices[next].Y - vertices[vertex].Y),
                            vertices[vertex].Z + factor * (vertices[next].Z - vertices[vertex].Z)));
                    }
                }
                // A single point, where the plane only touches a vertex, yields nothing. Two
                // on-plane vertices yield their shared side, which is recorded as a crossing.
                if (intersections.Count == 2) {
                    add(intersections[0], intersections[1], false);
                }
                // Endpoints are ordered by key, so the same edge met from either direction maps to
                // one entry. The first face to add it keeps its coordinates.
                void add(Point3D a, Point3D b, bool coplanar) {
                    a = OnPlane(a, plane, elevation);
                    b = OnPlane(b, plane, elevation);
                    if (Near(a, b, tolerance)) {
                        return;
                    }
                    PointKey aKey = Key(a, anchor, tolerance), bKey = Key(b, anchor, tolerance);
                    if (aKey.CompareTo(bKey) > 0) {
                        (aKey, bKey) = (bKey, aKey);
                        (a, b) = (b, a);
                    }
                    if (!levels.TryGetValue(level, out Dictionary<(PointKey, PointKey), Edge>? bucket)) {
                        levels.Add(level, bucket = []);
                    }
                    if (!bucket.TryGetValue((aKey, bKey), out Edge? edge)) {
                        bucket.Add((aKey, bKey), edge = new(a, b));
                    }
                    if (coplanar) {
                        edge.CoplanarCount++;
                    } else {
                        edge.Crossing = true;
                    }
                }
            }
            if (timer.ElapsedMilliseconds >= 50 || index == faces.Length - 1) {
                progress?.Report(new(index + 1, faces.Length));
                timer.Restart();
            }
        }
        foreach (Dictionary<(PointKey A, PointKey B), Edge> bucket in levels.Values) {
            cancellation.ThrowIfCancellationRequested();
            int start = result.Segments.Count;
            foreach (Edge edge in bucket.Values) {
                // An edge shared by two flat faces is interior and is dropped unless some face
                // also crossed the plane there.
                if (edge.Crossing || edge.CoplanarCount == 1) {
                    result.Segments.Add(new() { StartPoint = edge.A, EndPoint = edge.B, LineWidth = 1 });
                }
            }
            // LevelCount counts only levels that produced at least one segment.
            if (result.Segments.Count > start) {
                result.LevelCount++;
            }
        }
        return result;
    }

    /// <summary>
    /// Per-axis box test rather than Euclidean distance.
    /// </summary>
    static bool Near(Point3D a, Point3D b, double e) =>
        Math.Abs(a.X - b.X) <= e && Math.Abs(a.Y - b.Y) <= e && Math.Abs(a.Z - b.Z) <= e;

    /// <summary>
    /// Replaces the normal-axis coordinate so that endpoints sit exactly on the level elevation.
    /// </summary>
    static Point3D OnPlane(Point3D p, ContourPlane plane, double value) {
        if (plane == ContourPlane.XY) {
            p.Z = value;
        } else if (plane == ContourPlane.XZ) {
            p.Y = value;
        } else {
            p.X = value;
        }
        return p;
    }

    /// <summary>
    /// Snaps to tolerance-sized cells measured from the mesh minimum corner. Math.Round rounds
    /// halves to even, so 2.5e-7 / 1e-7 gives 2.
    /// </summary>
    static PointKey Key(Point3D p, Point3D anchor, double e) =>
        new(Math.Round((p.X - anchor.X) / e), Math.Round((p.Y - anchor.Y) / e), Math.Round((p.Z - anchor.Z) / e));

    /// <summary>
    /// Orders keys lexicographically by X, then Y, then Z.
    /// </summary>
    readonly record struct PointKey(double X, double Y, double Z) : IComparable<PointKey> {
        public int CompareTo(PointKey other) =>
            X.CompareTo(other.X) is var x && x != 0 ? x :
            Y.CompareTo(other.Y) is var y && y != 0 ? y : Z.CompareTo(other.Z);
    }

    sealed class Edge(Point3D a, Point3D b) {
        public readonly Point3D A = a;
        public readonly Point3D B = b;
        /// <summary>
        /// Number of in-plane faces that contributed this side. Values above one mean an interior
        /// side.
        /// </summary>
        public int CoplanarCount;
        public bool Crossing;
    }

}
