/*
 * Smooths a triangle mesh by alternately pulling each free vertex toward the mean of its edge
 * neighbours and then pushing it away, while keeping chosen vertices fixed and rejecting steps
 * that flip or collapse faces. Smooth first welds vertices with identical coordinates, shifts them
 * so the first welded vertex is at zero, and builds an edge table from the triangles. That table
 * decides which vertices are pinned: boundary, non-manifold, constraint-covered and split-fan
 * vertices, the last found by a union-find over triangle corners. A compressed neighbour list then
 * drives the Move steps, which share the current and candidate buffers and swap them when a step
 * is accepted. ConstraintIndex is a segment bounding-volume tree, queried once per edge, that
 * tests whether constraint segments cover that edge end to end.
 */
using GarmeRen;
using System.Runtime.CompilerServices;

namespace GalvaRo.Surfaces;

/// <summary>Taubin λ/μ smoothing of an unweighted umbrella Laplacian.</summary>
public static class TaubinMeshSmoother
{
    /// <summary>
    /// Intensity must lie in 1 to 10 or Smooth throws. Each unit adds two passes, so the default of
    /// 3 runs six passes of two Move steps each.
    /// </summary>
    public sealed record Options(
        int Intensity = 3,
        bool PreserveBoundary = true,
        bool PreserveConstraints = true);

    public sealed record Source(
        TriVertex[] Vertices,
        Triangle[] Triangles,
        LineSegment[] Constraints);

    /// <summary>
    /// MovedVertices counts source vertices, so each welded duplicate counts separately.
    /// PinnedVertices counts welded vertices. LimitedSteps counts Move steps that had to shrink
    /// their coefficient or gave up.
    /// </summary>
    public sealed record Result(
        TriVertex[] Vertices,
        Triangle[] Triangles,
        int MovedVertices,
        int BoundaryEdges,
        int ConstraintEdges,
        int PinnedVertices,
        int LimitedSteps);

    /// <summary>
    /// Incident faces of one edge. First is the first face seen and Second the latest one, so
    /// Second names the other face only when Count is exactly 2.
    /// </summary>
    private sealed class Edge(int face)
    {
        public readonly int First = face;
        public int Second = -1;
        public int Count = 1;
    }

    /// <summary>
    /// Tests whether an edge lies along the union of constraint segments, within a tolerance.
    /// </summary>
    private sealed class ConstraintIndex
    {
        private sealed class Node
        {
            public Point3D Min;
            public Point3D Max;
            public Node? Left, Right;
            /// <summary>
            /// Start and Count give the node's range in the reordered segments array.
            /// </summary>
            public int Start, Count;
        }

        private readonly LineSegment[] segments;
        private readonly Node? root;
        private readonly double tolerance;

        public ConstraintIndex(LineSegment[] input, List<Point3D> vertices, CancellationToken token)
        {
            Point3D min = new(vertices.Min(p => p.X), vertices.Min(p => p.Y),
                vertices.Min(p => p.Z));
            Point3D max = new(vertices.Max(p => p.X), vertices.Max(p => p.Y),
                vertices.Max(p => p.Z));
            // Tolerance scales with the largest extent of the mesh's bounding box but never drops
            // below 1e-8; an extent of 1000 gives 1e-7.
            tolerance = Math.Max(1e-8, Math.Max(max.X - min.X,
                Math.Max(max.Y - min.Y, max.Z - min.Z)) * 1e-10);
            List<LineSegment> buffer = [];
            foreach (var segment in input)
            {
                token.ThrowIfCancellationRequested();
                // Segments with non-finite ends, zero length, or a box that misses the padded mesh
                // box are dropped before the tree is built.
                if (Finite(segment.StartPoint) && Finite(segment.EndPoint) &&
                    Dot(Sub(segment.EndPoint, segment.StartPoint),
                        Sub(segment.EndPoint, segment.StartPoint)) > 0 &&
                    Overlap(min, max, Min(segment), Max(segment)))
                    buffer.Add(segment);
            }
            segments = buffer.ToArray();
            // With no usable segment, root stays null and Covers returns false for every edge.
            if (segments.Length != 0) root = Build(0, segments.Length, token);
        }

