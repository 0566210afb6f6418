/*
 * Builds a flat envelope around a set of closed footprint rings. The rings' edges are triangulated
 * together, and a triangle is kept when it is compact enough or its centroid lies inside a
 * footprint. The outer boundaries of the kept triangles are traced into rings, each thinned by
 * Simplify and split into convex parts by ConvexPieces. The detail setting scales both the keep
 * threshold and the thinning tolerance from the median footprint size. All work uses coordinates
 * shifted by the first footprint point, and output points take that point's Z.
 */
using GarmeRen;
using DalleTo;

namespace GalvaRo.Earthworks.BenchedSurface;

internal static class OreContourEnvelope
{
    /// <summary>
    /// An empty list is returned as is; an ArgumentException is thrown when a boundary cannot be
    /// traced or no ring survives.
    /// </summary>
    internal static IReadOnlyList<Point3D[]> Build(IReadOnlyList<Point3D[]> footprints, OreEnvelopeDetail detail, CancellationToken token)
    {
        if (footprints.Count == 0)
        {
            return footprints;
        }

        // Median of each footprint's larger bounding extent: extents 2, 10 and 4 sort to 2, 4, 10,
        // and index 3/2 = 1 picks 4; an even count takes the upper middle.
        var dz = footprints.Select(f => Math.Max(f.Max(v => v.X) - f.Min(v => v.X), f.Max(v => v.Y) - f.Min(v => v.Y))).Order().ElementAt(footprints.Count / 2);
        // With dz = 4, Balanced gives guard 12 and tolerance 4; any other detail value falls to
        // 1.5 and 0.5 times dz.
        var guard = dz * detail switch { OreEnvelopeDetail.Balanced => 3, OreEnvelopeDetail.Smooth => 5, _ => 1.5 };
        var tolerance = dz * detail switch { OreEnvelopeDetail.Balanced => 1, OreEnvelopeDetail.Smooth => 2, _ => 0.5 };
        var origin = footprints[0][0];
        var polygon = new Polygon();
        // Keys are exact shifted coordinates, so a corner shared by two footprints becomes one
        // vertex and one mesh index.
        var points = new Dictionary<(double X, double Y), Vertex>();
        foreach (var footprint in footprints)
        {
            token.ThrowIfCancellationRequested();
            var vertices = footprint.Select(p =>
            {
                var key = (p.X - origin.X, p.Y - origin.Y);
                if (!points.TryGetValue(key, out var value))
                {
                    value = new Vertex(key.Item1, key.Item2);
                    points.Add(key, value);
                    polygon.Add(value);
                }
                return value;
            }).ToArray();
            for (var i = 0; i < vertices.Length; i++)
            {
                polygon.Add(new Segment(vertices[i], vertices[(i + 1) % vertices.Length], 0));
            }
        }
        var work = polygon.Triangulate(true, token);
        // Indexes line up with the triangle face indexes, and every point is flattened to the
        // origin's Z.
        var meshPoints = work.Vertices.Select(v => new Point3D(v.X + origin.X, v.Y + origin.Y, origin.Z)).ToArray();
        // Sorting by MinX lets the centroid search below stop at the first box that starts right
        // of the centroid.
        var indexes = footprints.Select(f => (MinX: f.Min(p => p.X), MaxX: f.Max(p => p.X), MinY: f.Min(p => p.Y), MaxY: f.Max(p => p.Y), Ring: new OrderedPolyline3D(f, true))).OrderBy(v => v.MinX).ToArray();
        var triangles = new List<(int A, int B, int C)>();
        foreach (var face in work.Triangles)
        {
            token.ThrowIfCancellationRequested();
            var a = meshPoints[face.A];
            var b = meshPoints[face.B];
            var c = meshPoints[face.C];
            var area = OreBlockEnvelope.Cross(a, b, c);
            if (Math.Abs(area) < 1e-12)
            {
                continue;
            }
            var centroid = new Point3D(a.X + (b.X - a.X + (c.X - a.X)) / 3.0, a.Y + (b.Y - a.Y + (c.Y - a.Y)) / 3.0, origin.Z);
            var product = Distance2(a, b) * Distance2(b, c) * Distance2(c, a);
            // The product of squared edge lengths over 4·area² equals the squared circumradius
            // when Cross yields twice the signed area, so compact triangles pass without a
            // containment test.
            var removable = product / (4.0 * area * area) <= guard * guard;
            if (!removable)
            {
                foreach (var candidate in indexes)
                {
                    if (candidate.MinX > centroid.X)
                    {
                        break;
                    }
                    if (centroid.X > candidate.MaxX || centroid.Y < candidate.MinY || centroid.Y > candidate.MaxY || !OreBlockEnvelope.Contains(candidate.Ring, centroid))
                    {
                        continue;
                    }
                    removable = true;
                    break;
                }
            }
            if (removable)
            {
                // Swapping B and C gives every kept triangle a positive Cross, so neighbouring
                // triangles hold a shared edge in opposite directions.
                triangles.Add(area > 0 ? (face.A, face.B, face.C) : (face.A, face.C, face.B));
            }
        }

        // Add throws if two kept triangles claim the same directed edge.
        var owners = new Dictionary<(int From, int To), int>();
        for (var i = 0; i < triangles.Count; i++)
        {
            var t = triangles[i];
            owners.Add((t.A, t.B), i);
            owners.Add((t.B, t.C), i);
            owners.Add((t.C, t.A), i);
        }
        // A directed edge whose reverse has no owner lies on the outline of the kept region.
        var unresolved = owners.Keys.Where(e => !owners.ContainsKey((e.To, e.From))).ToHashSet();
        var components = new List<Point3D[]>();
        while (unresolved.Count > 0)
        {
            token.ThrowIfCancellationRequested();
            var start = unresolved.First();
            var edge = start;
            var ring = new List<Point3D>();
            do
            {
                if (!unresolved.Remove(edge))
                {
                    throw new ArgumentException("Ore.Unresolved");
                }
                ring.Add(meshPoints[edge.From]);
                // From boundary edge (From, To), the walk pivots around To, stepping across each
                // triangle that owns the reverse edge until it reaches an edge with no triangle on
                // its far side.
                var triangle = owners[edge];
                var from = edge.To;
                var to = Third(triangles[triangle], edge.From, from);
                for (var steps = 1; owners.TryGetValue((to, from), out triangle); steps++)
                {
                    // More pivots than there are triangles means the fan around the vertex never
                    // closes.
                    if (steps > triangles.Count)
                    {
                        throw new ArgumentException("Ore.Unresolved");
                    }
                    var previous = to;
                    to = Third(triangles[triangle], previous, from);
                }
                edge = (from, to);
            }
            while (edge != start);
            // Only rings with positive SignedArea are kept, so rings traced with the opposite
            // winding are dropped.
            if (ring.Count >= 3 && !(PolylineOffsetEngine.SignedArea(new OrderedPolyline3D(ring, true)) <= 0))
            {
                components.Add(Simplify(ring.ToArray(), tolerance, token));
            }
        }
        if (components.Count == 0)
        {
            throw new ArgumentException("Ore.Unresolved");
        }
        return components.SelectMany(c => ConvexPieces(c, token)).ToArray();
    }

