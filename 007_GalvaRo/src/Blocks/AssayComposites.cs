/*
 * Turns each drill hole's assay intervals into composites: fixed-length, length-weighted averages
 * of every field, each placed at a 3D point on the hole trajectory. Generate checks the hole,
 * splits intervals into domain-labelled pieces with Emit, and groups contiguous same-domain pieces
 * into runs. It then cuts each run into windows that snap to nearby piece boundaries and averages
 * each window through Composite and Mean. Short end windows may be dropped or completed to full
 * length. The occupied list, shared within a hole, stops completions from overlapping composites
 * already written.
 */
using GarmeRen;

namespace GalvaRo.Blocks;

public static class AssayComposites
{
    /// <summary>
    /// Tolerance for comparing depths and interval ends, so float drift does not reject touching or
    /// end-aligned intervals.
    /// </summary>
    private const double Eps = 1e-8;
    /// <summary>
    /// Smaller guard used while stepping windows, so a position already at a boundary is not chosen
    /// again as the next stop.
    /// </summary>
    private const double Tiny = 1e-10;

    public static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);

    /// <summary>
    /// Returns the weighted mean. Values are scaled by the largest magnitude and weights by the
    /// largest weight to keep sums in range. For (10,2),(20,1): center 20, scale 2, sum 0.5+0.5=1,
    /// weight 1.5, result 1/1.5*20≈13.33, matching (20+20)/3.
    /// </summary>
    public static double Mean(IReadOnlyList<(double Value, double Weight)> terms)
    {
        if (terms.Count == 0) throw new ArgumentException("EmptyMean");
        var center = terms.Max(t => Math.Abs(t.Value));
        var scale = terms.Max(t => t.Weight);
        // All values are zero, so the mean is zero whatever the weights.
        if (center == 0) return 0;
        double sum = 0, weight = 0;
        foreach (var (value, raw) in terms)
        {
            var normalized = raw / scale;
            sum += value / center * normalized;
            weight += normalized;
        }
        // Each scaled value lies in [-1,1], so the clamp only trims rounding before the scale is
        // restored. A non-finite result, such as when every weight is zero, throws.
        var result = Math.Clamp(sum / weight, -1, 1) * center;
        if (!double.IsFinite(result)) throw new ArgumentException("InvalidGrade");
        return result;
    }

    /// <summary>
    /// Linearly interpolates the trajectory point at a measured depth. Depths up to Eps outside the
    /// surveyed range are clamped to the end stations; anything further throws.
    /// </summary>
    public static Point3D AtDepth(CompositeHole hole, double depth)
    {
        if (depth < hole.Depths[0] - Eps || depth > hole.Depths[^1] + Eps)
            throw new ArgumentException("InvalidTrajectory: " + hole.Name);
        depth = Math.Clamp(depth, hole.Depths[0], hole.Depths[^1]);
        var index = Array.BinarySearch(hole.Depths, depth);
        if (index >= 0) return hole.Path[index];
        // The complement of a negative search result is the first station deeper than depth.
        // Example: Depths [0,10], depth 4 gives index 1 and ratio 0.4.
        index = ~index;
        var ratio = (depth - hole.Depths[index - 1]) / (hole.Depths[index] - hole.Depths[index - 1]);
        var a = hole.Path[index - 1]; var b = hole.Path[index];
        return new Point3D(a.X + (b.X - a.X) * ratio, a.Y + (b.Y - a.Y) * ratio, a.Z + (b.Z - a.Z) * ratio);
    }

    /// <summary>
    /// Domains are half-open [From,To); the first match wins, and a depth outside every domain gets
    /// the empty name.
    /// </summary>
    static string DomainAt(CompositeHole hole, double depth) => hole.Domains.FirstOrDefault(d => depth >= d.From && depth < d.To)?.Name ?? "";

    /// <summary>
    /// Splits the span at the domain boundaries inside it and tests each sub-span's midpoint. An
    /// empty or inverted span counts as matching.
    /// </summary>
    static bool SameDomain(CompositeHole hole, double from, double to, string domain)
    {
        if (to <= from) return true;
        var cuts = hole.Domains.SelectMany(d => new[] { d.From, d.To }).Where(d => d > from && d < to).Append(from).Append(to).Distinct().Order().ToArray();
        return Enumerable.Range(1, cuts.Length - 1).All(i => DomainAt(hole, cuts[i - 1] + (cuts[i] - cuts[i - 1]) / 2) == domain);
    }

    public static CompositeResult Generate(IReadOnlyList<CompositeHole> holes, int fields, CompositeOptions options,
        CancellationToken token = default, IProgress<int>? progress = null)
    {
        // Hole keys must be unique under ordinal comparison, because output is later grouped and
        // sorted by key.
        options.Validate();
        if (fields < 1) throw new ArgumentException("NoFields");
        var output = new List<AssayComposite>();
        var input = 0;
        var skipped = 0;
        if (holes.Select(h => h.Key).Distinct(StringComparer.Ordinal).Count() != holes.Count) throw new ArgumentException("DuplicateHoles");
        for (var holeIndex = 0; holeIndex < holes.Count; holeIndex++)
        {
        token.ThrowIfCancellationRequested();
        var hole = holes[holeIndex];
        // Every filter except SubSample forces domain splitting. The Zones filter uses the hole's
        // zones as its domains.
        var filtered = options.Filter != CompositeFilter.SubSample;
        var respect = filtered || options.RespectDomains;
        if (options.Filter == CompositeFilter.Zones) hole = hole with { Domains = hole.Zones };
        var selected = options.IncludedDomains.ToHashSet(StringComparer.OrdinalIgnoreCase);
        // The trajectory needs at least two stations, matching depth and point counts, finite
        // points, and non-negative, strictly increasing depths.
        if (hole.Path.Length < 2 || hole.Path.Length != hole.Depths.Length || hole.Path.Any(p => !Finite(p)) ||
            hole.Depths.Any(d => !double.IsFinite(d) || d < 0) || hole.Depths.Zip(hole.Depths.Skip(1)).Any(b => b.Second <= b.First))
            throw new ArgumentException("InvalidTrajectory: " + hole.Name);
        var intervals = hole.Intervals.OrderBy(r => r.From).ToArray();
        input += intervals.Length;
        var previous = hole.Depths[0];
        foreach (var interval in intervals)
        {
            // Sorted intervals must be finite with positive length and must not overlap the
            // previous interval or start above the first station, beyond Eps. They must end within
            // the trajectory and carry exactly one finite-or-null value per field.
            if (!double.IsFinite(interval.From) || !double.IsFinite(interval.To) || interval.To <= interval.From ||
                interval.From < previous - Eps || interval.To > hole.Depths[^1] + Eps ||
                interval.Values.Length != fields || interval.Values.Any(v => v.HasValue && !double.IsFinite(v.Value)))
                throw new ArgumentException("InvalidIntervals: " + hole.Name);
            previous = interval.To;
        }
        if (intervals.Length == 0) continue;
        // Domains are checked only when they will be used, and must not overlap each other beyond
        // Eps.
        if (respect)
        {
            var last = double.NegativeInfinity;
            foreach (var d in hole.Domains.OrderBy(d => d.From))
            {
                if (!double.IsFinite(d.From) || !double.IsFinite(d.To) || d.To <= d.From || d.From < last - Eps)
                    throw new ArgumentException("InvalidDomains: " + hole.Name);
                last = d.To;
            }
        }
        var pieces = new List<Piece>();
        var allPieces = new List<Piece>();
        // Cuts an interval at the domain boundaries inside it and labels each piece by its
        // midpoint. allPieces keeps every piece, while pieces keeps only the selected domains, or
        // all pieces when no domains are listed. Pieces from one interval share its values array.
        void Emit(double from, double to, double?[] values)
        {
            var cuts = respect
                ? hole.Domains.SelectMany(d => new[] { d.From, d.To }).Where(d => d > from && d < to).Append(from).Append(to).Distinct().Order().ToArray()
                : [from, to];
            for (var j = 1; j < cuts.Length; j++)
            {
                var domain = respect ? DomainAt(hole, (cuts[j - 1] + cuts[j]) / 2) : "";
                allPieces.Add(new Piece(cuts[j - 1], cuts[j], values, domain));
                if (options.IncludedDomains.Length == 0 || selected.Contains(domain)) pieces.Add(new Piece(cuts[j - 1], cuts[j], values, domain));
            }
        }
        var last0 = intervals[0].From;
        foreach (var interval in intervals)
        {
            token.ThrowIfCancellationRequested();
            // With MissingAsZero, a gap between intervals becomes a piece of nulls, which
            // Composite later counts as zero.
            if (options.MissingAsZero && interval.From > last0 + Eps) Emit(last0, interval.From, new double?[fields]);
            Emit(interval.From, interval.To, interval.Values);
            last0 = interval.To;
        }
        var runs = new List<List<Piece>>();
        foreach (var piece in pieces)
        {
            // A new run starts at any gap wider than Eps or at a domain change, compared without
            // case.
            if (runs.Count == 0 || Math.Abs(runs[^1][^1].To - piece.From) > Eps ||
                !string.Equals(runs[^1][^1].Domain, piece.Domain, StringComparison.OrdinalIgnoreCase))
                runs.Add([]);
            runs[^1].Add(piece);
        }
        var occupied = new List<(double From, double To)>();
        // For each field, weights every part by its overlap with the coverage span. Nulls are
        // skipped unless MissingAsZero counts them as 0. A window with no value in any field is
        // neither written nor marked occupied.
        void Composite(double from, double to, IReadOnlyList<Piece> parts, double coverageFrom, double coverageTo)
        {
            var values = new double?[fields];
            for (var field = 0; field < fields; field++)
            {
                var terms = new List<(double Value, double Weight)>();
                foreach (var source in parts)
                {
                    var overlap = Math.Min(coverageTo, source.To) - Math.Max(coverageFrom, source.From);
                    if (overlap <= 0) continue;
                    if (source.Values[field].HasValue) terms.Add((source.Values[field]!.Value, overlap));
                    else if (options.MissingAsZero) terms.Add((0, overlap));
                }
                if (terms.Count > 0) values[field] = Mean(terms);
            }
            if (values.All(v => !v.HasValue)) return;
            occupied.Add((from, to));
            output.Add(new AssayComposite
            {
                HoleKey = hole.Key,
                HoleName = hole.Name,
                From = from,
                To = to,
                Point = AtDepth(hole, (from + to) / 2),
                Domain = parts[0].Domain,
                Values = values
            });
        }
        foreach (var run in runs)
        {
        token.ThrowIfCancellationRequested();
        // A Length of zero writes one composite per piece, with no windows.
        if (options.Length == 0)
        {
            foreach (var p in run) Composite(p.From, p.To, [p], p.From, p.To);
            continue;
        }
        var start = run[0].From;
        var end = run[^1].To;
        if ((end - start) / options.Length > 10_000_000) throw new ArgumentException("TooManyComposites");
        var windows = new List<(double From, double To, bool Tail)>();
        var bounds = run.SelectMany(p => new[] { p.From, p.To }).Distinct().Order().ToArray();
        // Steps from the run start, or from its end when Reverse is set, until within Tiny of the
        // far end.
        for (var pos = options.Reverse ? end : start; options.Reverse ? pos > start + Tiny : pos < end - Tiny;)
        {
            token.ThrowIfCancellationRequested();
            var direction = options.Reverse ? -1 : 1;
            var nominal = pos + direction * options.Length;
            var delta = options.Length * options.TolerancePercent / 100;
            var low = nominal - delta;
            var high = nominal + delta;
            // The stop is the piece boundary nearest the nominal step within ±TolerancePercent of
            // Length, if one lies strictly ahead. Otherwise it is the nominal step clamped to the
            // run. Example: run 0–25, Length 10, 10% tolerance, boundary at 9.5: stops at 9.5,
            // then 19.5, then 25.
            var stop = Math.Clamp(nominal, start, end);
            var distance = double.PositiveInfinity;
            var first = Array.BinarySearch(bounds, low);
            if (first < 0) first = ~first;
            for (var i = first; i < bounds.Length && bounds[i] <= high + Tiny; i++)
            {
                var candidate = bounds[i];
                if (direction * (candidate - pos) <= Tiny) continue;
                var current = Math.Abs(candidate - nominal);
                if (current < distance) { distance = current; stop = candidate; }
            }
            if (direction * (stop - pos) <= 0) throw new ArgumentException("InvalidCompositeOptions");
            var a = Math.Min(pos, stop);
            var b = Math.Max(pos, stop);
            // Tail marks the window that reaches the run's far end. In the example above,
            // [19.5,25] is the tail.
            windows.Add((a, b, Math.Abs(stop - (options.Reverse ? start : end)) < Eps));
            pos = stop;
        }
        var firstPiece = 0;
        // Reverse runs produce their windows from the end backwards. Sorting by From lets firstPiece
        // move forward only.
        foreach (var window in windows.OrderBy(w => w.From))
        {
            token.ThrowIfCancellationRequested();
            var a = window.From;
            var b = window.To;
            while (firstPiece < run.Count && run[firstPiece].To <= a + Tiny) firstPiece++;
            var part = new List<Piece>();
            for (var i = firstPiece; i < run.Count && run[i].From < b - Tiny; i++) part.Add(run[i]);
            var covered = part.ToArray();
            // A tail is short when it is below Length less the tolerance. In the example, 5.5 < 9
            // makes it short.
            var shortTail = window.Tail && b - a < options.Length * (1 - options.TolerancePercent / 100) - Eps;
            if (shortTail && options.Tail == CompositeTail.Discard) { skipped++; continue; }
            if (shortTail && options.Tail is CompositeTail.CompleteLast or CompositeTail.CompleteFirst)
            {
                var completion = options.Length - (b - a);
                var extendedFrom = a;
                var extendedTo = b;
                // The completion extends the window away from the run, past its end when forward
                // and before its start when Reverse, to exactly Length.
                if (options.Reverse) extendedFrom -= completion; else extendedTo += completion;
                var overlap = covered.Where(p => p.Values[0].HasValue)
                    .Select(p => (Value: p.Values[0]!.Value, Weight: Math.Min(b, p.To) - Math.Max(a, p.From))).ToList();
                // Field 0's mean over the window is diluted as if the completion were zero.
                // Example: mean 2.0 over 5.5 of 10 gives 1.1, with completion 45%.
                double? completedValue = overlap.Count == 0 ? null : Mean(overlap) * (b - a) / options.Length;
                var completedPercent = completion / options.Length * 100;
                // The completion passes if it stays within MaximumCompletionPercent, or if the
                // diluted grade reaches MinimumDilutedGrade. A null grade fails the grade test.
                var concentrationOk = completedPercent <= options.MaximumCompletionPercent + Eps ||
                    options.MinimumDilutedGrade is { } minimum && completedValue >= minimum;
                var inside = extendedFrom >= hole.Depths[0] && extendedTo <= hole.Depths[^1];
                // When domains are respected, both extension spans must lie in the run's domain.
                // One of them is empty and so passes.
                var sameDomain = !respect || SameDomain(hole, extendedFrom, a, run[0].Domain) && SameDomain(hole, b, extendedTo, run[0].Domain);
                var sample = options.Reverse ? covered[0] : covered[^1];
                // The filler repeats the values of the piece at the tail end for CompleteLast and
                // uses zeros otherwise.
                var zero = options.Tail == CompositeTail.CompleteLast ? sample.Values : new double?[fields].Select(_ => (double?)0).ToArray();
                var completion0 = options.Reverse ? new Piece(extendedFrom, a, zero, sample.Domain) : new Piece(b, extendedTo, zero, sample.Domain);
                if (filtered)
                {
                    var extraFrom = completion0.From;
                    var extraTo = completion0.To;
                    // Under a filter, the extension is rejected if it overlaps any selected piece
                    // or any composite already written.
                    if (pieces.Any(p => Math.Min(extraTo, p.To) - Math.Max(extraFrom, p.From) > Eps) ||
                        occupied.Any(p => Math.Min(extendedTo, p.To) - Math.Max(extendedFrom, p.From) > Eps))
                    { skipped++; continue; }
                    var add = new List<Piece>();
                    var at = extraFrom;
                    // Rebuilds the extension from all pieces, including unselected domains, and
                    // fills the gaps between them with filler values. Every rebuilt piece takes
                    // the tail piece's domain.
                    foreach (var p in allPieces.Where(p => p.To > extraFrom && p.From < extraTo))
                    {
                        var f = Math.Max(extraFrom, p.From);
                        var t = Math.Min(extraTo, p.To);
                        if (f > at) add.Add(new Piece(at, f, zero, sample.Domain));
                        add.Add(new Piece(f, t, p.Values, sample.Domain));
                        at = t;
                    }
                    if (at < extraTo) add.Add(new Piece(at, extraTo, zero, sample.Domain));
                    covered = [.. covered, .. add];
                    // The grade is recomputed over the full extended span from real data. The
                    // domain check is dropped because the filler pieces carry the run's domain.
                    var completedInterval = covered.Where(p => p.Values[0].HasValue || options.MissingAsZero);
                    var completedTerms = completedInterval.Select(p => (Value: p.Values[0] ?? 0, Weight: Math.Min(extendedTo, p.To) - Math.Max(extendedFrom, p.From)))
                        .Where(t => t.Weight > 0).ToList();
                    completedValue = completedTerms.Count == 0 ? null : Mean(completedTerms);
                    concentrationOk = completedPercent <= options.MaximumCompletionPercent + Eps ||
                        options.MinimumDilutedGrade is { } minimum2 && completedValue >= minimum2;
                    sameDomain = true;
                }
                else covered = [.. covered, completion0];
                // A failed completion is counted as skipped; otherwise the composite spans the
                // extended window.
                if (!concentrationOk || !inside || !sameDomain) { skipped++; continue; }
                a = extendedFrom; b = extendedTo;
            }
            Composite(a, b, covered, a, b);
        }
        }
        // Integer percent of holes processed so far.
        var progressValue = (holeIndex + 1) * 100 / Math.Max(1, holes.Count);
        if (progress is not null) progress.Report(progressValue);
        }
        // Composites are ordered by hole key, then depth. input counts all intervals read, and
        // skipped counts discarded or rejected tails.
        return new CompositeResult(output.OrderBy(s => s.HoleKey, StringComparer.Ordinal).ThenBy(s => s.From).ToList(), input, skipped);
    }

    /// <summary>
    /// A depth span with its per-field values and the domain name it was assigned.
    /// </summary>
    private sealed record Piece(double From, double To, double?[] Values, string Domain);
}
