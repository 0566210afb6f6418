/*
 * Turns a list of possibly overlapping 3D segments into a planar set of non-crossing,
 * non-duplicated segments by working in X/Y only. Endpoints within Tolerance are merged into
 * shared nodes through a grid hash, and duplicate or zero-length edges are dropped. A sweep over
 * edges sorted by MinX then records, for each edge, every node that touches it and every proper
 * crossing point. Finally each edge is cut at its sorted nodes into output pieces, with duplicate
 * pieces removed.
 */
using RMFreeCore.Models;
using DalleTo;

namespace RMFreeCore.Geometry.Triangulation;

internal static class ConstrainedSegmentGraph
{
    /// <summary>
    /// One value serves as the node-merge radius, the grid cell size and the touch distance.
    /// </summary>
    private const double Tolerance = 1e-8;

    internal static List<TriSegment> Prepare(List<TriSegment> input, CancellationToken cancellation = default, IProgress<TriangulationProgress>? progress = null)
    {
        // Empty input returns an empty list before the Min calls, which would throw on an empty
        // sequence.
        if (input.Count == 0) return [];
        // Local coordinates are measured from the smallest input X and Y, so they and the bucket
        // keys are non-negative.
        double originX = input.Min(s => Math.Min(s.P0.X, s.P1.X));
        double originY = input.Min(s => Math.Min(s.P0.Y, s.P1.Y));
        var nodes = new List<Node>();
        var buckets = new Dictionary<(long X, long Y), List<int>>();
        var edges = new List<Edge>();
        var seen = new HashSet<(int A, int B)>();
        for (int i = 0; i < input.Count; i++)
        {
            // Cancellation and progress are checked once every 4096 inputs.
            if ((i & 4095) == 0)
            {
                cancellation.ThrowIfCancellationRequested();
                progress?.Report(new TriangulationProgress("Cleaning", i, input.Count));
            }
            int a = NodeFor(input[i].P0), b = NodeFor(input[i].P1);
            // Both endpoints merged into one node, so the segment has no length and is dropped.
            if (a == b) continue;
            var key = (Math.Min(a, b), Math.Max(a, b));
            // The key is order-free, so A→B and B→A count as one edge.
            if (seen.Add(key)) edges.Add(new Edge(a, b, edges.Count, nodes));
        }
        var ordered = edges.OrderBy(e => e.MinX).ToArray();
        long comparisonCount = 0;
        for (int i = 0; i < ordered.Length; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            if ((i & 255) == 0) progress?.Report(new TriangulationProgress("Cleaning", i, ordered.Length));
            var a = ordered[i];
            Point ap = nodes[a.A].Local, bp = nodes[a.B].Local;
            // Edges are sorted by MinX, so once a later edge starts beyond this one's MaxX, no
            // later edge can overlap it.
            for (int j = i + 1; j < ordered.Length && ordered[j].MinX <= a.MaxX + Tolerance; j++)
            {
                if ((comparisonCount++ & 4095) == 0) cancellation.ThrowIfCancellationRequested();
                var b = ordered[j];
                if (b.MinY > a.MaxY + Tolerance || b.MaxY < a.MinY - Tolerance) continue;
                // Touches are recorded before the shared-endpoint check, so an endpoint lying on
                // the middle of another edge still cuts it.
                AddTouch(a.A, b); AddTouch(a.B, b); AddTouch(b.A, a); AddTouch(b.B, a);
                if (a.A == b.A || a.A == b.B || a.B == b.A || a.B == b.B) continue;
                Point cp = nodes[b.A].Local, dp = nodes[b.B].Local;
                double o3 = GeometryPredicates.CounterClockwise(ap, bp, cp), o4 = GeometryPredicates.CounterClockwise(ap, bp, dp);
                double o1 = GeometryPredicates.CounterClockwise(cp, dp, ap), o2 = GeometryPredicates.CounterClockwise(cp, dp, bp);
                // Only strict crossings pass; collinear and endpoint-on-line cases are left to
                // AddTouch.
                if (Math.Sign(o3) == Math.Sign(o4) || Math.Sign(o1) == Math.Sign(o2) || o3 == 0 || o4 == 0 || o1 == 0 || o2 == 0) continue;
                // The signed areas scale with the distances of a's endpoints from line cd, so the
                // split gives the fraction along a; |o1|=1, |o2|=3 gives u=0.25.
                double u = Math.Abs(o1) / (Math.Abs(o1) + Math.Abs(o2));
                TriPoint aw = nodes[a.A].World, bw = nodes[a.B].World;
                double z = aw.Z + u * (bw.Z - aw.Z);
                // Z comes from whichever edge appeared earlier in the input, so the earlier
                // segment's height wins at a crossing.
                if (b.Order < a.Order)
                {
                    double sweepU = Math.Abs(o3) / (Math.Abs(o3) + Math.Abs(o4));
                    TriPoint cw = nodes[b.A].World, dw = nodes[b.B].World;
                    z = cw.Z + sweepU * (dw.Z - cw.Z);
                }
                int id = NodeFor(new TriPoint(aw.X + u * (bw.X - aw.X), aw.Y + u * (bw.Y - aw.Y), z));
                a.Cuts.Add(id); b.Cuts.Add(id);
            }
        }
        var outSegments = new List<TriSegment>();
        seen.Clear();
        foreach (var edge in edges)
        {
            cancellation.ThrowIfCancellationRequested();
            Point a = nodes[edge.A].Local, b = nodes[edge.B].Local;
            // Cuts always holds the edge's own endpoints, so sorting by projection runs from A at
            // 0 to B at 1.
            var sortedCuts = edge.Cuts.OrderBy(id => Ratio(nodes[id].Local, a, b)).ToArray();
            for (int i = 1; i < sortedCuts.Length; i++)
            {
                int p = sortedCuts[i - 1], q = sortedCuts[i];
                // Consecutive pieces that repeat a piece already emitted by another edge are
                // skipped.
                if (p == q || !seen.Add((Math.Min(p, q), Math.Max(p, q)))) continue;
                outSegments.Add(new TriSegment(nodes[p].World, nodes[q].World));
            }
        }
        return outSegments;

        int NodeFor(TriPoint world)
        {
            if (!double.IsFinite(world.X) || !double.IsFinite(world.Y) || !double.IsFinite(world.Z))
                throw new ArgumentException("Non-finite constrained surface coordinate.", nameof(input));
            double x = world.X - originX, y = world.Y - originY;
            // Cells are Tolerance wide, so any node within Tolerance lies in the 3×3 block around
            // this cell.
            long bx = (long)Math.Floor(x / Tolerance), by = (long)Math.Floor(y / Tolerance);
            int found = -1;
            double best = Tolerance * Tolerance;
            for (long xi = -1; xi <= 1; xi++)
                for (long yi = -1; yi <= 1; yi++)
                    if (buckets.TryGetValue((bx + xi, by + yi), out var ids))
                        foreach (int id in ids)
                        {
                            Point p = nodes[id].Local;
                            double d = (p.X - x) * (p.X - x) + (p.Y - y) * (p.Y - y);
                            // Keeps the nearest node within Tolerance.
                            if (d <= best) { best = d; found = id; }
                        }
            if (found >= 0) return found;
            int created = nodes.Count;
            nodes.Add(new Node(world, new Point(x, y)));
            if (!buckets.TryGetValue((bx, by), out var created_ids)) buckets[(bx, by)] = created_ids = [];
            created_ids.Add(created);
            return created;
        }
        // Adds a node to an edge's cuts when it lies within Tolerance of the edge between its
        // ends.
        void AddTouch(int id, Edge edge)
        {
            if (id == edge.A || id == edge.B) return;
            Point p = nodes[id].Local, a = nodes[edge.A].Local, b = nodes[edge.B].Local;
            double u = Ratio(p, a, b);
            if (u < 0 || u > 1) return;
            double dx = p.X - (a.X + u * (b.X - a.X)), dy = p.Y - (a.Y + u * (b.Y - a.Y));
            if (dx * dx + dy * dy <= Tolerance * Tolerance) edge.Cuts.Add(id);
        }
    }

    /// <summary>
    /// Projection parameter of p onto line a→b: 0 at a, 1 at b.
    /// </summary>
    internal static double Ratio(Point p, Point a, Point b)
    {
        double dx = b.X - a.X, dy = b.Y - a.Y; return ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy);
    }

    private sealed record Node(TriPoint World, Point Local);
    private sealed class Edge
    {
        /// <summary>
        /// Order is the insertion index; Cuts begins with both endpoints.
        /// </summary>
        public readonly int A, B, Order; public readonly HashSet<int> Cuts; public readonly double MinX, MaxX, MinY, MaxY;
        public Edge(int a, int b, int order, IReadOnlyList<Node> nodes) { A = a; B = b; Order = order; Cuts = [a, b]; MinX = Math.Min(nodes[a].Local.X, nodes[b].Local.X); MaxX = Math.Max(nodes[a].Local.X, nodes[b].Local.X); MinY = Math.Min(nodes[a].Local.Y, nodes[b].Local.Y); MaxY = Math.Max(nodes[a].Local.Y, nodes[b].Local.Y); }
    }
}