    private static IEnumerable<Point3D[]> ConvexPieces(Point3D[] ring, CancellationToken token)
    {
        // A ring with no turn below -1e-8 is already convex and comes back whole.
        if (Enumerable.Range(0, ring.Length).All(i => OreBlockEnvelope.Cross(ring[(i + ring.Length - 1) % ring.Length], ring[i], ring[(i + 1) % ring.Length]) >= -1e-8))
        {
            return [ring];
        }
        var origin = ring[0];
        var polygon = new Polygon();
        var vertices = ring.Select(p => new Vertex(p.X - origin.X, p.Y - origin.Y)).ToArray();
        foreach (var vertex in vertices) polygon.Add(vertex);
        for (var i = 0; i < vertices.Length; i++) polygon.Add(new Segment(vertices[i], vertices[(i + 1) % vertices.Length], 0));
        // Face indexes are used directly as ring positions, which follows the order the vertices
        // were added.
        var pieces = polygon.Triangulate(false, token).Triangles.Select(f => new[] { f.A, f.B, f.C }).ToList();
        bool changed;
        do
        {
            changed = false;
            for (var i = 0; i < pieces.Count && !changed; i++)
            {
                for (var j = i + 1; j < pieces.Count && !changed; j++)
                {
                    token.ThrowIfCancellationRequested();
                    var edges = new HashSet<(int From, int To)>();
                    var shared = 0;
                    // Directed edges of both pieces are collected, and each edge whose reverse is
                    // already present cancels it; triangles [0,1,2] and [0,2,3] cancel 1 pair and
                    // leave 0→1, 1→2, 2→3, 3→0.
                    foreach (var edge in new[] { pieces[i], pieces[j] }.SelectMany((p, k) => p.Select((n, m) => (From: n, To: p[(m + 1) % p.Length]))))
                    {
                        if (edges.Remove((edge.To, edge.From))) shared++; else edges.Add(edge);
                    }
                    // Pieces sharing no edge, or whose union reuses a vertex as an edge start,
                    // cannot form one simple loop.
                    if (shared == 0 || edges.Select(e => e.From).Distinct().Count() != edges.Count) continue;
                    var links = edges.ToDictionary(e => e.From, e => e.To);
                    var start = links.Keys.Min();
                    var current = start;
                    var ids = new List<int>();
                    do
                    {
                        ids.Add(current);
                    }
                    while (links.TryGetValue(current, out current) && current != start && ids.Count <= edges.Count);
                    // The walk must return to its start after visiting every remaining edge, and
                    // no turn may be reflex beyond -1e-8; otherwise the pair stays apart.
                    if (current == start && ids.Count == edges.Count && !Enumerable.Range(0, ids.Count).Any(k => OreBlockEnvelope.Cross(ring[ids[(k + ids.Count - 1) % ids.Count]], ring[ids[k]], ring[ids[(k + 1) % ids.Count]]) < -1e-8))
                    {
                        pieces[i] = ids.ToArray();
                        pieces.RemoveAt(j);
                        // After a merge both loops stop and the scan restarts, since the indexes
                        // have shifted.
                        changed = true;
                    }
                }
            }
        }
        while (changed);
        return pieces.Select(part => part.Select(i => ring[i]).ToArray()).ToArray();
    }

