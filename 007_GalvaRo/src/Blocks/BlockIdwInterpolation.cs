/*
 * Estimates each field's value at every block centre from nearby composite samples by
 * inverse-distance weighting, and can give each block a distance category. Calculate checks its
 * inputs and builds a bounding-box tree over the sample points, storing in each node the largest
 * search radius of its samples. For each centre it collects neighbours that fall inside their own
 * anisotropic radius, sorts them, then filters them per field by hole limit and sample count.
 * Weights are worked out in log space and rescaled by the largest one before exponentiation.
 * Category then checks each enabled distance rule against quadrant coverage, either by any sample
 * or by distinct holes matched to quadrants.
 */
using GalvaRo;
using GarmeRen;

namespace GalvaRo.Blocks;

/// <summary>
/// Inverse-distance interpolation of composite sample values onto block centres.
/// </summary>
public static class BlockIdwInterpolation
{
    /// <summary>
    /// Calculates block values by inverse-distance weighting, including hole selection,
    /// anisotropic distance and four-quadrant categories.
    /// </summary>
    public static BlockIdwResult Calculate(
        IReadOnlyList<AssayComposite> samples,
        IReadOnlyList<Point3D> centres,
        int fields,
        BlockIdwOptions options,
        CancellationToken token = default,
        IProgress<int>? progress = null)
    {
        options.Validate(fields);
        // With no composites, no block could ever receive a value, so the call is rejected up
        // front.
        if (samples.Count == 0)
            throw new ArgumentException("NoComposites");
        foreach (var sample in samples)
        {
            // A null entry in Values means that field is absent for the sample and is allowed.
            // Non-null values must be finite. Any per-sample radius must be positive and finite,
            // and any per-sample power must lie in (0, 32].
            if (!AssayComposites.Finite(sample.Point)
                || sample.Values.Length != fields
                || sample.Values.Any(v => v is not null && !double.IsFinite(v.Value))
                || sample.Radius is not null
                    && (!double.IsFinite(sample.Radius.Value) || sample.Radius <= 0)
                || sample.Power is not null
                    && (!double.IsFinite(sample.Power.Value)
                        || sample.Power <= 0
                        || sample.Power > 32))
                throw new ArgumentException("InvalidComposite");
        }

        // Centres feed the box distances and the weights, so a non-finite centre is rejected
        // before the search.
        if (centres.Any(p => !AssayComposites.Finite(p)))
            throw new ArgumentException("InvalidBlockCentre");

        // Dotting an offset with axes[0], axes[1] and axes[2] gives its rotated components a, b
        // and c. These are scaled by FactorA, FactorB and FactorC to form the anisotropic
        // distance.
        var axes = new LithologyModelParameters
        {
            Azimuth = options.Azimuth,
            Dip = options.Dip,
            Roll = options.Roll
        }.Axes();

        // Scaling the prune radius by the smallest factor never removes a sample whose
        // anisotropic distance lies within its search radius.
        var minFactor = Math.Min(options.FactorA, Math.Min(options.FactorB, options.FactorC));
        // BuildTree sorts this array in place. The range slices passed to the children are new
        // arrays, so each child owns its own indices.
        var all = Enumerable.Range(0, samples.Count).ToArray();

        // Node.Radius is the largest of (sample radius or default) / minFactor. For example, a
        // radius of 100 with minFactor 0.5 gives a pruning radius of 200.
        Node BuildTree(int[] indices)
        {
            token.ThrowIfCancellationRequested();
            Node n = new() {
                MinX = double.PositiveInfinity,
                MinY = double.PositiveInfinity,
                MinZ = double.PositiveInfinity,
                MaxX = double.NegativeInfinity,
                MaxY = double.NegativeInfinity,
                MaxZ = double.NegativeInfinity
            };
            foreach (var i in indices)
            {
                var p = samples[i].Point;
                n.MinX = Math.Min(n.MinX, p.X); n.MaxX = Math.Max(n.MaxX, p.X);
                n.MinY = Math.Min(n.MinY, p.Y); n.MaxY = Math.Max(n.MaxY, p.Y);
                n.MinZ = Math.Min(n.MinZ, p.Z); n.MaxZ = Math.Max(n.MaxZ, p.Z);
                n.Radius = Math.Max(n.Radius,
                    (samples[i].Radius ?? options.Radius) / minFactor);
            }
            // Leaves hold at most 16 samples. Larger sets are split at the median along the widest
            // extent of the box.
            if (indices.Length <= 16)
            {
                n.Samples = indices;
                return n;
            }
            var dims = new[] { n.MaxX - n.MinX, n.MaxY - n.MinY, n.MaxZ - n.MinZ };
            // IndexOf picks the first maximum, so equal extents prefer X, then Y, then Z.
            var axis = Array.IndexOf(dims, dims.Max());
            Array.Sort(indices, (a, b) =>
            {
                double Value(int i) => axis switch
                {
                    0 => samples[i].Point.X,
                    1 => samples[i].Point.Y,
                    _ => samples[i].Point.Z
                };
                var c = Value(a).CompareTo(Value(b));
                // Equal coordinates are ordered by index, so the tree shape is deterministic.
                return c == 0 ? a.CompareTo(b) : c;
            });
            // Because the length is over 16, both halves are non-empty. For example, 17 indices
            // split into 8 and 9.
            var split = indices.Length / 2;
            n.Left = BuildTree(indices[..split]);
            n.Right = BuildTree(indices[split..]);
            return n;
        }

        // The state tuple is passed by ref, so every recursive call appends to the same candidate
        // list.
        void Search(Node node, ref (Point3D Centre, List<Neighbour> Candidates) state)
        {
            token.ThrowIfCancellationRequested();
            // Each of dx, dy and dz is the centre's distance outside the box on that axis, and is
            // zero when the centre lies within that axis range.
            var dx = Math.Max(0, Math.Max(node.MinX - state.Centre.X, state.Centre.X - node.MaxX));
            var dy = Math.Max(0, Math.Max(node.MinY - state.Centre.Y, state.Centre.Y - node.MaxY));
            var dz = Math.Max(0, Math.Max(node.MinZ - state.Centre.Z, state.Centre.Z - node.MaxZ));
            if (Norm(dx, dy, dz) > node.Radius)
                return;
            // Samples is null only for internal nodes, and BuildTree always sets both children on
            // those.
            if (node.Samples is null)
            {
                Search(node.Left!, ref state);
                Search(node.Right!, ref state);
                return;
            }
            foreach (var i in node.Samples)
            {
                var p = samples[i].Point;
                var ox = p.X - state.Centre.X;
                var oy = p.Y - state.Centre.Y;
                var oz = p.Z - state.Centre.Z;
                var a = Dot(axes[0], ox, oy, oz);
                var b = Dot(axes[1], ox, oy, oz);
                var c = Dot(axes[2], ox, oy, oz);
                var real = Norm(ox, oy, oz);
                var anisotropic = Norm(a * options.FactorA, b * options.FactorB, c * options.FactorC);
                // Each sample is tested against its own radius, or the default radius if it has
                // none. Distances that overflowed to a non-finite value are dropped.
                if (!double.IsFinite(real)
                    || !double.IsFinite(anisotropic)
                    || anisotropic > (samples[i].Radius ?? options.Radius))
                {
                    continue;
                }

                // The quadrant comes from the signs of a and b only, and zero counts as
                // non-negative: (+,+) gives 0, (+,-) gives 1, (-,-) gives 2 and (-,+) gives 3.
                var quadrant = a >= 0
                    ? b >= 0 ? 0 : 1
                    : b < 0 ? 2 : 3;
                state.Candidates.Add(new Neighbour(i, samples[i].HoleKey, quadrant, real, anisotropic));
            }
        }

        double ComparisonDistance(Neighbour n) => options.AnisotropicDistance
            ? n.AnisotropicDistance
            : n.RealDistance;
        // This is the log of d^-p. For example, p = 2 and d = 10 give -2·ln 10 ≈ -4.605, which
        // stands for the weight 1/100.
        double Weight(Neighbour n) => -(samples[n.Index].Power ?? options.Power) * Math.Log(ComparisonDistance(n));
        // Ties on distance are broken by sample index, so the order does not depend on the sort's
        // stability.
        int CompareNeighbours(Neighbour a, Neighbour b)
        {
            var c = ComparisonDistance(a).CompareTo(ComparisonDistance(b));
            return c != 0 ? c : a.Index.CompareTo(b.Index);
        }

        var root = BuildTree(all);
        var values = new double?[centres.Count][];
        var categoryCounts = new int[centres.Count];
        var categoryLengths = new int[centres.Count];
        // This holds the comparison distance of the nearest retained sample for the category
        // field.
        var category1Values = new double?[centres.Count];
        var withValues = 0;
        for (var c = 0; c < centres.Count; c++)
        {
            token.ThrowIfCancellationRequested();
            var state = (centres[c], new List<Neighbour>());
            Search(root, ref state);
            state.Item2.Sort((a, b) => CompareNeighbours(a, b));
            var value = new double?[fields];
            for (var f = 0; f < fields; f++)
            {
                token.ThrowIfCancellationRequested();
                // Only samples that have a value for this field are kept, and they stay in sorted
                // order.
                var candidates = state.Item2.Where(n => samples[n.Index].Values[f] is not null).ToArray();
                var retained = new List<Neighbour>();
                var holeCounts = new Dictionary<string, int>(StringComparer.Ordinal);
                // When the nearest candidate is at zero distance, only zero-distance candidates
                // are kept and averaged with equal weight. This avoids Weight taking the log of
                // zero. MaximumSamples does not limit this case.
                var coincident = candidates.Length > 0 && ComparisonDistance(candidates[0]) == 0d;
                foreach (var n in candidates)
                {
                    if (coincident && ComparisonDistance(n) != 0d)
                        break;
                    holeCounts.TryGetValue(n.Hole, out var count);
                    // A limit of zero or less disables the per-hole cap. For example, with a cap
                    // of 2, holes A, A, A, B keep A, A, B.
                    if (options.MaximumPerHole > 0 && count >= options.MaximumPerHole)
                        continue;
                    retained.Add(n);
                    holeCounts[n.Hole] = count + 1;
                    if (!coincident && options.MaximumSamples > 0 && retained.Count >= options.MaximumSamples)
                        break;
                }

                // With too few samples the field stays null. The category statistics for this
                // block also keep their defaults: 0 and null.
                if (retained.Count < options.MinimumSamples)
                    continue;
                var calculation = new List<(double Value, double Weight)>();
                if (coincident)
                    calculation.AddRange(retained.Select(n => (samples[n.Index].Values[f]!.Value, 1.0)));
                else
                {
                    var logWeights = retained.Select(Weight).ToList();
                    // Each quadrant without retained data may add a zero value at the search radius.
                    var missingHoleValues = options.MissingQuadrantsAsZero
                        ? 4 - retained.Select(n => n.Quadrant).Distinct().Count()
                        : 0;
                    // The zero-valued entries use the default Power and Radius, not any per-sample
                    // overrides.
                    var holeLogWeight = -options.Power * Math.Log(options.Radius);
                    // For example, log weights of -4.605 and -6.908 have a maximum of -4.605,
                    // which gives rescaled weights of 1 and about 0.1. Their ratio is unchanged.
                    var maxLogWeight = Math.Max(
                        logWeights.Max(),
                        missingHoleValues == 0 ? double.NegativeInfinity : holeLogWeight);
                    // Weights are exp(logWeight - maxLogWeight) to avoid overflow.
                    for (var i = 0; i < retained.Count; i++)
                        calculation.Add((
                            samples[retained[i].Index].Values[f]!.Value,
                            Math.Exp(logWeights[i] - maxLogWeight)));
                    // Each added pair has value 0, so every uncovered quadrant pulls the estimate
                    // toward zero.
                    for (var i = 0; i < missingHoleValues; i++)
                        calculation.Add((0d, Math.Exp(holeLogWeight - maxLogWeight)));
                }
                // The value and weight pairs are handed to AssayComposites.Mean to form the field
                // estimate.
                value[f] = AssayComposites.Mean(calculation);
                if (f == options.CategoryField)
                {
                    categoryLengths[c] = retained.Count;
                    // retained keeps the sorted order, so its first element is the nearest sample
                    // used.
                    category1Values[c] = ComparisonDistance(retained[0]);
                    // candidates ignores the per-hole and maximum-sample limits, while retained
                    // reflects them.
                    IReadOnlyList<Neighbour> range = options.CategoriesUseAllCandidates ? candidates : retained;
                    categoryCounts[c] = Category(range, options);
                }
            }

            values[c] = value;
            if (value.Any(v => v is not null))
                withValues++;
            // Progress is reported every 128 centres and at the last one. For example, c = 128 of
            // 1000 centres reports 12.
            if (c % 128 == 0 || c == centres.Count - 1)
                progress?.Report((c + 1) * 100 / Math.Max(1, centres.Count));
        }
        return new BlockIdwResult(values, categoryCounts, categoryLengths, category1Values, withValues);
    }

