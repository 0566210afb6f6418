/*
 * Smooths a triangle envelope in three stages. It splits every triangle into four through shared
 * edge midpoints, then builds edge and face adjacency to decide which vertices must stay fixed. It
 * then runs alternating shrink and inflate relaxation passes that undo any step that flips or
 * collapses a triangle. Vertices are pinned if they sit on non-manifold edges, join separate face
 * fans, or lie on an open rim (unless the rim is simple and preserveBoundary is false). Progress
 * goes to 10 after subdivision, to 20 after adjacency, and then climbs to 100 across the
 * relaxation iterations. The result is a copy of the source with new vertices, triangles and
 * level.
 */
using GarmeRen;

namespace GalvaRo.Blocks;

public static class BlockEnvelopeSmoother
{
    public static BlockEnvelopeResult Smooth(
        BlockEnvelopeResult source,
        int level = 3,
        bool preserveBoundary = true,
        CancellationToken cancellation = default,
        IProgress<int>? progress = null)
    {
        // Only levels 0 to 10 are accepted.
        if (level < 0 || level > 10)
            throw new ArgumentException("InvalidSmoothing");

        cancellation.ThrowIfCancellationRequested();
        // Level 0 or an empty mesh returns the same source instance, without subdivision.
        if (level == 0 || source.Triangles.Count == 0)
            return source;

        var vertices = new List<Point3D>(source.Vertices);
        // Each source triangle yields exactly four, so the capacity is known in advance; checked
        // throws OverflowException if the count times four exceeds int.
        var triangles = new List<BlockEnvelopeTriangle>(checked(source.Triangles.Count * 4));
        // Midpoints are keyed by the unordered vertex pair, so two triangles sharing an edge reuse
        // one midpoint vertex and the subdivided mesh stays connected.
        var midpoints = new Dictionary<(int, int), int>();
        // Returns the midpoint index, appending the vertex on first request; for A=(0,0,0) and
        // B=(2,4,6) it adds (1,2,3).
        int Mid(int a, int b)
        {
            var key = Key(a, b);
            if (midpoints.TryGetValue(key, out var index))
                return index;
            var A = vertices[a];
            var B = vertices[b];
            index = vertices.Count;
            vertices.Add(new Point3D(A.X + (B.X - A.X) / 2, A.Y + (B.Y - A.Y) / 2, A.Z + (B.Z - A.Z) / 2));
            midpoints.Add(key, index);
            return index;
        }
        foreach (var t in source.Triangles)
        {
            cancellation.ThrowIfCancellationRequested();
            // Midpoint subdivision preserves the source surface as its first triangle
            // layer. This avoids cutting off locally convex block geometry.
            var ab = Mid(t.A, t.B);
            var bc = Mid(t.B, t.C);
            var ca = Mid(t.C, t.A);
            // The three corner triangles and the centre triangle keep the source winding A→B→C, so
            // face normals keep their orientation.
            triangles.Add(new BlockEnvelopeTriangle(t.A, ab, ca, t.ColorArgb));
            triangles.Add(new BlockEnvelopeTriangle(ab, t.B, bc, t.ColorArgb));
            triangles.Add(new BlockEnvelopeTriangle(ca, bc, t.C, t.ColorArgb));
            triangles.Add(new BlockEnvelopeTriangle(ab, bc, ca, t.ColorArgb));
        }
        progress?.Report(10);

        // Per undirected edge, the first face, a later face and the face count; count 1 marks an
        // open rim, 2 an interior manifold edge, and above 2 a non-manifold edge.
        var edges = new Dictionary<(int, int), Edge>();
        void AddEdge(int a, int b, int face)
        {
            var key = Key(a, b);
            if (!edges.TryGetValue(key, out var existing)) { edges.Add(key, new Edge(face)); return; }
            // Edge is a class, so this mutation updates the stored entry; with more than two faces
            // Second holds the last one seen.
            existing.Second = face;
            existing.Count++;
        }
        // Sized after subdivision so midpoint vertices get their own lists.
        var faceLinks = new List<int>[vertices.Count];
        var neighbors = new List<int>[vertices.Count];
        var boundary = new List<int>[vertices.Count];
        for (int i = 0; i < vertices.Count; i++) { faceLinks[i] = new List<int>(); neighbors[i] = new List<int>(); boundary[i] = new List<int>(); }
        for (int i = 0; i < triangles.Count; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            var t = triangles[i];
            faceLinks[t.A].Add(i); faceLinks[t.B].Add(i); faceLinks[t.C].Add(i);
            AddEdge(t.A, t.B, i); AddEdge(t.B, t.C, i); AddEdge(t.C, t.A, i);
        }
        var pinned = new bool[vertices.Count];
        foreach (var ((a, b), edge) in edges)
        {
            cancellation.ThrowIfCancellationRequested();
            neighbors[a].Add(b); neighbors[b].Add(a);
            if (edge.Count > 2) { pinned[a] = true; pinned[b] = true; }
            if (edge.Count == 1) { boundary[a].Add(b); boundary[b].Add(a); }
        }
        // Faces are stamped with vertex+1, so the array never needs clearing between vertices and
        // 0 means unvisited.
        var visited = new int[triangles.Count];
        var queue = new List<int>();
        for (int vertex = 0; vertex < vertices.Count; vertex++)
        {
            cancellation.ThrowIfCancellationRequested();
            // Vertices referenced by no triangle are skipped and later stay put because they have
            // no neighbours.
            if (pinned[vertex] || faceLinks[vertex].Count == 0) continue;
            // Boundary vertices were introduced by subdivision. Keep a straight rim
            // by default instead of allowing subdivision bulges to sag across it.
            if (boundary[vertex].Count > 0 && (preserveBoundary || boundary[vertex].Count != 2)) { pinned[vertex] = true; continue; }
            // Flood-fills the faces around this vertex across manifold edges that touch it; if
            // fewer faces are reached than the vertex has, it joins separate fans (for example two
            // cones meeting at a tip) and is pinned.
            int stamp = vertex + 1;
            queue.Clear(); queue.Add(faceLinks[vertex][0]); visited[queue[0]] = stamp;
            for (int qi = 0; qi < queue.Count; qi++)
            {
                var t = triangles[queue[qi]];
                Push(t.A, t.B); Push(t.B, t.C); Push(t.C, t.A);
            }
            if (queue.Count != faceLinks[vertex].Count) pinned[vertex] = true;
            void Push(int a, int b)
            {
                // Only edges incident to the current vertex are crossed, keeping the fill inside
                // its one-ring.
                if (a != vertex && b != vertex) return;
                var edge = edges[Key(a, b)];
                if (edge.Count != 2) return;
                foreach (int face in new[] { edge.First, edge.Second })
                    if (visited[face] != stamp) { visited[face] = stamp; queue.Add(face); }
            }
        }
        progress?.Report(20);

        // current and candidate form a double buffer; a pass writes all of candidate before any
        // swap.
        var current = vertices.ToArray();
        var candidate = new Point3D[current.Length];
        // Reference normals come from the subdivided, unsmoothed positions and are not normalised.
        var originalNormals = triangles.Select(t => Cross(Sub(current[t.B], current[t.A]), Sub(current[t.C], current[t.A]))).ToArray();

        // Taubin smoothing alternates shrinking and inverse steps, removing
        // relief without repeatedly contracting the closed envelope.
        void Relax(double coefficient)
        {
            // Up to ten attempts per call, each halving the coefficient; if all fail, current is
            // left unchanged.
            for (int step = 0; step < 10; step++)
            {
                for (int i = 0; i < current.Length; i++)
                {
                    if ((i & 1023) == 0) cancellation.ThrowIfCancellationRequested();
                    var point = current[i];
                    // At a subdivided open-boundary vertex, averaging adjacent rim
                    // vertices preserves the projected straight edge. Ordinary
                    // vertices retain full mesh Laplacian smoothing.
                    var tangent = boundary[i].Count == 2 ? boundary[i] : neighbors[i];
                    // Pinned and isolated vertices are copied so candidate is fully written on
                    // every attempt.
                    if (pinned[i] || tangent.Count == 0) { candidate[i] = point; continue; }
                    double x = 0, y = 0, z = 0;
                    // Average over adjacent vertices so a large sample count does
                    // not enlarge the damping step used by this explicit smoother.
                    foreach (var n in tangent)
                    {
                        // Mean offset to the neighbours; a point at x=1 with neighbours at 0 and 4
                        // gets (−1+3)/2 = 1, and coefficient 0.5 moves it to 1.5.
                        x += (current[n].X - point.X) / tangent.Count;
                        y += (current[n].Y - point.Y) / tangent.Count;
                        z += (current[n].Z - point.Z) / tangent.Count;
                    }
                    candidate[i] = new Point3D(point.X + coefficient * x, point.Y + coefficient * y, point.Z + coefficient * z);
                }
                // Surface normals identify facet-order inversion without turning a
                // legitimate sideways bulge into a false collision.
                bool valid = true;
                for (int i = 0; i < triangles.Count; i++)
                {
                    if ((i & 1023) == 0) cancellation.ThrowIfCancellationRequested();
                    var t = triangles[i];
                    var normal = Cross(Sub(candidate[t.B], candidate[t.A]), Sub(candidate[t.C], candidate[t.A]));
                    var original = originalNormals[i];
                    // Rejects the whole attempt if any normal is non-finite or its projection onto
                    // the original falls to 1e-8 of the original's squared length or less, which
                    // catches flips and collapses.
                    if (!double.IsFinite(normal.X) || !double.IsFinite(normal.Y) || !double.IsFinite(normal.Z) || Dot(normal, original) <= Dot(original, original) * 1e-8)
                    { valid = false; break; }
                }
                // The swap reuses the old positions array as scratch for the next attempt.
                if (valid) { (current, candidate) = (candidate, current); return; }
                // Retries with 0.25, 0.125 and so on; the sign is kept, so inflate steps stay
                // inflate steps.
                coefficient *= 0.5;
            }
        }

        // Each iteration shrinks with 0.5 and then inflates with the slightly larger −0.53, which
        // offsets the net contraction.
        for (int iteration = 0; iteration < level * 2; iteration++)
        {
            Relax(0.5);
            Relax(-0.53);
            // For level 3 there are 6 iterations; the first reports 20 + 80·1/6 = 33 and the last
            // reports 100.
            progress?.Report(20 + (int)(80L * (iteration + 1) / (level * 2)));
        }
        cancellation.ThrowIfCancellationRequested();
        // Properties not named here are carried over from source.
        return source with { Vertices = current.ToList(), Triangles = triangles, SmoothingLevel = level };
    }

    /// <summary>
    /// Orders the pair so (a,b) and (b,a) give the same dictionary key.
    /// </summary>
    private static (int, int) Key(int a, int b) => a < b ? (a, b) : (b, a);
    private static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
    private static Point3D Cross(Point3D a, Point3D b) => new(a.Y*b.Z-a.Z*b.Y, a.Z*b.X-a.X*b.Z, a.X*b.Y-a.Y*b.X);
    private static double Dot(Point3D a, Point3D b) => a.X*b.X + a.Y*b.Y + a.Z*b.Z;
    /// <summary>
    /// A reference type so counts updated through TryGetValue persist in the dictionary.
    /// </summary>
    private sealed class Edge { public int First; public int Second; public int Count; public Edge(int face) { First = face; Second = -1; Count = 1; } }
}
