// A small stand-in for the outside library CDT (constrained Delaunay triangulation): the triangulation that
// 001 DalleTo drives. Vertices go in by incremental insertion with Lawson flips, constraint edges by flipping
// away the edges they cross; an edge crossing a constraint already in place is split at a new vertex at the
// crossing (snapping). Only coordinates of type double are supported.
using CDT.Predicates;

namespace CDT
{
    public sealed class Triangulation<T>
    {
        // Internal vertex indices: 0 to 2 are the super triangle, input vertex i is i + 3, and vertices made by
        // snapping come after the input.
        private const int Super = 3;
        private readonly List<V2d<double>> points = new();
        private readonly List<int> corners = new();    // 3 per triangle, counter-clockwise
        private readonly List<int> neighbours = new(); // 3 per triangle: across edge i, from corner i to i + 1; -1 for none
        private readonly List<int> vertexTriangle = new();
        private readonly HashSet<Edge> fixedEdges = new();
        private readonly HashSet<Edge> originals = new();
        private readonly Dictionary<Edge, List<Edge>> pieces = new();
        private readonly Stack<(int, int)> pending = new();
        private int last;
        private uint random = 2463534242;
        private bool erased;

        public Triangulation(VertexInsertionOrder order, IntersectingConstraintEdges intersecting)
        {
            if (typeof(T) != typeof(double)) throw new NotSupportedException("Only double coordinates are supported.");
        }

        /// <summary>All vertices: the input in its order, then those made by snapping. Filled by the Erase methods.</summary>
        public ReadOnlyMemory<V2d<T>> Vertices { get; private set; }
        /// <summary>The triangles, counter-clockwise. Filled by the Erase methods.</summary>
        public ReadOnlyMemory<Triangle> Triangles { get; private set; }
        /// <summary>The constraint edges as they stand in the triangulation, split where they were snapped.</summary>
        public IReadOnlySet<Edge> FixedEdges { get; private set; } = new EdgeSet();
        /// <summary>For each fixed edge that is a piece of inserted edges, the inserted edges it lies on.</summary>
        public IReadOnlyDictionary<Edge, List<Edge>> PieceToOriginals { get; private set; } = new Dictionary<Edge, List<Edge>>();

        /// <summary>Inserts the vertices (once); they keep their order in Vertices.</summary>
        public void InsertVertices(IReadOnlyList<V2d<T>> vertices)
        {
            if (points.Count > 0 || erased) throw new InvalidOperationException("Vertices are inserted once.");
            var input = (IReadOnlyList<V2d<double>>)vertices;
            if (input.Count == 0) return;
            double minX = input.Min(p => p.X), maxX = input.Max(p => p.X), minY = input.Min(p => p.Y), maxY = input.Max(p => p.Y);
            double cx = (minX + maxX) / 2, cy = (minY + maxY) / 2, size = Math.Max(Math.Max(maxX - minX, maxY - minY), 1) * 1000;
            // The super triangle lies far out, so that it seldom takes a triangle from the convex hull.
            points.Add(new V2d<double>(cx - size, cy - size));
            points.Add(new V2d<double>(cx + size, cy - size));
            points.Add(new V2d<double>(cx, cy + size));
            vertexTriangle.AddRange(new[] { 0, 0, 0 });
            NewTriangle();
            SetTriangle(0, 0, 1, 2, -1, -1, -1);
            points.AddRange(input);
            for (int i = 0; i < input.Count; i++) vertexTriangle.Add(-1);
            // Auto order: the medians of a k-d tree, level by level, each search starting at its parent's
            // triangle, so that the walks stay short and no long front of points builds up.
            var order = Enumerable.Range(0, input.Count).ToArray();
            var ranges = new Queue<(int From, int To, int Parent)>();
            ranges.Enqueue((0, input.Count, -1));
            while (ranges.Count > 0)
            {
                var (from, to, parent) = ranges.Dequeue();
                if (from >= to) continue;
                var range = new ArraySegment<int>(order, from, to - from);
                bool wide = range.Max(i => input[i].X) - range.Min(i => input[i].X) >= range.Max(i => input[i].Y) - range.Min(i => input[i].Y);
                Array.Sort(order, from, to - from, Comparer<int>.Create((i, j) => wide ? input[i].X.CompareTo(input[j].X) : input[i].Y.CompareTo(input[j].Y)));
                int middle = (from + to) / 2, vertex = order[middle] + Super;
                if (parent >= 0) last = vertexTriangle[parent];
                var (triangle, edge) = Locate(points[vertex]);
                AddVertex(vertex, triangle, edge);
                ranges.Enqueue((from, middle, vertex));
                ranges.Enqueue((middle + 1, to, vertex));
            }
        }

