/*
 * Turns loose constraint segments into a clean planar set: points within tolerance are merged, and
 * each edge is split wherever another edge's endpoint lies near it or where two edges properly
 * cross. Prepare snaps every source vertex through a grid lookup, then builds edges sorted by
 * MinX. It sweeps pairs whose boxes overlap within tolerance, gathering cut point IDs in each
 * edge's Cuts set, and finally exports the pieces between consecutive cuts. The cuts and new
 * points are shared mutable state between the sweep and the export, so the sweep must finish
 * first.
 */
using CDT;

namespace DalleTo
{
    internal static class PlanarArrangement
    {
        /// <summary>
        /// Source must be non-empty (Min throws otherwise) and tolerance positive; segment keys
        /// index into source, while returned keys index into the returned Vertices.
        /// </summary>
        internal static (List<Vertex> Vertices, Dictionary<CDT.Edge, int> Constraints) Prepare(List<Vertex> source, Dictionary<CDT.Edge, int> segments, double tolerance, CancellationToken token)
        {
            var ox = source.Min(p => p.X);
            var oy = source.Min(p => p.Y);
            var points = new List<Vertex>();
            // Grid cells of side tolerance, measured from the lower-left corner of the input,
            // mapping to indices into points.
            var buckets = new Dictionary<(long X, long Y), List<int>>();
            var map = new int[source.Count];

            // Any point within tolerance lies in this cell or one of its eight neighbours, so a
            // 3×3 search suffices; the first match wins, making merging order-dependent. Example
            // with tolerance 0.5 and ox 0: x=1.2 falls in cell 2, and a stored point at x=0.9
            // (cell 1) is found via i=-1.
            int Id(Vertex vertex)
            {
                long xid = (long)Math.Floor((vertex.X - ox) / tolerance);
                long yid = (long)Math.Floor((vertex.Y - oy) / tolerance);
                for (int i = -1; i <= 1; i++)
                {
                    for (int j = -1; j <= 1; j++)
                    {
                        if (buckets.TryGetValue((xid + i, yid + j), out var bucket))
                        {
                            foreach (var id in bucket)
                            {
                                double dx = points[id].X - vertex.X;
                                double dy = points[id].Y - vertex.Y;
                                if (dx * dx + dy * dy <= tolerance * tolerance)
                                {
                                    return id;
                                }
                            }
                        }
                    }
                }
                int nid = points.Count;
                points.Add(vertex);
                if (!buckets.TryGetValue((xid, yid), out var list))
                {
                    buckets[(xid, yid)] = list = new List<int>();
                }
                list.Add(nid);
                return nid;
            }

            // Duplicate or near-duplicate source vertices end up sharing one map entry.
            for (int index = 0; index < map.Length; index++)
            {
                token.ThrowIfCancellationRequested();
                map[index] = Id(source[index]);
            }

            // Segments whose ends merged into one point are dropped; sorting by MinX lets the
            // sweep stop early. Duplicate segments stay separate edges and are reconciled at
            // export.
            var edges = segments.Where(s => map[s.Key.V1] != map[s.Key.V2]).Select(s => new Edge(map[s.Key.V1], map[s.Key.V2], s.Value, points)).OrderBy(e => e.MinX).ToArray();
            resolveSplittingCascade();

            return (points, exportResult());

            void resolveSplittingCascade()
            {
                long counter = 0;
                for (int i = 0; i < edges.Length; i++)
                {
                    token.ThrowIfCancellationRequested();
                    var edge = edges[i];
                    var pa = points[edge.A];
                    var pb = points[edge.B];
                    for (int j = i + 1; j < edges.Length; j++)
                    {
                        var other = edges[j];
                        // Every later edge starts further right still, so none can overlap.
                        if (other.MinX > edge.MaxX + tolerance)
                        {
                            break;
                        }

                        // The mask makes the cancellation check run once every 4096 pair tests.
                        if ((counter++ & 4095) == 0) token.ThrowIfCancellationRequested();

                        if (other.MinY > edge.MaxY + tolerance || other.MaxY < edge.MinY - tolerance)
                        {
                            continue;
                        }

                        // Endpoint-on-edge tests catch T-junctions and collinear overlaps, which
                        // the strict crossing test below rejects.
                        registerCuts(edge.A, other);
                        registerCuts(edge.B, other);
                        registerCuts(other.A, edge);
                        registerCuts(other.B, edge);

                        if (edge.A == other.A || edge.A == other.B || edge.B == other.A || edge.B == other.B)
                        {
                            continue;
                        }

                        var pc = points[other.A];
                        var pd = points[other.B];
                        double c1 = GeometryPredicates.CounterClockwise(pa, pb, pc);
                        double c2 = GeometryPredicates.CounterClockwise(pa, pb, pd);
                        double c3 = GeometryPredicates.CounterClockwise(pc, pd, pa);
                        double c4 = GeometryPredicates.CounterClockwise(pc, pd, pb);
                        // Only a proper crossing passes: every orientation is non-zero and each
                        // edge's endpoints lie on opposite sides of the other.
                        if (c1 != 0 && c2 != 0 && c3 != 0 && c4 != 0 && Math.Sign(c1) != Math.Sign(c2) && Math.Sign(c3) != Math.Sign(c4))
                        {
                            // Orientation magnitudes scale with distance from line cd, so their
                            // ratio locates the crossing; for c3=2 and c4=-6, t=0.25, a quarter of
                            // the way from pa.
                            double t = Math.Abs(c3) / (Math.Abs(c3) + Math.Abs(c4));
                            // The crossing is snapped like any vertex, so it may reuse an existing
                            // point.
                            int ncid = Id(
                                new Vertex(
                                    pa.X + t * (pb.X - pa.X),
                                    pa.Y + t * (pb.Y - pa.Y)
                                )
                            );
                            edge.Cuts.Add(ncid);
                            other.Cuts.Add(ncid);
                        }
                    }
                }
            }

            // Projects the point onto the edge and accepts it only inside the span with
            // perpendicular distance within tolerance. Example: a=(0,0), b=(4,0), point (1,0.1),
            // tolerance 0.2 gives t=0.25, foot (1,0) and distance 0.1, so it is a cut.
            void registerCuts(int id, Edge edge)
            {
                if (id == edge.A || id == edge.B)
                {
                    return;
                }
                var pc = points[id];
                var pa = points[edge.A];
                var pb = points[edge.B];
                double t = (pc.X - pa.X) * (pb.X - pa.X) + (pc.Y - pa.Y) * (pb.Y - pa.Y);
                t /= (pa.X - pb.X) * (pa.X - pb.X) + (pa.Y - pb.Y) * (pa.Y - pb.Y);
                if (t < 0 || t > 1)
                {
                    return;
                }
                double dx = pc.X - (pa.X + t * (pb.X - pa.X));
                double dy = pc.Y - (pa.Y + t * (pb.Y - pa.Y));
                if (dx * dx + dy * dy <= tolerance * tolerance)
                {
                    edge.Cuts.Add(id);
                }
            }

            Dictionary<CDT.Edge, int> exportResult()
            {
                var result = new Dictionary<CDT.Edge, int>();
                foreach (var edge in edges)
                {
                    token.ThrowIfCancellationRequested();
                    // Ordering the cuts along the edge turns each consecutive pair into one
                    // sub-edge.
                    int[] ids = edge.Cuts.OrderBy(id => Projection(points[id], points[edge.A], points[edge.B])).ToArray();
                    for (int j = 1; j < ids.Length; j++)
                    {
                        if (ids[j - 1] == ids[j]) continue;
                        CDT.Edge e = new CDT.Edge(ids[j - 1], ids[j]);
                        // When overlapping edges produce the same sub-edge, the highest label
                        // wins; a missing entry counts as 0.
                        result[e] = Math.Max(edge.Label, result.GetValueOrDefault(e));
                    }
                }
                return result;
            }
        }

        private sealed class Edge
        {
            public readonly int A, B;
            public readonly int Label;
            public readonly HashSet<int> Cuts;
            public readonly double MinX, MaxX, MinY, MaxY;
            public Edge(int a, int b, int label, IReadOnlyList<Vertex> points)
            {
                A = a;
                B = b;
                Label = label;
                // Seeding the set with both endpoints keeps the original ends in every export.
                Cuts = new HashSet<int> { a, b };
                MinX = Math.Min(points[a].X, points[b].X);
                MaxX = Math.Max(points[a].X, points[b].X);
                MinY = Math.Min(points[a].Y, points[b].Y);
                MaxY = Math.Max(points[a].Y, points[b].Y);
            }
        }

        /// <summary>
        /// Gives the parameter of p's perpendicular foot on line ab (0 at a, 1 at b) and serves
        /// only as a sort key; p=(2,1), a=(0,0), b=(4,0) gives 8/16=0.5.
        /// </summary>
        internal static double Projection(Vertex p, Vertex a, Vertex b)
        {
            double dx = b.X - a.X;
            double dy = b.Y - a.Y;
            return ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy);
        }
    }
}
