/*
 * Welds vertices lying within 1e-8 of each other on every axis, then splits boundary edges at
 * other boundary vertices lying on them, and returns the resulting triangles. Conform first maps
 * each used vertex id to a representative and rewrites all triangles. It then runs up to four
 * passes that count undirected edges, treat edges used once as boundary, and collect the vertices
 * lying strictly inside each. A triangle with one cut edge is fanned from its opposite corner, and
 * one with more gets a centroid vertex appended to the caller's vertex list. Key makes both
 * directions of an edge share one dictionary key.
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

public static class BenchedSurfaceMeshJoins
{
    public static Triangle[] Conform(
        IList<TriVertex> vertices,
        IReadOnlyList<Triangle> triangles,
        CancellationToken token = default)
    {
        var refinedTriangles = triangles.ToList();

        // Cells of side 1e-8 hold only representative ids, so a match always resolves to a final
        // id without chains.
        var representatives = new Dictionary<(double X, double Y, double Z), List<int>>();
        var unifiedIds = new Dictionary<int, int>();
        // Ascending order makes the lowest id of a cluster its representative; a vertex close to a
        // welded vertex but not to its representative stays separate.
        foreach (var id in refinedTriangles.SelectMany(t => new[] { t.V0, t.V1, t.V2 }).Distinct().Order())
        {
            token.ThrowIfCancellationRequested();
            var position = vertices[id].Position;
            const double scale = 1e-8;
            // E.g. X = 0.99e-8 lies in cell 0 and X = 1.01e-8 in cell 1, so close points can
            // straddle cells and all 27 neighbouring cells are searched.
            var key = (
                Math.Floor(position.X / scale),
                Math.Floor(position.Y / scale),
                Math.Floor(position.Z / scale));
            var matchingId = -1;
            for (var dx = -1; dx <= 1 && matchingId < 0; dx++)
            for (var dy = -1; dy <= 1 && matchingId < 0; dy++)
            for (var dz = -1; dz <= 1 && matchingId < 0; dz++)
            {
                if (!representatives.TryGetValue((key.Item1 + dx, key.Item2 + dy, key.Item3 + dz), out var candidates))
                    continue;
                foreach (var candidateId in candidates)
                {
                    var candidate = vertices[candidateId].Position;
                    // A per-axis box test, not a Euclidean distance.
                    if (Math.Abs(position.X - candidate.X) <= 1e-8
                        && Math.Abs(position.Y - candidate.Y) <= 1e-8
                        && Math.Abs(position.Z - candidate.Z) <= 1e-8)
                    {
                        matchingId = candidateId;
                        break;
                    }
                }
            }

            if (matchingId >= 0)
            {
                unifiedIds[id] = matchingId;
            }
            else
            {
                unifiedIds[id] = id;
                if (!representatives.TryGetValue(key, out var group))
                    representatives[key] = group = [];
                group.Add(id);
            }
        }

        // Rewrite corners to representatives and store each updated element back; triangles whose
        // corners now coincide are kept at this step.
        for (var i = 0; i < refinedTriangles.Count; i++)
        {
            var triangle = refinedTriangles[i];
            triangle.V0 = unifiedIds[triangle.V0];
            triangle.V1 = unifiedIds[triangle.V1];
            triangle.V2 = unifiedIds[triangle.V2];
            refinedTriangles[i] = triangle;
        }

        // Edges created in one pass are re-examined in the next; a pass with no cuts ends the
        // loop.
        for (var iteration = 0; iteration < 4; iteration++)
        {
            var edgeCounts = new Dictionary<(int A, int B), int>();
            foreach (var triangle in refinedTriangles)
            {
                foreach (var edge in new[]
                {
                    (triangle.V0, triangle.V1),
                    (triangle.V1, triangle.V2),
                    (triangle.V2, triangle.V0)
                })
                {
                    var key = Key(edge.Item1, edge.Item2);
                    edgeCounts[key] = edgeCounts.GetValueOrDefault(key) + 1;
                }
            }

            var boundaryEdges = edgeCounts
                .Where(entry => entry.Value == 1)
                .Select(entry => entry.Key)
                .ToArray();
            // Split candidates are the boundary vertices, sorted separately along X, Y and Z for
            // range lookups.
            var ids = boundaryEdges.SelectMany(e => new[] { e.A, e.B }).Distinct().ToArray();

            double GetAxis(int id, int axis)
            {
                var point = vertices[id].Position;
                return axis == 0 ? point.X : axis == 1 ? point.Y : point.Z;
            }

            var sortedIds = Enumerable.Range(0, 3)
                .Select(axis => ids.OrderBy(id => GetAxis(id, axis)).ToArray())
                .ToArray();
            var cuts = new Dictionary<(int A, int B), int[]>();
            const double tolerance = 1e-8;
            foreach (var edge in boundaryEdges)
            {
                token.ThrowIfCancellationRequested();
                var start = vertices[edge.A].Position;
                var end = vertices[edge.B].Position;
                var dx = end.X - start.X;
                var dy = end.Y - start.Y;
                var dz = end.Z - start.Z;
                var lengthSquared = dx * dx + dy * dy + dz * dz;
                if (lengthSquared <= tolerance * tolerance)
                    continue;

                // Window along the edge's largest axis: any point within tolerance of the edge has
                // its coordinate in [minimum, maximum].
                var axis = Math.Abs(dx) >= Math.Abs(dy) && Math.Abs(dx) >= Math.Abs(dz) ? 0
                    : Math.Abs(dy) >= Math.Abs(dz) ? 1
                    : 2;
                var minimum = Math.Min(GetAxis(edge.A, axis), GetAxis(edge.B, axis)) - tolerance;
                var maximum = Math.Max(GetAxis(edge.A, axis), GetAxis(edge.B, axis)) + tolerance;
                var sorted = sortedIds[axis];
                var low = 0;
                var high = sorted.Length;
                // Lower bound: low ends at the first sorted id whose coordinate is at least
                // minimum.
                while (low < high)
                {
                    var middle = (low + high) / 2;
                    if (GetAxis(sorted[middle], axis) < minimum)
                        low = middle + 1;
                    else
                        high = middle;
                }

                var interior = new List<(int Id, double Fraction)>();
                for (var i = low; i < sorted.Length && GetAxis(sorted[i], axis) <= maximum; i++)
                {
                    var id = sorted[i];
                    if (id == edge.A || id == edge.B)
                        continue;
                    var point = vertices[id].Position;
                    // Projection from A to B; e.g. A=(0,0,0), B=(4,0,0) and point (1,0,0) give
                    // 4/16 = 0.25. Values outside the open interval (0,1) are skipped.
                    var fraction = ((point.X - start.X) * dx
                        + (point.Y - start.Y) * dy
                        + (point.Z - start.Z) * dz) / lengthSquared;
                    if (fraction <= 0 || fraction >= 1)
                        continue;

                    // Perpendicular offset from the projected point, which must be within
                    // tolerance.
                    var cx = point.X - start.X - fraction * dx;
                    var cy = point.Y - start.Y - fraction * dy;
                    var cz = point.Z - start.Z - fraction * dz;
                    if (cx * cx + cy * cy + cz * cz <= tolerance * tolerance)
                        interior.Add((id, fraction));
                }

                // Sorted by fraction, so cuts run from the lower id A toward B, since boundary
                // keys come from Key.
                if (interior.Count > 0)
                    cuts[edge] = interior.OrderBy(p => p.Fraction).Select(p => p.Id).ToArray();
            }

            if (cuts.Count == 0)
                break;

            var refined = new List<Triangle>(refinedTriangles.Count + cuts.Count);
            // Drops triangles with repeated corners and copies every other field from the source.
            void AddTriangle(int a, int b, int c, in Triangle source)
            {
                if (a == b || b == c || c == a)
                    return;
                var triangle = source;
                triangle.V0 = a;
                triangle.V1 = b;
                triangle.V2 = c;
                refined.Add(triangle);
            }

            foreach (var source in refinedTriangles)
            {
                token.ThrowIfCancellationRequested();
                // boundary is the outline in corner order, with cut vertices inserted along cut
                // edges.
                var corners = new[] { source.V0, source.V1, source.V2 };
                var boundary = new List<int>();
                var cutEdges = 0;
                for (var i = 0; i < 3; i++)
                {
                    var a = corners[i];
                    var b = corners[(i + 1) % 3];
                    boundary.Add(a);
                    if (!cuts.TryGetValue(Key(a, b), out var edgeCuts))
                        continue;
                    cutEdges++;
                    // Reversed when the triangle walks the edge from higher to lower id, so the
                    // outline keeps its winding.
                    boundary.AddRange(a < b ? edgeCuts : edgeCuts.Reverse());
                }

                if (cutEdges == 0)
                {
                    refined.Add(source);
                    continue;
                }
                // E.g. corners (0,1,2) with vertex 5 on edge 1-2 give outline [0,1,5,2], apex 0
                // and triangles (0,1,5) and (0,5,2).
                if (cutEdges == 1)
                {
                    var oppositeIndex = Enumerable.Range(0, 3)
                        .First(i => cuts.ContainsKey(Key(corners[(i + 1) % 3], corners[(i + 2) % 3])));
                    var apex = boundary.IndexOf(corners[oppositeIndex]);
                    for (var step = 1; step < boundary.Count - 1; step++)
                    {
                        AddTriangle(
                            boundary[apex],
                            boundary[(apex + step) % boundary.Count],
                            boundary[(apex + step + 1) % boundary.Count],
                            in source);
                    }
                    continue;
                }

                // Two or three cut edges: the centroid (p0+p1+p2)/3 becomes a new vertex and each
                // outline edge is joined to it, so two edges with one cut each give five
                // triangles.
                var p0 = vertices[source.V0].Position;
                var p1 = vertices[source.V1].Position;
                var p2 = vertices[source.V2].Position;
                var newId = vertices.Count;
                vertices.Add(new TriVertex(
                    new Point3D(
                        p0.X + (p1.X - p0.X + (p2.X - p0.X)) / 3d,
                        p0.Y + (p1.Y - p0.Y + (p2.Y - p0.Y)) / 3d,
                        p0.Z + (p1.Z - p0.Z + (p2.Z - p0.Z)) / 3d),
                    0,
                    0f));
                for (var i = 0; i < boundary.Count; i++)
                    AddTriangle(boundary[i], boundary[(i + 1) % boundary.Count], newId, in source);
            }
            refinedTriangles = refined;
        }

        return refinedTriangles.ToArray();
    }

    /// <summary>
    /// Orders ids so a-b and b-a give the same key.
    /// </summary>
    private static (int A, int B) Key(int a, int b) => a < b ? (a, b) : (b, a);
}