        /// <summary>Inserts constraint edges (indices of the input vertices); crossing edges are split at their crossing.</summary>
        public void InsertEdges(IReadOnlyList<Edge> edges)
        {
            if (erased) throw new InvalidOperationException("The triangulation was already erased.");
            foreach (var edge in edges)
            {
                var original = new Edge(edge.V1 + Super, edge.V2 + Super);
                originals.Add(original);
                InsertEdge(original.V1, original.V2, new List<Edge> { original });
            }
        }

        /// <summary>Removes the triangles that touch the super triangle, leaving the convex hull.</summary>
        public void EraseSuperTriangle() => Erase(Enumerable.Range(0, TriangleCount).Where(t => Corner(t, 0) < Super || Corner(t, 1) < Super || Corner(t, 2) < Super));

        /// <summary>Removes the triangles reached from the super triangle without crossing a constraint edge.</summary>
        public void EraseOuterTriangles()
        {
            var outer = new bool[TriangleCount];
            var stack = new Stack<int>(Enumerable.Range(0, TriangleCount).Where(t => Corner(t, 0) < Super || Corner(t, 1) < Super || Corner(t, 2) < Super));
            while (stack.Count > 0)
            {
                int t = stack.Pop();
                if (outer[t]) continue;
                outer[t] = true;
                for (int i = 0; i < 3; i++)
                {
                    int next = neighbours[3 * t + i];
                    if (next >= 0 && !outer[next] && !fixedEdges.Contains(new Edge(Corner(t, i), Corner(t, i + 1)))) stack.Push(next);
                }
            }
            Erase(Enumerable.Range(0, TriangleCount).Where(t => outer[t]));
        }

        private void Erase(IEnumerable<int> removed)
        {
            if (erased) throw new InvalidOperationException("The triangulation was already erased.");
            erased = true;
            var drop = new HashSet<int>(removed);
            Triangles = Enumerable.Range(0, TriangleCount).Where(t => !drop.Contains(t))
                .Select(t => new Triangle(Corner(t, 0) - Super, Corner(t, 1) - Super, Corner(t, 2) - Super)).ToArray();
            Vertices = (ReadOnlyMemory<V2d<T>>)(object)new ReadOnlyMemory<V2d<double>>(points.Skip(Super).ToArray());
            var set = new EdgeSet();
            foreach (var edge in fixedEdges) set.Add(Outside(edge));
            FixedEdges = set;
            PieceToOriginals = pieces.ToDictionary(p => Outside(p.Key), p => p.Value.Select(Outside).ToList());
        }

        private static Edge Outside(Edge edge) => new(edge.V1 - Super, edge.V2 - Super);

        private int TriangleCount => corners.Count / 3;

        private int Corner(int t, int i) => corners[3 * t + i % 3];

        private int IndexOf(int t, int vertex) => corners[3 * t] == vertex ? 0 : corners[3 * t + 1] == vertex ? 1 : 2;

        private int Orient(int a, int b, int c) => Orient(points[a], points[b], points[c]);

        private static int Orient(V2d<double> a, V2d<double> b, V2d<double> c) => Math.Sign(PredicatesAdaptive.Orient2d(a.X, a.Y, b.X, b.Y, c.X, c.Y));

        private int NewTriangle()
        {
            corners.AddRange(new[] { -1, -1, -1 });
            neighbours.AddRange(new[] { -1, -1, -1 });
            return TriangleCount - 1;
        }

