/*
 * Turns drill-hole lithology intervals into a block model. FromBorehole cuts each borehole's
 * logged depth intervals into straight 3D pieces along its trajectory, and Generate gives grid
 * blocks the category of a nearby piece. Generate maps all points into a rotated, scaled frame
 * where the search ellipsoid becomes a unit sphere. It indexes the pieces in a bounding-box tree
 * from Build, then asks Nearest or Vote for a piece within unit distance of each block center. The
 * prepared array and the order permutation are shared by the tree and both searches, and each
 * piece's Order breaks distance ties so results don't depend on input order.
 */
using System.Globalization; using GalvaRo.Surfaces; using GalvaRo.Lines; using GarmeRen;
namespace GalvaRo.Blocks;
// Grille lithologique tridimensionnelle à partir d'un polyligne déviée portant un
// intervalle lithologique pour chaque tronçon.
public static class LithologyModel
{
    /// <summary>
    /// Maps axis 0, 1 and 2 to X, Y and Z, so the tree code can loop over dimensions; any other
    /// index falls through to Z.
    /// </summary>
    private static double At(Point3D p, int axis) => axis switch { 0 => p.X, 1 => p.Y, _ => p.Z };
    private static bool Finite(Point3D p) =>
        double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);
    /// <summary>
    /// Squared distance; callers compare squared values against the squared unit radius, so no
    /// square root is needed until the final block distance.
    /// </summary>
    private static double Distance2(Point3D a, Point3D b) =>
        (a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y) + (a.Z - b.Z) * (a.Z - b.Z);
    /// <summary>
    /// A and B are the endpoints in the normalized search frame, not in world coordinates; Order is
    /// the index after the deterministic sort in Generate and serves as the tie-breaker.
    /// </summary>
    private sealed record Segment(LithologySegment Source, Point3D A, Point3D B, int Order);
    /// <summary>
    /// Tree node covering order[Start .. Start+Count); Min and Max bound every endpoint of those
    /// segments, and Left and Right are either both null (leaf) or both set.
    /// </summary>
    private sealed class Node
    {
        public Point3D Min, Max;
        public int Start, Count;
        public Node? Left, Right;
    }
    /// <summary>
    /// Only the order permutation is reordered in place; segments stays untouched, so Order values
    /// remain valid.
    /// </summary>
    private static Node Build(int start, int count, int[] order, Segment[] segments, CancellationToken cancellation)
    {
        cancellation.ThrowIfCancellationRequested(); double[] min = [double.PositiveInfinity, double.PositiveInfinity, double.PositiveInfinity], max = [double.NegativeInfinity, double.NegativeInfinity, double.NegativeInfinity];
        for (var i = start; i < start + count; i++) for (var k = 0; k < 3; k++) 
        { var s = segments[order[i]]; min[k] = Math.Min(min[k], Math.Min(At(s.A, k), At(s.B, k))); max[k] = Math.Max(max[k], Math.Max(At(s.A, k), At(s.B, k))); }
        var node = new Node { Start = start, Count = count, Min = new(min[0], min[1], min[2]), Max = new(max[0], max[1], max[2]) };
        // Leaves hold at most ten segments, which are scanned linearly by the searches.
        if (count <= 10) return node;
        var axis = Enumerable.Range(0, 3).MaxBy(k => max[k] - min[k]);
        // Splits on the longest box side by segment midpoint; halving each endpoint before adding
        // avoids overflow for very large coordinates.
        Array.Sort(order, start, count, Comparer<int>.Create((i, j) => (At(segments[i].A, axis) / 2 + At(segments[i].B, axis) / 2).CompareTo(At(segments[j].A, axis) / 2 + At(segments[j].B, axis) / 2)));
        var half = count / 2; node.Left = Build(start, half, order, segments, cancellation); node.Right = Build(start + half, count - half, order, segments, cancellation);
        return node;
    }
    /// <summary>
    /// Squared distance from p to the node's box, zero when p is inside; it is a lower bound for
    /// every segment in the node, which makes pruning sound.
    /// </summary>
    private static double MinimumDistance(Node n, Point3D p) { double d = 0; for (var i = 0; i < 3; i++) { var v = At(p, i); var g = Math.Max(0, Math.Max(At(n.Min, i) - v, v - At(n.Max, i))); d += g * g; } return d; }
    private static (Segment? Segment, double Fraction) Nearest(Node root, Point3D p, Segment[] segments, int[] order)
    {
        // Starting at the squared unit radius plus a small tolerance means only segments inside
        // the search ellipsoid can be returned; with none in range the result is (null, 0).
        Segment? best = null; double bestDistance = 1 + 1e-12, fraction = 0;
        void Search(Node node)
        {
            if (MinimumDistance(node, p) > bestDistance) return;
            // Visiting the closer child first shrinks bestDistance early, so the second child is
            // more often pruned by the check above.
            if (node.Left != null) { var first = node.Left; var second = node.Right!; if (MinimumDistance(first, p) > MinimumDistance(second, p)) (first, second) = (second, first); Search(first); Search(second); return; }
            // Projects p onto each segment with t clamped to [0,1], so the closest point lies on
            // the segment; equal distances within 1e-14 go to the lower Order.
            for (var i = node.Start; i < node.Start + node.Count; i++) 
            { var s = segments[order[i]]; var dx = s.B.X - s.A.X; var dy = s.B.Y - s.A.Y; var dz = s.B.Z - s.A.Z; var t = Math.Clamp(((p.X - s.A.X) * dx + (p.Y - s.A.Y) * dy + (p.Z - s.A.Z) * dz) / (dx * dx + dy * dy + dz * dz), 0, 1); var d = Distance2(p, new(s.A.X + t * dx, s.A.Y + t * dy, s.A.Z + t * dz)); if (d < bestDistance - 1e-14 || (Math.Abs(d - bestDistance) <= 1e-14 && (best is null || s.Order < best.Order))) { bestDistance = d; best = s; fraction = t; } }
        }
        Search(root); return (best, fraction);
    }
    private static (Segment? Segment, double Fraction, double Agreement, int Neighbours) Vote(Node root, Point3D p, LithologyModelParameters options, Segment[] segments, int[] order, CancellationToken cancellation)
    {
        // One entry per borehole key, so a single hole cut into many pieces contributes at most
        // one neighbour to the vote.
        var neighbours = new Dictionary<string, (Segment Segment, double Fraction, double Distance2)>(StringComparer.Ordinal);
        void Search(Node node)
        {
            // No best-first pruning here: every segment within the unit radius must be gathered,
            // not just the closest.
            cancellation.ThrowIfCancellationRequested(); if (MinimumDistance(node, p) > 1 + 1e-12) return;
            if (node.Left != null) { Search(node.Left!); Search(node.Right!); return; }
            for (var i = node.Start; i < node.Start + node.Count; i++)
            {
                var s = segments[order[i]]; var dx = s.B.X - s.A.X; var dy = s.B.Y - s.A.Y; var dz = s.B.Z - s.A.Z;
                var t = Math.Clamp(((p.X - s.A.X) * dx + (p.Y - s.A.Y) * dy + (p.Z - s.A.Z) * dz) / (dx * dx + dy * dy + dz * dz), 0, 1);
                var d = Distance2(p, new(s.A.X + t * dx, s.A.Y + t * dy, s.A.Z + t * dz));
                if (d > 1 + 1e-12) continue;
                // Segments with neither key nor borehole name get a key unique to their Order, so
                // each counts as its own hole.
                var key = s.Source.BoreholeKey ?? (!string.IsNullOrEmpty(s.Source.Borehole) ? s.Source.Borehole : "@" + s.Order);
                if (!neighbours.TryGetValue(key, out var current) || d < current.Distance2 - 1e-14 || (Math.Abs(d - current.Distance2) <= 1e-14 && s.Order < current.Segment.Order)) neighbours[key] = (s, t, d);
            }
        }
        Search(root);
        // Closest holes first, capped at options.Neighbours.
        var selected = neighbours.Values.OrderBy(n => n.Distance2).ThenBy(n => n.Segment.Order).Take(options.Neighbours).ToArray();
        // Too few holes in range yields no segment, but the neighbour count is still reported.
        if (selected.Length < options.MinimumNeighbours) return (null, 0, 0, selected.Length);
        // When the block center lies on a segment, the ratio weights below would divide by zero,
        // so only the on-segment neighbours vote, with weight 1 each.
        var exact = selected[0].Distance2 <= 1e-24;
        var votes = new Dictionary<string, double>(StringComparer.OrdinalIgnoreCase);
        foreach (var n in selected)
        {
            // Distances are squared, so halving the power gives (nearest distance / this distance)
            // ^ VotePower; the nearest gets 1. With VotePower 2, squared distances 0.25 and 1 give
            // weights 1 and 0.25.
            var weight = exact ? n.Distance2 <= 1e-24 ? 1 : 0 : Math.Pow(selected[0].Distance2 / n.Distance2, options.VotePower / 2d);
            votes.TryGetValue(n.Segment.Source.Category, out var value); votes[n.Segment.Source.Category] = value + weight;
        }
        // Highest total weight wins; equal totals go to the alphabetically first category,
        // ignoring case.
        var category = votes.OrderByDescending(v => v.Value).ThenBy(v => v.Key, StringComparer.OrdinalIgnoreCase).First().Key;
        var first = selected.First(n => string.Equals(n.Segment.Source.Category, category, StringComparison.OrdinalIgnoreCase));
        // The closest neighbour of the winning category supplies the reported segment; agreement
        // is its share of all weight, e.g. 1.25 of 1.5 gives about 0.83.
        return (first.Segment, first.Fraction, votes[category] / votes.Values.Sum(), selected.Length);
    }
    // Génère un modèle de blocs ; chaque bloc reçoit la catégorie de l'intervalle retenu.
    public static LithologyModelResult Generate(IReadOnlyList<LithologySegment> source, LithologyModelParameters options, CancellationToken cancellation = default, IProgress<int>? progress = null, long? memoryBudgetBytes = null, IReadOnlyList<ProjectionFace>? upperSurface = null)
    {
        var (nx, ny, nz) = options.Grid();
        cancellation.ThrowIfCancellationRequested(); if (source.Count == 0) throw new ArgumentException("NoIntervals");
        // Surface supérieure optionnelle.
        var limit = upperSurface == null ? null : new UpperSurfaceLimit(upperSurface, cancellation);
        var axes = options.Axes(); var radii = options.Radii();
        if (radii.Any(r => !double.IsFinite(r) || r < 1e-12)) throw new ArgumentException("InvalidParameters");
        var origin = new Point3D(options.MinX, options.MinY, options.MinZ);
        // Projects onto each axis and divides by its radius, so a point at squared distance 1 sits
        // on the search ellipsoid; the map is affine, so a fraction t along a segment is the same
        // in both frames.
        Point3D ToFraction(Point3D p) { var v = new Point3D(p.X - origin.X, p.Y - origin.Y, p.Z - origin.Z); double Along(int i) => (v.X * axes[i].X + v.Y * axes[i].Y + v.Z * axes[i].Z) / radii[i]; return new(Along(0), Along(1), Along(2)); }
        // Sorting by content fixes each segment's Order independently of the caller's list order.
        var segments = source.OrderBy(s => s.Category, StringComparer.OrdinalIgnoreCase).ThenBy(s => s.Borehole, StringComparer.Ordinal).ThenBy(s => s.A.X).ThenBy(s => s.A.Y).ThenBy(s => s.A.Z).ThenBy(s => s.B.X).ThenBy(s => s.B.Y).ThenBy(s => s.B.Z).ToArray();
        var prepared = new Segment[segments.Length];
        // Zero-length or non-finite intervals and blank categories are rejected; non-finite
        // results after projection point to bad axes or radii instead.
        for (var i = 0; i < segments.Length; i++) { cancellation.ThrowIfCancellationRequested(); var segment = segments[i]; if (!Finite(segment.A) || !Finite(segment.B) || string.IsNullOrWhiteSpace(segment.Category) || Distance2(segment.A, segment.B) == 0) throw new ArgumentException("InvalidIntervals"); prepared[i] = new(segment, ToFraction(segment.A), ToFraction(segment.B), i); if (!Finite(prepared[i].A) || !Finite(prepared[i].B)) throw new ArgumentException("InvalidParameters"); }
        var order = Enumerable.Range(0, prepared.Length).ToArray(); var root = Build(0, prepared.Length, order, prepared, cancellation);
        var included = options.IncludedCategories == null ? null : new HashSet<string>(options.IncludedCategories, StringComparer.OrdinalIgnoreCase);
        var counts = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        // checked turns an oversized grid into an OverflowException instead of a wrapped count.
        var total = checked((long)nx * ny * nz); long done = 0;
        var capacity = LithologyModelMemory.BlockCapacity(memoryBudgetBytes ?? LithologyModelMemory.BudgetBytes());
        var blocks = new List<BlockEntity>();
        for (var k = 0; k < nz; k++) for (var j = 0; j < ny; j++) for (var i = 0; i < nx; i++)
        {
            // Cancellation and progress are checked once every 256 blocks; done-1 is the index of
            // the current block.
            if ((done++ & 255) == 0) { cancellation.ThrowIfCancellationRequested(); progress?.Report((int)(100L * (done - 1) / total)); }
            var midX = options.MinX + i * options.SizeX; var midY = options.MinY + j * options.SizeY; var midZ = options.MinZ + k * options.SizeZ;
            // Blocks start at Min plus whole sizes, and the last one on each axis is clipped to
            // Max, so the center uses the clipped size.
            var sizeX = Math.Min(options.SizeX, options.MaxX - midX); var sizeY = Math.Min(options.SizeY, options.MaxY - midY); var sizeZ = Math.Min(options.SizeZ, options.MaxZ - midZ);
            var center = new Point3D(midX + sizeX / 2, midY + sizeY / 2, midZ + sizeZ / 2);
            // Bloc situé au-dessus de la surface : jamais de modèle, quel que soit le mode.
            if (limit != null && (options.UpperLimitMode == LithologyUpperLimitMode.CenterHeight
                ? !(limit.TryHeight(center.X, center.Y, out var upperZ) && center.Z <= upperZ + 1e-9)
                : !limit.IntersectsBelow(midX, midY, midX + sizeX, midY + sizeY, midZ, cancellation))) continue;
            var p = ToFraction(center);
            var vote = options.Method == LithologyModelMethod.WeightedVote
                ? Vote(root, p, options, prepared, order, cancellation)
                : default((Segment? Segment, double Fraction, double Agreement, int Neighbours));
            var (nearest, t, agreement, neighbours) = vote;
            // Any method other than WeightedVote uses the single nearest segment, with agreement
            // and neighbour count reported as zero.
            if (options.Method != LithologyModelMethod.WeightedVote) { var r = Nearest(root, p, prepared, order); nearest = r.Segment; t = r.Fraction; agreement = 0; neighbours = 0; }
            if (nearest is null || (included != null && !included.Contains(nearest.Source.Category))) continue;
            // Checked before adding, so the list never exceeds the block count the memory budget
            // allows.
            if (blocks.Count >= capacity) throw new ArgumentException("InsufficientMemory");
            var interval = nearest.Source; var category = interval.Category;
            // Reuses the fraction from the normalized search to find the same point on the
            // world-space interval, giving a real distance in model units.
            var distance = Math.Sqrt(Distance2(center, new(interval.A.X + t * (interval.B.X - interval.A.X), interval.A.Y + t * (interval.B.Y - interval.A.Y), interval.A.Z + t * (interval.B.Z - interval.A.Z))));
            counts.TryGetValue(category, out var count); counts[category] = count + 1;
            // Grows capacity by doubling from at least 256, capped at the budgeted count, so the
            // list never allocates beyond it.
            if (blocks.Count == blocks.Capacity) blocks.Capacity = (int)Math.Min(capacity, Math.Max(256, (long)blocks.Capacity * 2));
            blocks.Add(new()
            {
                Center = center, SizeX = (float)sizeX, SizeY = (float)sizeY, SizeZ = (float)sizeZ, Idx = i, Idy = j, Idz = k, Active = true,
                ColorArgb = interval.ColorArgb,
                Values = options.Method == LithologyModelMethod.WeightedVote ? [category, distance, interval.Borehole, agreement, neighbours, BlockMass.Weight((float)sizeX, (float)sizeY, (float)sizeZ, options.AverageDensity)] : [category, distance, interval.Borehole, BlockMass.Weight((float)sizeX, (float)sizeY, (float)sizeZ, options.AverageDensity)],
                HasColorValue = true, ColorTextValue = category
            });
        }
        // The second count is every grid cell that got no block, whether above the surface, out of
        // range or excluded.
        progress?.Report(100); return new(blocks, blocks.Count, total - blocks.Count, counts);
    }
    /// <summary>
    /// A fieldIndex of 0 or more reads that assay field, -1 reads the lithology log, and any other
    /// negative value reads the zones.
    /// </summary>
    public static List<LithologySegment> FromBorehole(Sondeo hole, int fieldIndex = -1)
    {
        var result = new List<LithologySegment>();
        // Stored 3D points are used when there are at least two; otherwise the path is computed
        // from the collar and the deviations.
        var points = hole.Puntos3D.Count >= 2 ? hole.Puntos3D : SondeoTrajectory.Calculate(hole.X0, hole.Y0, hole.Z0, hole.Desviaciones, false);
        var depths = new List<double>();
        if (points.Count >= 2)
        {
            // Les profondeurs mesurées portées par les déviations sont
            // la source la plus fidèle ; à défaut on les déduit de la poly-ligne.
            if (hole.Desviaciones.Count == points.Count) depths = hole.Desviaciones.Select(s => s.Distancia).ToList();
            else
            {
                // Without matching deviation depths, depth is the running chord length from the
                // first point; e.g. points 3 and then 4 apart give depths 0, 3, 7.
                depths.Add(0);
                for (var i = 1; i < points.Count; i++) depths.Add(depths[^1] + Math.Sqrt(Distance2(points[i - 1], points[i])));
            }
            // Depths must strictly increase, so each polyline piece below has nonzero length in
            // depth.
            if (depths.Any(d => !double.IsFinite(d)) || depths.Zip(depths.Skip(1), (a, b) => b <= a).Any(v => v) || points.Any(p => !Finite(p))) throw new ArgumentException("InvalidTrajectory");
        }
        // Each row's label falls back from value to description to a positive item id, else empty,
        // and empty rows are skipped later.
        var rows = fieldIndex >= 0 ? hole.Assays.Select(r => (r.Desde, r.Hasta, Value: Convert.ToString(r.GetAssayValue(fieldIndex)?.Value, CultureInfo.InvariantCulture)?.Trim() ?? "", ColorArgb: r.GetAssayValue(fieldIndex)?.ColorArgb ?? 0, r.PuntoInicio, r.PuntoFin)) : (fieldIndex == -1 ? hole.Lithologias : hole.Zonas).Select(r => (r.Desde, r.Hasta, Value: !string.IsNullOrWhiteSpace(r.Valor) ? r.Valor.Trim() : !string.IsNullOrWhiteSpace(r.Descripcion) ? r.Descripcion.Trim() : r.IdItem > 0 ? r.IdItem.ToString(CultureInfo.InvariantCulture) : "", r.ColorArgb, r.PuntoInicio, r.PuntoFin));
        // Identifiant du sondage, ou son nom à défaut.
        var id = string.IsNullOrWhiteSpace(hole.Id) ? hole.Nombre : hole.Id;
        // Tracks the end of the last non-blank row so that overlapping intervals, beyond a 1e-8
        // tolerance, are rejected after sorting by start.
        var previousEnd = double.NegativeInfinity;
        foreach (var row in rows.OrderBy(r => r.Desde))
        {
            if (string.IsNullOrWhiteSpace(row.Value)) continue;
            if (!double.IsFinite(row.Desde) || !double.IsFinite(row.Hasta) || row.Desde < 0 || row.Hasta <= row.Desde || row.Desde < previousEnd - 1e-8) throw new ArgumentException("InvalidIntervals");
            previousEnd = row.Hasta; void Add(Point3D a, Point3D b) { if (!Finite(a) || !Finite(b) || Distance2(a, b) == 0) throw new ArgumentException("InvalidTrajectory"); result.Add(new(a, b, row.Value, row.ColorArgb, id, null)); }
            // Without a trajectory, each interval is used as a straight piece between its own
            // stored endpoints.
            if (points.Count < 2) { Add(row.PuntoInicio, row.PuntoFin); continue; }
            // Les intervalles hors de la poly-ligne du sondage sont refusés (jamais de profondeur extrapolée).
            if (row.Desde < depths[0] - 1e-8 || row.Hasta > depths[^1] + 1e-8) throw new ArgumentException("InvalidTrajectory");
            for (var i = 1; i < points.Count; i++)
            {
                // Clips the interval to this polyline piece. With depths 0, 10, 25 and an interval
                // 5-20, the first piece gives 5-10 and the second 10-20.
                var start = Math.Max(row.Desde, depths[i - 1]); var end = Math.Min(row.Hasta, depths[i]); if (end <= start) continue;
                // Interpolates linearly inside the piece; for 10-20 on the 10-25 piece, f runs
                // from 0 to about 0.667.
                Point3D At(double d) { var f = (d - depths[i - 1]) / (depths[i] - depths[i - 1]); var a = points[i - 1]; var b = points[i]; return new(a.X + f * (b.X - a.X), a.Y + f * (b.Y - a.Y), a.Z + f * (b.Z - a.Z)); }
                Add(At(start), At(end));
            }
        }
        return result;
    }
}