        private static Point3D Min(LineSegment s) => new(Math.Min(s.StartPoint.X, s.EndPoint.X),
            Math.Min(s.StartPoint.Y, s.EndPoint.Y), Math.Min(s.StartPoint.Z, s.EndPoint.Z));
        private static Point3D Max(LineSegment s) => new(Math.Max(s.StartPoint.X, s.EndPoint.X),
            Math.Max(s.StartPoint.Y, s.EndPoint.Y), Math.Max(s.StartPoint.Z, s.EndPoint.Z));

        /// <summary>
        /// Box overlap test padded by tolerance on every axis, so boxes that nearly touch still
        /// count as overlapping.
        /// </summary>
        private bool Overlap(Point3D a, Point3D b, Point3D c, Point3D d)
            => a.X <= d.X + tolerance && b.X >= c.X - tolerance &&
               a.Y <= d.Y + tolerance && b.Y >= c.Y - tolerance &&
               a.Z <= d.Z + tolerance && b.Z >= c.Z - tolerance;

        /// <summary>
        /// Sorts the range segments[start, start + count) in place, so each node only records a
        /// range into the reordered array.
        /// </summary>
        private Node Build(int start, int count, CancellationToken token)
        {
            token.ThrowIfCancellationRequested();
            Point3D min = Min(segments[start]), max = Max(segments[start]);
            for (int i = start + 1; i < start + count; i++)
            {
                Point3D a = Min(segments[i]), b = Max(segments[i]);
                min = new Point3D(Math.Min(min.X, a.X), Math.Min(min.Y, a.Y), Math.Min(min.Z, a.Z));
                max = new Point3D(Math.Max(max.X, b.X), Math.Max(max.Y, b.Y), Math.Max(max.Z, b.Z));
            }
            Node node = new() { Min = min, Max = max, Start = start, Count = count };
            // Ranges of eight or fewer segments become leaves.
            if (count <= 8) return node;
            Point3D extent = Sub(max, min);
            // Splits on the axis of largest extent, with X winning ties, at the median of the
            // segment midpoints; 20 segments split into 10 and 10, and 9 split into 4 and 5.
            int axis = extent.X >= extent.Y && extent.X >= extent.Z ? 0 : extent.Y >= extent.Z ? 1 : 2;
            double Center(LineSegment s) => axis switch
            {
                0 => s.StartPoint.X * .5 + s.EndPoint.X * .5,
                1 => s.StartPoint.Y * .5 + s.EndPoint.Y * .5,
                _ => s.StartPoint.Z * .5 + s.EndPoint.Z * .5,
            };
            Array.Sort(segments, start, count, Comparer<LineSegment>.Create((a, b) => Center(a).CompareTo(Center(b))));
            int half = count / 2;
            node.Left = Build(start, half, token);
            node.Right = Build(start + half, count - half, token);
            return node;
        }

        /// <summary>
        /// True when the segments lying on the line through a and b, within tolerance, cover the
        /// span from a to b with no gap wider than tolerance. Callers pass distinct welded
        /// positions, so length2 is positive.
        /// </summary>
        public bool Covers(Point3D a, Point3D b)
        {
            if (root == null) return false;
            Point3D min = new(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, b.Z));
            Point3D max = new(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, b.Z));
            Point3D delta = Sub(b, a);
            double length2 = Dot(delta, delta);
            // Tolerance converted to the edge's 0 to 1 parameter scale; an edge of length 2 with
            // tolerance 1e-7 gives 5e-8.
            double span = tolerance / Math.Sqrt(length2);
            List<(double Start, double End)>? spans = null;
            Visit(root);
            if (spans == null) return false;
            spans.Sort((x, y) => x.Start.CompareTo(y.Start));
            // Sweeps the spans in start order. A start beyond reached plus span leaves a gap and
            // fails, and the sweep succeeds once reached is within span of 1. Spans [0, 0.6] and
            // [0.55, 1] cover the edge; [0, 0.4] and [0.5, 1] do not.
            double reached = 0;
            foreach (var item in spans)
            {
                if (item.Start > reached + span) return false;
                reached = Math.Max(reached, item.End);
                if (reached >= 1 - span) return true;
            }
            return false;