        private void SetTriangle(int t, int a, int b, int c, int ab, int bc, int ca)
        {
            corners[3 * t] = a; corners[3 * t + 1] = b; corners[3 * t + 2] = c;
            neighbours[3 * t] = ab; neighbours[3 * t + 1] = bc; neighbours[3 * t + 2] = ca;
            vertexTriangle[a] = vertexTriangle[b] = vertexTriangle[c] = last = t;
        }

        // Points triangle t's link across the edge it shares with from over to to.
        private void Relink(int t, int from, int to)
        {
            if (t < 0) return;
            for (int i = 0; i < 3; i++) if (neighbours[3 * t + i] == from) neighbours[3 * t + i] = to;
        }

        // The triangle holding p, and the edge p lies on (-1 inside). A walk from the last triangle made, trying
        // the edges from a random one so that it cannot cycle.
        private (int Triangle, int Edge) Locate(V2d<double> p)
        {
            int t = last;
            while (true)
            {
                random ^= random << 13; random ^= random >> 17; random ^= random << 5;
                int first = (int)(random % 3), edge = -1, zeros = 0, next = -1;
                for (int k = 0; k < 3 && next < 0; k++)
                {
                    int i = (first + k) % 3;
                    int o = Orient(points[Corner(t, i)], points[Corner(t, i + 1)], p);
                    if (o < 0) next = neighbours[3 * t + i];
                    else if (o == 0) { edge = i; zeros++; }
                }
                if (next < 0)
                {
                    if (zeros > 1) throw new ArgumentException("Duplicate vertex.");
                    return (t, edge);
                }
                t = next;
            }
        }

        // Puts vertex into triangle t, on its edge when edge is not -1, then restores the Delaunay property.
        private void AddVertex(int vertex, int t, int edge)
        {
            int i = edge < 0 ? 0 : edge;
            int a = Corner(t, i), b = Corner(t, i + 1), c = Corner(t, i + 2);
            int ab = neighbours[3 * t + i], bc = neighbours[3 * t + (i + 1) % 3], ca = neighbours[3 * t + (i + 2) % 3];
            int t1 = NewTriangle(), t2 = NewTriangle();
            SetTriangle(t, a, b, vertex, ab, t1, t2);
            SetTriangle(t1, b, c, vertex, bc, t2, t);
            SetTriangle(t2, c, a, vertex, ca, t, t1);
            Relink(bc, t, t1);
            Relink(ca, t, t2);
            pending.Push((b, c));
            pending.Push((c, a));
            if (edge < 0)
            {
                pending.Push((a, b));
            }
            else
            {
                // On edge a-b the triangle a, b, vertex is flat: flipping a-b away leaves four triangles.
                int d = Corner(ab, IndexOf(ab, a) + 1);
                Flip(t, 0);
                pending.Push((a, d));
                pending.Push((d, b));
                var split = new Edge(a, b);
                if (fixedEdges.Contains(split)) SplitFixed(split, vertex);
            }
            Legalize();
        }

        // Replaces fixed edge a-b by its two pieces through vertex; they keep the inserted edges a-b lay on.
        private void SplitFixed(Edge edge, int vertex)
        {
            var from = pieces.TryGetValue(edge, out var list) ? list : new List<Edge>();
            if (originals.Contains(edge)) from.Add(edge);
            fixedEdges.Remove(edge);
            pieces.Remove(edge);
            Fix(edge.V1, vertex, from);
            Fix(vertex, edge.V2, from);
        }

        private void Fix(int a, int b, List<Edge> from)
        {
            var edge = new Edge(a, b);
            fixedEdges.Add(edge);
            foreach (var original in from)
            {
                if (original == edge) continue;
                if (!pieces.TryGetValue(edge, out var list)) pieces.Add(edge, list = new List<Edge>());
                if (!list.Contains(original)) list.Add(original);
            }
        }

