/*
 * Indexes the XY bounding boxes of a polyline's edges in a binary tree, so that edges lying near a
 * given edge can be found without testing every pair. The constructor computes one box per edge,
 * then recursively sorts slices of a shared permutation array and splits them into nodes. Query
 * walks that tree with one edge's box and collects later-indexed edges whose boxes overlap it
 * within a tolerance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface {
    internal sealed class SegmentBoundsIndex {
        /// <summary>
        /// One box per edge, indexed by edge number; order is a permutation of edge numbers, and
        /// each leaf owns a contiguous slice of it.
        /// </summary>
        private readonly Bounds[] bounds;
        private readonly int[] order;
        private readonly Node root;

        internal SegmentBoundsIndex(OrderedPolyline3D line, CancellationToken token) {
            bounds = new Bounds[line.EdgeCount];
            order = Enumerable.Range(0, bounds.Length).ToArray();
            for (var index = 0; index < bounds.Length; index++) {
                token.ThrowIfCancellationRequested();
                var a = line.Vertices[index];
                // The modulo lets the final edge end at vertex 0 when EdgeCount equals Count.
                var b = line.Vertices[(index + 1) % line.Count];
                bounds[index] = new Bounds(
                    Math.Min(a.X, b.X),
                    Math.Min(a.Y, b.Y),
                    Math.Max(a.X, b.X),
                    Math.Max(a.Y, b.Y));
            }

            root = Build(0, order.Length);
            return;

            // Returns a node for order[start..start+count), whose box is the union of the boxes of
            // every edge in that slice.
            Node Build(int start, int count) {
                token.ThrowIfCancellationRequested();
                var b = bounds[order[start]];
                for (var index = start + 1; index < start + count; index++) {
                    var item = bounds[order[index]];
                    b = new Bounds(
                        Math.Min(b.MinX, item.MinX),
                        Math.Min(b.MinY, item.MinY),
                        Math.Max(b.MaxX, item.MaxX),
                        Math.Max(b.MaxY, item.MaxY));
                }

                if (count <= 8) {
                    return new Node(b, start, count);
                }

                // Sorting box centres along the longer side gives two halves that are more compact
                // than a split along the shorter side.
                var xAxis = b.MaxX - b.MinX >= b.MaxY - b.MinY;
                Array.Sort(order, start, count, Comparer<int>.Create((a, c) => {
                    var ba = bounds[a];
                    var bc = bounds[c];
                    // Halving each bound before adding avoids overflow to infinity for very large
                    // coordinates.
                    var ca = xAxis ? ba.MinX /2 + ba.MaxX/2 : ba.MinY/2 + ba.MaxY/2;
                    var cc = xAxis ? bc.MinX /2 + bc.MaxX/2 : bc.MinY/2 + bc.MaxY/2;
                    return ca.CompareTo(cc);
                }));
                // For example, 20 edges split into 10 and 10, then into 5 and 5, which become
                // leaves.
                var split = count / 2;
                return new Node(b, start, count, Build(start, split), Build(start + split, count - split));
            }
        }

        /// <summary>
        /// Clears the caller's list, then fills it with edge numbers greater than edge.
        /// </summary>
        internal void Query(int edge, double tolerance, List<int> candidates, CancellationToken token) {
            candidates.Clear();
            Visit(root);

            void Visit(Node node) {
                token.ThrowIfCancellationRequested();
                // A node whose union box misses the query box cannot hold a match, so its whole
                // subtree is skipped.
                if (!bounds[edge].Overlaps(node.Bounds, tolerance)) {
                    return;
                }

                if (node.Left != null) {
                    Visit(node.Left);
                    Visit(node.Right!);
                    return;
                }

                for (var index = node.Start; index < node.Start + node.Count; index++) {
                    var candidate = order[index];
                    // To process each pair once (a, b)
                    if (candidate <= edge || !bounds[edge].Overlaps(bounds[candidate], tolerance)) {
                        continue;
                    }

                    candidates.Add(candidate);
                }
            }
        }

        private readonly record struct Bounds(double MinX, double MinY, double MaxX, double MaxY) {
            /// <summary>
            /// With tolerance 0.5, boxes spanning x 0–1 and x 1.5–2 count as overlapping, because 1
            /// + 0.5 ≥ 1.5.
            /// </summary>
            internal bool Overlaps(Bounds other, double tolerance)
                => MaxX + tolerance >= other.MinX && other.MaxX + tolerance >= MinX && MaxY + tolerance >= other.MinY && other.MaxY + tolerance >= MinY;
        }

        /// <summary>
        /// Leaves have null Left and Right.
        /// </summary>
        private sealed record Node(Bounds Bounds, int Start, int Count, Node? Left = null, Node? Right = null);
    }
}