            void Visit(Node n)
            {
                if (!Overlap(min, max, n.Min, n.Max)) return;
                // Inner nodes always have both children, so only leaves test segments.
                if (n.Left != null) { Visit(n.Left); Visit(n.Right!); return; }
                for (int i = n.Start; i < n.Start + n.Count; i++)
                {
                    LineSegment s = segments[i];
                    // Endpoint parameters along the edge; s1 is smaller than s0 when the segment
                    // runs the other way.
                    double s0 = Dot(Sub(s.StartPoint, a), delta) / length2;
                    double s1 = Dot(Sub(s.EndPoint, a), delta) / length2;
                    // Both endpoints must lie within tolerance of the edge's line, so crossing or
                    // skew segments add no span.
                    if (!Close(s.StartPoint, s0) || !Close(s.EndPoint, s1)) continue;
                    // Clipped to the edge's 0 to 1 range. A collinear segment wholly outside the
                    // edge gives pieceEnd below pieceStart and is skipped.
                    double pieceStart = Math.Max(0, Math.Min(s0, s1));
                    double pieceEnd = Math.Min(1, Math.Max(s0, s1));
                    if (pieceEnd >= pieceStart)
                        (spans ??= []).Add((pieceStart, pieceEnd));
                }
            }
            bool Close(Point3D p, double t)
            {
                Point3D closest = Sub(p, new Point3D(a.X + t * delta.X, a.Y + t * delta.Y,
                    a.Z + t * delta.Z));
                return Dot(closest, closest) <= tolerance * tolerance;
            }
        }
    }

    /// <summary>
    /// Orders a vertex pair so both directions of an edge share one dictionary key.
    /// </summary>
    private static (int, int) Key(int a, int b) => a < b ? (a, b) : (b, a);
    private static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
    private static Point3D Cross(Point3D a, Point3D b) => new(a.Y * b.Z - a.Z * b.Y,
        a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
    private static double Dot(Point3D a, Point3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
    private static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);

    /// <summary>
    /// Throws ArgumentException for an intensity outside 1 to 10, no triangles, non-finite
    /// positions, out-of-range indices or degenerate triangles. Progress reports 10, then 25, then
    /// up to 95 over the passes, and 100 at the end.
    /// </summary>
    public static Result Smooth(Source source, Options options, CancellationToken cancellation = default,
        IProgress<int>? progress = null)
    {
        if (options.Intensity is < 1 or > 10) throw new ArgumentException("InvalidIntensity");
        cancellation.ThrowIfCancellationRequested();
        if (source.Triangles.Length == 0) throw new ArgumentException("EmptySource");
        List<Point3D> vertices = [];
        int[] remap = new int[source.Vertices.Length];
        // Welds vertices whose coordinates are exactly equal; remap maps each source index to its
        // welded index.
        Dictionary<(double X, double Y, double Z), int> unique = [];
        for (int i = 0; i < remap.Length; i++)
        {
            // Cancellation is checked once every 4096 items here and in the later loops.
            if ((i & 4095) == 0) cancellation.ThrowIfCancellationRequested();
            Point3D position = source.Vertices[i].Position;
            if (!Finite(position)) throw new ArgumentException("InvalidGeometry");
            var key = (position.X, position.Y, position.Z);
            if (!unique.TryGetValue(key, out int mapped))
            {
                mapped = vertices.Count;
                vertices.Add(position);
                unique.Add(key, mapped);
            }
            remap[i] = mapped;
        }
        if (vertices.Count == 0) throw new ArgumentException("InvalidGeometry");
        // Positions are stored relative to the first welded vertex, and that offset is added back
        // when the output is written.
        Point3D origin = vertices[0];
        Point3D[] current = vertices.Select(p => Sub(p, origin)).ToArray();
        Point3D[] original = (Point3D[])current.Clone();
        Point3D[] candidate = new Point3D[current.Length];
        bool[] pinned = new bool[current.Length];
        // corners holds three welded vertex indices per triangle, so corner k belongs to triangle
        // k / 3. parents is a union-find over these corners, where a negative value marks a root
        // and holds its negated set size.
        int[] corners = new int[source.Triangles.Length * 3];
        int[] parents = new int[corners.Length];
        Array.Fill(parents, -1);
        Dictionary<(int A, int B), Edge> edges = [];
        // Unnormalised face normals from the starting positions; every Move step compares against
        // these.
        Point3D[] normals = new Point3D[source.Triangles.Length];
        for (int i = 0; i < source.Triangles.Length; i++)
        {
            if ((i & 4095) == 0) cancellation.ThrowIfCancellationRequested();
            Triangle triangle = source.Triangles[i];
            if (triangle.V0 < 0 || triangle.V0 >= remap.Length || triangle.V1 < 0 ||
                triangle.V1 >= remap.Length || triangle.V2 < 0 || triangle.V2 >= remap.Length)
                throw new ArgumentException("InvalidGeometry");
            int a = remap[triangle.V0], b = remap[triangle.V1], c = remap[triangle.V2];
            corners[i * 3] = a; corners[i * 3 + 1] = b; corners[i * 3 + 2] = c;
            Point3D normal = Cross(Sub(current[b], current[a]), Sub(current[c], current[a]));
            // A triangle that repeats a welded vertex or has zero area makes the whole call fail
            // instead of being skipped.
            if (a == b || b == c || c == a || !Finite(normal) || Dot(normal, normal) <= 0)
                throw new ArgumentException("InvalidGeometry");
            normals[i] = normal;
            AddEdge(a, b, i);
            AddEdge(b, c, i);
            AddEdge(c, a, i);
        }
        progress?.Report(10);
        int[] degree = new int[current.Length];
        int boundary = 0;
        ConstraintIndex? constraintIndex = options.PreserveConstraints
            ? new ConstraintIndex(source.Constraints, vertices, cancellation)
            : null;
        int constraintEdges = 0;
        int edgeCount = 0;
        // Each unique edge adds one to the degree of both its ends, so degree is the number of
        // distinct neighbours.
        foreach (var ((a, b), edge) in edges)
        {
            if (edgeCount++ % 4096 == 0) cancellation.ThrowIfCancellationRequested();
            degree[a]++;
            degree[b]++;
            if (edge.Count == 1)
            {
                boundary++;
                if (options.PreserveBoundary) pinned[a] = pinned[b] = true;
            }
            // Edges shared by more than two faces pin their ends whatever the options are.
            if (edge.Count > 2) pinned[a] = pinned[b] = true;
            // Constraints are tested on untranslated positions, the same space the index was built
            // in.
            if (constraintIndex?.Covers(vertices[a], vertices[b]) == true)
            {
                constraintEdges++;
                pinned[a] = pinned[b] = true;
            }
            // Only edges with exactly two faces join corners, linking each endpoint's corners
            // across the edge.
            if (edge.Count == 2)
            {
                Connect(a, edge);
                Connect(b, edge);
            }
        }
        int[] orientation = new int[current.Length];
        Array.Fill(orientation, -1);
        // After the unions, a vertex whose corners fall in more than one set has a fan that is not
        // joined through two-face edges, such as two cones meeting at a point, and that vertex is
        // pinned.
        for (int i = 0; i < corners.Length; i++)
        {
            if ((i & 8191) == 0) cancellation.ThrowIfCancellationRequested();
            int vertex = corners[i], parent = Find(i);
            if (orientation[vertex] < 0) orientation[vertex] = parent;
            else if (orientation[vertex] != parent) pinned[vertex] = true;
        }
        int[] offsets = new int[current.Length + 1];
        // Prefix sums of degree give each vertex a slice of adjacent; checked makes an overflowing
        // total throw instead of wrapping.
        for (int i = 0; i < current.Length; i++) offsets[i + 1] = checked(offsets[i] + degree[i]);
        int[] adjacent = new int[offsets[^1]];
        // fill is a per-vertex write cursor that starts at each slice's offset. Each cursor ends
        // at the next offset because degree counted the same edges.
        int[] fill = (int[])offsets.Clone();
        foreach (var (a, b) in edges.Keys)
        {
            adjacent[fill[a]++] = b;
            adjacent[fill[b]++] = a;
        }
        progress?.Report(25);
        int limited = 0;
        // Each pass applies a positive step and then a slightly larger negative one, so most of
        // the shrinkage from the first step is undone by the second.
        for (int pass = 0; pass < options.Intensity * 2; pass++)
        {
            Move(0.5);
            Move(-0.53);
            // Progress rises linearly from 25 to 95; with intensity 3 the first pass reports 36.
            progress?.Report(25 + (int)(70L * (pass + 1) / (options.Intensity * 2)));
        }
        // Output starts as a copy of the source vertices, so unmoved vertices and every field
        // other than Position are kept.
        TriVertex[] output = (TriVertex[])source.Vertices.Clone();
        int moved = 0;
        for (int i = 0; i < output.Length; i++)
        {
            if ((i & 4095) == 0) cancellation.ThrowIfCancellationRequested();
            int mapped = remap[i];
            // A vertex is written only if it is free and its position changed. Every source
            // duplicate of a welded vertex gets the same new position and counts toward moved.
            if (!pinned[mapped] && !current[mapped].Equals(original[mapped]))
            {
                output[i].Position = new Point3D(origin.X + current[mapped].X,
                    origin.Y + current[mapped].Y, origin.Z + current[mapped].Z);
                moved++;
            }
        }
        cancellation.ThrowIfCancellationRequested();
        progress?.Report(100);
        return new(output, (Triangle[])source.Triangles.Clone(), moved, boundary,
            constraintEdges,
            pinned.Count(p => p), limited);

        // Records face as using edge x to y. A third or later face overwrites Second but still
        // increments Count.
        void AddEdge(int x, int y, int face)
        {
            var key = Key(x, y);
            if (edges.TryGetValue(key, out Edge? edge))
            {
                edge.Second = face;
                edge.Count++;
            }
            else edges.Add(key, new Edge(face));
        }
        // Returns the root corner and halves the path on the way up by pointing each visited
        // corner at its grandparent.
        int Find(int x)
        {
            while (parents[x] >= 0)
            {
                if (parents[parents[x]] >= 0) parents[x] = parents[parents[x]];
                x = parents[x];
            }
            return x;
        }
        void Union(int a, int b)
        {
            a = Find(a);
            b = Find(b);
            if (a == b) return;
            // Union by size: roots hold negated sizes, so the more negative root belongs to the
            // larger set and stays the root.
            if (parents[a] > parents[b]) (a, b) = (b, a);
            parents[a] += parents[b];
            parents[b] = a;
        }
        // Finds the corner of vertex id in each of the edge's two faces and merges the two
        // corners. Both faces contain id, so the scans stay inside their triangles.
        void Connect(int id, Edge edge)
        {
            int first = edge.First * 3, second = edge.Second * 3;
            while (corners[first] != id) first++;
            while (corners[second] != id) second++;
            Union(first, second);
        }
        // One smoothing step with retries. It tries the coefficient, then halves it up to nine
        // times (0.5, 0.25, and so on) and accepts the first candidate in which no face turns
        // against its original normal.
        void Move(double coefficient)
        {
            for (int multiplier = 0; multiplier < 10; multiplier++)
            {
                for (int i = 0; i < current.Length; i++)
                {
                    if ((i & 4095) == 0) cancellation.ThrowIfCancellationRequested();
                    Point3D p = current[i];
                    // Pinned and isolated vertices are copied unchanged so that candidate is
                    // complete before validation.
                    if (pinned[i] || degree[i] == 0) { candidate[i] = p; continue; }
                    double x = 0, y = 0, z = 0;
                    for (int j = offsets[i]; j < offsets[i + 1]; j++)
                    {
                        Point3D n = current[adjacent[j]];
                        x += n.X - p.X;
                        y += n.Y - p.Y;
                        z += n.Z - p.Z;
                    }
                    // Moves the vertex by coefficient times its mean offset to the neighbours;
                    // with coefficient 0.5 and neighbours averaging 2 units away along X, the
                    // vertex moves 1 unit.
                    candidate[i] = new Point3D(p.X + coefficient * x / degree[i],
                        p.Y + coefficient * y / degree[i], p.Z + coefficient * z / degree[i]);
                }
                bool valid = true;
                for (int i = 0; i < normals.Length; i++)
                {
                    if ((i & 4095) == 0) cancellation.ThrowIfCancellationRequested();
                    int k = i * 3;
                    Point3D a = candidate[corners[k]], b = candidate[corners[k + 1]], c = candidate[corners[k + 2]];
                    Point3D normal = Cross(Sub(b, a), Sub(c, a));
                    Point3D original = normals[i];
                    // Rejects a face if its normal is not finite, or if the normal's projection on
                    // the original normal is at or below 1e-8 of that normal's squared length.
                    // This catches both flipped and nearly collapsed faces.
                    if (!Finite(normal) || Dot(normal, original) <= Dot(original, original) * 1e-8)
                    { valid = false; break; }
                }
                // Swapping keeps both arrays alive: the accepted candidate becomes current, and
                // the old positions become the next scratch buffer.
                if (valid)
                {
                    (current, candidate) = (candidate, current);
                    if (multiplier > 0) limited++;
                    return;
                }
                coefficient *= .5;
            }
            // After ten rejected attempts, current is left unchanged and the step still counts as
            // limited.
            limited++;
        }
    }
}