        // Edge i of t (a to b) becomes the other diagonal of the quadrilateral it forms with its neighbour:
        // t becomes a, d, c and the neighbour d, b, c.
        private void Flip(int t, int i)
        {
            int a = Corner(t, i), b = Corner(t, i + 1), c = Corner(t, i + 2);
            int u = neighbours[3 * t + i], j = IndexOf(u, b);
            int d = Corner(u, j + 2);
            int bc = neighbours[3 * t + (i + 1) % 3], ca = neighbours[3 * t + (i + 2) % 3];
            int ad = neighbours[3 * u + (j + 1) % 3], db = neighbours[3 * u + (j + 2) % 3];
            SetTriangle(t, a, d, c, ad, u, ca);
            SetTriangle(u, d, b, c, db, bc, t);
            Relink(ad, u, t);
            Relink(bc, t, u);
        }

        // Lawson flips: each pending edge that is not fixed and fails the empty-circle test is flipped.
        private void Legalize()
        {
            while (pending.Count > 0)
            {
                var (x, y) = pending.Pop();
                if (fixedEdges.Contains(new Edge(x, y))) continue;
                var (t, i) = FindEdge(x, y);
                int u = t < 0 ? -1 : neighbours[3 * t + i];
                if (u < 0) continue;
                int a = Corner(t, i), b = Corner(t, i + 1), c = Corner(t, i + 2), d = Corner(u, IndexOf(u, b) + 2);
                if (PredicatesAdaptive.InCircle(points[a].X, points[a].Y, points[b].X, points[b].Y, points[c].X, points[c].Y, points[d].X, points[d].Y) <= 0) continue;
                Flip(t, i);
                pending.Push((a, d));
                pending.Push((d, b));
                pending.Push((b, c));
                pending.Push((c, a));
            }
        }

        // The triangles around vertex, counter-clockwise where it is inside, from both sides where it is on the border.
        private IEnumerable<int> Around(int vertex)
        {
            int start = vertexTriangle[vertex], t = start;
            do
            {
                yield return t;
                t = neighbours[3 * t + (IndexOf(t, vertex) + 2) % 3];
            }
            while (t >= 0 && t != start);
            if (t >= 0) yield break;
            for (t = neighbours[3 * start + IndexOf(start, vertex)]; t >= 0; t = neighbours[3 * t + IndexOf(t, vertex)]) yield return t;
        }

        // A triangle with edge a-b and the index of that edge in it, or -1.
        private (int Triangle, int Edge) FindEdge(int a, int b)
        {
            // The super triangle's corners have many triangles around them.
            if (a < Super) (a, b) = (b, a);
            foreach (int t in Around(a))
            {
                int i = IndexOf(t, a);
                if (Corner(t, i + 1) == b) return (t, i);
                if (Corner(t, i + 2) == b) return (t, (i + 2) % 3);
            }
            return (-1, -1);
        }

        // Makes a-b a fixed edge: split at vertices on it and at fixed edges it crosses. from holds the
        // inserted edges that a-b lies on.
        private void InsertEdge(int a, int b, List<Edge> from)
        {
            while (a != b)
            {
                // The triangle at a that the segment leaves a through, with the edge p-q it crosses there
                // (p right of a to b, q left); or a vertex on the segment next to a.
                int t = -1, p = -1, q = -1, next = -1;
                foreach (int s in Around(a))
                {
                    int i = IndexOf(s, a), v1 = Corner(s, i + 1), v2 = Corner(s, i + 2);
                    if (v1 == b || v2 == b) { next = b; break; }
                    int o1 = Orient(a, b, v1), o2 = Orient(a, b, v2);
                    if (o1 == 0 && Ahead(a, b, v1)) { next = v1; break; }
                    if (o2 == 0 && Ahead(a, b, v2)) { next = v2; break; }
                    if (o1 < 0 && o2 > 0) { t = s; p = v1; q = v2; break; }
                }
                if (next >= 0)
                {
                    Fix(a, next, from);
                    a = next;
                    continue;
                }
                if (t < 0) throw new InvalidOperationException("No triangle at the edge's start.");
                // Walks along the segment and gathers the edges it crosses, up to b or a vertex on it.
                var crossed = new List<(int, int)>();
                while (next < 0)
                {
                    if (fixedEdges.Contains(new Edge(p, q)))
                    {
                        next = Snap(t, p, q, a, b);
                        InsertEdge(a, next, from);
                        crossed = null;
                        break;
                    }
                    crossed.Add((p, q));
                    int u = neighbours[3 * t + IndexOf(t, p)];
                    int r = Corner(u, IndexOf(u, p) + 1);
                    int o = r == b ? 0 : Orient(a, b, r);
                    if (o == 0) next = r;
                    else if (o < 0) p = r;
                    else q = r;
                    t = u;
                }
                if (crossed != null) FlipAway(a, next, crossed, from);
                a = next;
            }
        }