    /// <summary>
    /// Returns the vertex of f that is neither a nor b: f = (4, 7, 9) with a = 7 and b = 4 yields
    /// 9.
    /// </summary>
    private static int Third((int A, int B, int C) f, int a, int b)
    {
        if (f.A == a || f.A == b) return f.B == a || f.B == b ? f.C : f.B;
        return f.A;
    }

    private static Point3D[] Simplify(Point3D[] original, double tolerance, CancellationToken token)
    {
        var n = original.Length;
        var count = n;
        // The prev and next arrays form a circular linked list over the live vertices, so removing
        // one only relinks its neighbours.
        var prev = Enumerable.Range(0, n).Select(i => (i + n - 1) % n).ToArray();
        var next = Enumerable.Range(0, n).Select(i => (i + 1) % n).ToArray();
        var removed = new bool[n];
        var queue = new Queue<int>(Enumerable.Range(0, n));
        while (queue.TryDequeue(out var index))
        {
            token.ThrowIfCancellationRequested();
            if (removed[index] || count <= 3)
            {
                continue;
            }
            var a = prev[index];
            var b = next[index];
            var p = original[a];
            var q = original[b];
            var bridge = Math.Sqrt(Distance2(p, q));
            // Only vertices whose turn Cross(p, vertex, q) is at most 1e-9 are candidates; a
            // degenerate bridge is skipped.
            if (bridge < 1e-8 || OreBlockEnvelope.Cross(p, original[index], q) > 1e-9)
            {
                continue;
            }
            var visible = true;
            // Every original vertex between a and b, earlier removed ones included, must stay
            // within the band from slightly below line p→q to tolerance above it, scaled by the
            // bridge length.
            for (var i = (a + 1) % n; i != b; i = (i + 1) % n)
            {
                var offset = OreBlockEnvelope.Cross(p, q, original[i]);
                if (offset < -1e-8 * bridge || offset > tolerance * bridge)
                {
                    visible = false;
                    break;
                }
            }
            // The new edge p–q must not cross any live edge that touches none of a, index or b.
            for (var i = 0; i < n && visible; i++)
            {
                if (removed[i])
                {
                    continue;
                }
                var j = next[i];
                if (i != a && i != index && j != a && j != b && i != b && OreBlockEnvelope.Intersection(p, q, original[i], original[j], out _, out _))
                {
                    visible = false;
                }
            }
            if (!visible)
            {
                continue;
            }
            removed[index] = true;
            next[a] = b;
            prev[b] = a;
            count--;
            // Both neighbours are queued again because their turns and bridges changed.
            queue.Enqueue(a);
            queue.Enqueue(b);
        }
        return Enumerable.Range(0, n).Where(i => !removed[i]).Select(i => original[i]).ToArray();
    }

    /// <summary>
    /// Squared distance in X and Y only; Z is ignored.
    /// </summary>
    private static double Distance2(Point3D a, Point3D b) => (a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y);
}
