/*
 * Normalize turns loose imported segments into a welded line: it merges endpoints that lie within
 * the tolerance into shared vertices, drops zero-length and repeated segments, and keeps the input
 * index of each segment it retains. The vertex merge is a grid hash whose cells are
 * tolerance-sized and measured from the first point. A segment degree is counted per vertex. When
 * the caller declares the line closed and the graph is a single open path, a closing segment is
 * appended with source -1. Closed is reported only when every vertex has degree 2.
 */
using GarmeRen;

namespace GalvaRo.Lines;

public sealed record ImportedLineResult(
    IReadOnlyList<LineSegment> Segments, IReadOnlyList<int> SourceIndices, bool Closed);

/// <summary>
/// Near-coincident 3D vertices are consolidated using a small topological tolerance rather than exact equality.
/// </summary>
public static class ImportedLineCleanup
{
    public static ImportedLineResult Normalize(
        IEnumerable<LineSegment> input, bool declaredClosed = false, double tolerance = 1e-6)
    {
        if (!double.IsFinite(tolerance) || tolerance <= 0) throw new ArgumentOutOfRangeException(nameof(tolerance));
        var points = new List<Point3D>();
        var cells = new Dictionary<(double, double, double), List<int>>();
        var seen = new HashSet<(int, int)>();
        var degree = new Dictionary<int, int>();
        var segments = new List<LineSegment>();
        var sources = new List<int>();
        Point3D origin = default; bool initialized = false;
        // A stored vertex within the tolerance distance is reused, and the first match in scan
        // order wins. All 27 neighbouring cells are searched because such a vertex can fall in an
        // adjacent cell. For example, with tolerance 1e-6 and origin (0,0,0), the point
        // (2.5e-6,0,0) lands in cell (2,0,0).
        int Vertex(Point3D v)
        {
            if (!double.IsFinite(v.X) || !double.IsFinite(v.Y) || !double.IsFinite(v.Z))
                throw new ArgumentException("Coordenadas no válidas en la línea importada.");
            if (!initialized) { origin = v; initialized = true; }
            var cell = (Math.Floor((v.X - origin.X) / tolerance), Math.Floor((v.Y - origin.Y) / tolerance), Math.Floor((v.Z - origin.Z) / tolerance));
            for (int a = -1; a <= 1; a++) for (int b = -1; b <= 1; b++) for (int c = -1; c <= 1; c++)
            {
                if (!cells.TryGetValue((cell.Item1 + a, cell.Item2 + b, cell.Item3 + c), out var ids)) continue;
                foreach (var id in ids)
                {
                    var p = points[id]; double dx = v.X - p.X, dy = v.Y - p.Y, dz = v.Z - p.Z;
                    if (dx * dx + dy * dy + dz * dz <= tolerance * tolerance) return id;
                }
            }
            int index = points.Count; points.Add(v);
            if (!cells.TryGetValue(cell, out var list)) cells.Add(cell, list = new List<int>());
            list.Add(index); return index;
        }
        int source = 0;
        foreach (var segment in input)
        {
            // The index is taken before any skip, so SourceIndices still refer to positions in the
            // original input.
            int idx = source++;
            int s = Vertex(segment.StartPoint), e = Vertex(segment.EndPoint);
            if (s == e) continue;
            // The key is ordered, so a reversed copy of a kept segment counts as a duplicate.
            var key = (Math.Min(s, e), Math.Max(s, e));
            if (!seen.Add(key)) continue;
            var cleaned = segment;
            // Endpoints are snapped to the vertex representatives so connected segments share
            // exactly equal coordinates.
            cleaned.StartPoint = points[s]; cleaned.EndPoint = points[e];
            segments.Add(cleaned); sources.Add(idx);
            degree[s] = degree.GetValueOrDefault(s) + 1; degree[e] = degree.GetValueOrDefault(e) + 1;
        }
        // These checks require a simple open path: exactly two degree-1 ends, all other vertices
        // degree 2, and at least three vertices.
        if (declaredClosed && segments.Count >= 2 && degree.Count >= 3 &&
            degree.Values.Count(d => d == 1) == 2 && degree.Values.All(d => d is 1 or 2))
        {
            var chains = LineEditingAlgorithms.SplitContinuous(segments, tolerance);
            if (chains.Count == 1)
            {
                var closing = chains[0]; var template = segments[0];
                // The closing segment takes its other properties from the first segment and runs
                // from the chain's last end back to its first start.
                template.StartPoint = closing[^1].EndPoint; template.EndPoint = closing[0].StartPoint;
                segments.Add(template); sources.Add(-1);
                // The two ends are raised to degree 2 so that the closed test below accepts the
                // new loop.
                foreach (var k in degree.Keys.ToArray()) if (degree[k] == 1) degree[k] = 2;
            }
        }
        bool closed = segments.Count >= 3 && degree.Count >= 3 && degree.Values.All(d => d == 2);
        return new ImportedLineResult(segments, sources, closed);
    }
}