        private bool Ahead(int a, int b, int v) =>
            (points[v].X - points[a].X) * (points[b].X - points[a].X) + (points[v].Y - points[a].Y) * (points[b].Y - points[a].Y) > 0;

        // Makes a-b an edge by flipping the edges it crosses (a flip waits while its quadrilateral is not
        // convex), then flips the new edges back to Delaunay where they fail the empty-circle test.
        private void FlipAway(int a, int b, List<(int, int)> crossed, List<Edge> from)
        {
            var queue = new Queue<(int, int)>(crossed);
            var made = new List<(int, int)>();
            while (queue.Count > 0)
            {
                var (x, y) = queue.Dequeue();
                var (t, i) = FindEdge(x, y);
                int u = neighbours[3 * t + i];
                int p = Corner(t, i), q = Corner(t, i + 1), c = Corner(t, i + 2), d = Corner(u, IndexOf(u, q) + 2);
                if (Orient(c, d, p) * Orient(c, d, q) >= 0)
                {
                    queue.Enqueue((x, y));
                    continue;
                }
                Flip(t, i);
                if (c != a && c != b && d != a && d != b && Orient(a, b, c) * Orient(a, b, d) < 0) queue.Enqueue((c, d));
                else made.Add((c, d));
            }
            Fix(a, b, from);
            foreach (var edge in made) pending.Push(edge);
            Legalize();
        }

        // The segment a-b crosses fixed edge p-q (an edge of t, from p to q): a new vertex at the crossing
        // splits p-q. It must fall on p-q or inside one of the two triangles beside it.
        private int Snap(int t, int p, int q, int a, int b)
        {
            var (pa, pb, pp, pq) = (points[a], points[b], points[p], points[q]);
            double op = PredicatesAdaptive.Orient2d(pa.X, pa.Y, pb.X, pb.Y, pp.X, pp.Y);
            double oq = PredicatesAdaptive.Orient2d(pa.X, pa.Y, pb.X, pb.Y, pq.X, pq.Y);
            double s = op / (op - oq);
            var x = new V2d<double>(pp.X + s * (pq.X - pp.X), pp.Y + s * (pq.Y - pp.Y));
            int side = Orient(pp, pq, x);
            int u = side >= 0 ? t : neighbours[3 * t + IndexOf(t, p)];
            int i = IndexOf(u, side >= 0 ? p : q);
            // Edge i of u is p-q; the vertex must lie strictly inside u's other two edges.
            if (Orient(points[Corner(u, i + 1)], points[Corner(u, i + 2)], x) <= 0 || Orient(points[Corner(u, i + 2)], points[Corner(u, i)], x) <= 0)
            {
                throw new InvalidEdgeSplitVertexException("The crossing of two constraint edges falls outside the triangles beside them.");
            }
            int vertex = points.Count;
            points.Add(x);
            vertexTriangle.Add(-1);
            if (side != 0) SplitFixed(new Edge(p, q), vertex);
            AddVertex(vertex, u, side == 0 ? i : -1);
            return vertex;
        }
    }

    /// <summary>The set type of FixedEdges.</summary>
    internal sealed class EdgeSet : HashSet<Edge>, IReadOnlySet<Edge>
    {
    }
}