    /// <summary>
    /// One retained sample for an IDW block, with its source hole, quadrant and distances.
    /// </summary>
    public sealed record Neighbour(
        int Index,
        string Hole,
        int Quadrant,
        double RealDistance,
        double AnisotropicDistance);

    /// <summary>
    /// Calculates the four distance categories with the given candidates,
    /// comparison distances, enablement, unique-hole and quadrant checks.
    /// </summary>
    public static int Category(
        IReadOnlyList<Neighbour> neighbours,
        BlockIdwOptions options)
    {
        // Rules are tried in order, and the first one satisfied returns its 1-based number. A
        // result of 0 means no enabled rule passed.
        for (var category = 0; category < 4; category++)
        {
            var rule = options.Categories[category];
            if (!rule.Enabled) continue;
            // The distance test is strict, so a sample exactly at rule.Distance is outside.
            var inside = neighbours
                .Where(n => (options.AnisotropicDistance ? n.AnisotropicDistance : n.RealDistance) < rule.Distance)
                .ToArray();
            if (inside.Length < rule.MinimumSamples) continue;
            // Any needs one quadrant, the Two conditions two and the Three conditions three. Every
            // other condition needs all four.
            var required = rule.Condition switch
            {
                BlockCategoryCondition.Any => 1,
                BlockCategoryCondition.TwoSampleQuadrants
                    or BlockCategoryCondition.TwoHoleQuadrants => 2,
                BlockCategoryCondition.ThreeSampleQuadrants
                    or BlockCategoryCondition.ThreeHoleQuadrants => 3,
                _ => 4
            };
            if (rule.Condition is BlockCategoryCondition.TwoHoleQuadrants
                or BlockCategoryCondition.ThreeHoleQuadrants
                or BlockCategoryCondition.FourHoleQuadrants)
            {
                // A maximum bipartite matching of distinct holes to quadrants, not a simple
                // greedy first assignment: each quadrant is checked, and MatchQuadrant
                // follows augmenting paths so that hole-disjoint quadrants are counted.
                var owner = new Dictionary<string, int>(StringComparer.Ordinal);
                // This counts the quadrants that end up matched to distinct holes.
                var possible = 0;
                for (var quadrant = 0; quadrant < 4; quadrant++)
                    if (MatchQuadrant(quadrant, new HashSet<string>(StringComparer.Ordinal)))
                        possible++;
                if (possible >= required) return category + 1;
                // Each distinct hole in the quadrant is tried in turn. visited stops a hole being
                // revisited within one augmenting search. For example, if hole H lies in quadrants
                // 0 and 1 and hole K only in 0, quadrant 1 takes H after quadrant 0 is rematched
                // to K, which gives 2.
                bool MatchQuadrant(int quadrant, HashSet<string> visited)
                {
                    foreach (var hole in inside
                        .Where(n => n.Quadrant == quadrant)
                        .Select(n => n.Hole)
                        .Distinct(StringComparer.Ordinal))
                    {
                        if (!visited.Add(hole)) continue;
                        if (!owner.TryGetValue(hole, out var previous)
                            || MatchQuadrant(previous, visited))
                        {
                            owner[hole] = quadrant;
                            return true;
                        }
                    }
                    return false;
                }
            }
            else if (inside.Select(n => n.Quadrant).Distinct().Count() >= required)
                return category + 1;
        }
        return 0;
    }

    /// <summary>
    /// Each node holds a bounding box and a pruning radius. Internal nodes have Left and Right, and
    /// leaves have Samples.
    /// </summary>
    sealed class Node
    {
        public double MinX, MinY, MinZ, MaxX, MaxY, MaxZ, Radius;
        public Node? Left, Right;
        public int[]? Samples;
    }

    /// <summary>
    /// Projects an offset onto one rotated axis.
    /// </summary>
    static double Dot(Point3D axis, double x, double y, double z)
        => axis.X * x + axis.Y * y + axis.Z * z;

    /// <summary>
    /// Returns the vector length, scaled by the largest component to avoid overflow.
    /// </summary>
    static double Norm(double x, double y, double z)
    {
        // A zero vector returns 0, and a non-finite component is returned as is. For example,
        // (3e200, 4e200, 0) gives 4e200·√1.5625 = 5e200, whereas squaring the components directly
        // would overflow.
        var m = Math.Max(Math.Abs(x), Math.Max(Math.Abs(y), Math.Abs(z)));
        return m == 0 || !double.IsFinite(m) ? m
            : m * Math.Sqrt(x / m * (x / m) + y / m * (y / m) + z / m * (z / m));
    }
}
