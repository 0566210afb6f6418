/*
 * Splits a drill hole's lithology and assay intervals at the edges of selected zones, so that each
 * piece can be drawn normally or faded. The constructor gives each 3D point a cumulative depth and
 * records the depths where the path bends. It also clips each chosen zone to that depth range as a
 * labelled polyline, and merges the zone ranges into sorted, non-overlapping spans.
 * LithologyIntervals and AssayIntervals then cut each row through Parts at those spans and at
 * trajectory vertices. DisplayColor fades the parts whose midpoint lies outside every span. Zone
 * names are compared case-insensitively throughout.
 */
namespace GarmeRen;

/// <summary>Apply the visualization group's zone selection to render-only intervals.</summary>
public sealed class SondeoZoneDisplay
{
    /// <summary>
    /// True only for lithology parts built here that start at a path bend which is not a zone edge.
    /// </summary>
    public static bool LithologyJointAtStart(SondeoIntervalo interval) => interval is LithologyPart p && p.JoinAtStart;
    public static string Name(SondeoIntervalo zone)
    {
        // Falls back to Descripcion when Valor is null or whitespace; the null-coalescing step
        // then covers a null Descripcion.
        string value = string.IsNullOrWhiteSpace(zone.Valor) ? zone.Descripcion : zone.Valor;
        return (value ?? "").Trim();
    }
    /// <summary>
    /// Empty names are dropped, and duplicates that differ only in case collapse to one entry
    /// before the culture-aware sort.
    /// </summary>
    public static string[] Available(IEnumerable<Sondeo> holes) => holes
        .SelectMany(h => h.Zonas ?? new List<SondeoIntervalo>()).Select(Name)
        .Where(s => s.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase)
        .OrderBy(s => s, StringComparer.CurrentCultureIgnoreCase).ToArray();
    public static string[] Available(IEnumerable<Sondeo> holes, SondeoGroup group)
    {
        // A non-empty catalog replaces the hole-derived names entirely; either source is trimmed
        // and deduplicated the same way.
        var names = group.ZoneCatalog is { Count: > 0 }
            ? group.ZoneCatalog.Select(z => z.Name)
            : Available(holes);
        return names
            .Select(s => s.Trim()).Where(s => s.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase)
            .OrderBy(s => s, StringComparer.CurrentCultureIgnoreCase).ToArray();
    }
    // Stable, high-contrast colors per zone name.
    public static int ColorFor(string name)
    {
        int[] palette = [System.Drawing.Color.DeepPink.ToArgb(), System.Drawing.Color.DarkOrange.ToArgb(),
            System.Drawing.Color.MediumPurple.ToArgb(), System.Drawing.Color.Teal.ToArgb(),
            System.Drawing.Color.Crimson.ToArgb(), System.Drawing.Color.RoyalBlue.ToArgb()];
        // FNV-1a over the upper-cased name, so "ore" and "ORE" get the same color; the unsigned
        // hash modulo 6 picks a palette entry.
        uint hash = 2166136261;
        foreach (char c in name.ToUpperInvariant()) hash = (hash ^ c) * 16777619;
        return palette[hash % (uint)palette.Length];
    }

    readonly Sondeo hole;
    readonly double[] depths;
    readonly Point3D[] points;
    /// <summary>
    /// Merged zone spans, sorted by From with no overlaps; Parts cuts and classifies against these.
    /// </summary>
    readonly (double From, double To)[] selected;
    bool HasTrajectory { get; }
    /// <summary>
    /// Depths of interior vertices where the path changes direction.
    /// </summary>
    readonly HashSet<double> bends = [];

    public IReadOnlyList<Zone> Zones { get; }
    public bool Enabled { get; }
    public sealed record Zone(string Name, int ColorArgb, double From, double To, IReadOnlyList<Point3D> Path, Point3D LabelPoint);

    public SondeoZoneDisplay(Sondeo hole, SondeoGroup group)
    {
        this.hole = hole;
        // && binds tighter than ||, so Selected also needs at least one name; a null list compares
        // as not greater than zero.
        Enabled = group.ZoneSelection == SondeoZoneSelection.All
               || group.ZoneSelection == SondeoZoneSelection.Selected && group.SelectedZones?.Count > 0;
        points = hole.Puntos3D?.ToArray() ?? Array.Empty<Point3D>();
        depths = new double[points.Length];
        // Deviation Distancia is the measured depth, so use it for the path length.
        bool distance = hole.Desviaciones?.Count == points.Length && points.Length > 1
            && hole.Desviaciones[0].Distancia == 0
            && hole.Desviaciones.All(d => double.IsFinite(d.Distancia))
            && hole.Desviaciones.Zip(hole.Desviaciones.Skip(1), (a, b) => b.Distancia > a.Distancia).All(x => x);
        // Without usable deviation distances, depth is the running straight-line length from 0;
        // for example, points (0,0,0) and (3,4,0) give depths 0 and 5.
        for (int i = 0; i < points.Length; ++i)
            if (distance) depths[i] = hole.Desviaciones![i].Distancia;
            else if (i > 0)
            {
                var p = points[i - 1]; var c = points[i];
                depths[i] = depths[i - 1] + Math.Sqrt(
                    (c.X - p.X) * (c.X - p.X) + (c.Y - p.Y) * (c.Y - p.Y) + (c.Z - p.Z) * (c.Z - p.Z));
            }
        // Requires the depth to increase overall, and every coordinate to be finite.
        HasTrajectory = points.Length > 1 && depths.All(double.IsFinite) && depths[^1] > depths[0]
            && points.All(p => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z));
        if (HasTrajectory)
            for (int i = 1; i < points.Length - 1; ++i)
            {
                var a = points[i - 1]; var b = points[i]; var c = points[i + 1];
                double dx1 = b.X - a.X, dy1 = b.Y - a.Y, dz1 = b.Z - a.Z;
                double dx2 = c.X - b.X, dy2 = c.Y - b.Y, dz2 = c.Z - b.Z;
                double den = Math.Sqrt(dx1 * dx1 + dy1 * dy1 + dz1 * dz1)
                             * Math.Sqrt(dx2 * dx2 + dy2 * dy2 + dz2 * dz2);
                // A cosine below 1 − 1e-10 between consecutive segments marks a bend; a
                // zero-length segment gives den 0 and never counts.
                if (den > 0 && (dx1 * dx2 + dy1 * dy2 + dz1 * dz2) / den < 0.9999999999) bends.Add(depths[i]);
            }
        var zones = new List<Zone>();
        if (Enabled && points.Length > 1 && depths.All(double.IsFinite))
        {
            var keep = (group.SelectedZones ?? []).ToHashSet(StringComparer.OrdinalIgnoreCase);
            foreach (var zone in hole.Zonas ?? [])
            {
                string name = Name(zone);
                if (name.Length == 0 || group.ZoneSelection == SondeoZoneSelection.Selected && !keep.Contains(name)
                    || !double.IsFinite(zone.Desde) || !double.IsFinite(zone.Hasta)) continue;
                // Clips the zone to the trajectory's depth range; a zone lying entirely outside it
                // yields to <= from and is skipped.
                double from = Math.Max(depths[0], zone.Desde), to = Math.Min(depths[^1], zone.Hasta);
                if (to <= from) continue;
                // The path starts and ends at interpolated points and keeps only the vertices
                // strictly inside, and the label sits at the middle depth.
                var path = new List<Point3D> { At(from) };
                for (int i = 1; i < depths.Length - 1; ++i)
                    if (depths[i] > from && depths[i] < to) path.Add(points[i]);
                path.Add(At(to));
                zones.Add(new Zone(name, ColorFor(name), from, to, path, At(from + (to - from) / 2)));
            }
        }
        Zones = zones;
        var merged = new List<(double From, double To)>();
        // Sorting by From lets each zone merge only with the last span: [2,5] and [4,8] become
        // [2,8], and touching [2,5] and [5,6] become [2,6].
        foreach (var z in zones.OrderBy(z => z.From))
            if (merged.Count > 0 && z.From <= merged[^1].To) merged[^1] = (merged[^1].From, Math.Max(merged[^1].To, z.To));
            else merged.Add((z.From, z.To));
        selected = merged.ToArray();
    }

    Point3D At(double d)
    {
        // Needs ascending depths and at least two points; the Clamp step would throw on fewer
        // points.
        int i = Array.BinarySearch(depths, d);
        if (i >= 0) return points[i];
        // ~i is the insertion index, and clamping to 1..Length-1 extrapolates beyond the ends
        // along the first or last segment. With depths 0, 5, 10 and d = 7, i = 2 and f = (7−5)/5 =
        // 0.4.
        i = Math.Clamp(~i, 1, points.Length - 1);
        double f = depths[i] - depths[i - 1] > 0 ? (d - depths[i - 1]) / (depths[i] - depths[i - 1]) : 0;
        var a = points[i - 1]; var b = points[i];
        return new Point3D(a.X + (b.X - a.X) * f, a.Y + (b.Y - a.Y) * f, a.Z + (b.Z - a.Z) * f);
    }
    // Cuts a property-change interval at every selected zone boundary; the midpoint classifies each part.
    IEnumerable<(double From, double To, Point3D A, Point3D B, bool Outside)> Parts(double from, double to, Point3D a, Point3D b)
    {
        // Non-finite or empty intervals produce no parts.
        if (!double.IsFinite(from) || !double.IsFinite(to) || to <= from) yield break;
        if (HasTrajectory) { from = Math.Max(from, depths[0]); to = Math.Min(to, depths[^1]); if (to <= from) yield break; }
        // The SortedSet removes duplicate cut depths and returns them in ascending order.
        var cuts = new SortedSet<double> { from, to };
        foreach (var (f, t) in selected) { if (f > from && f < to) cuts.Add(f); if (t > from && t < to) cuts.Add(t); }
        // Starts at the first vertex strictly after from, so every part between cuts is one
        // straight piece of the path.
        if (HasTrajectory) { int first = Array.BinarySearch(depths, from); first = first >= 0 ? first + 1 : ~first; for (int i = first; i < depths.Length && depths[i] < to; ++i) if (depths[i] > from) cuts.Add(depths[i]); }
        double[] edges = cuts.ToArray();
        for (int k = 1; k < edges.Length; ++k)
        {
            double f = edges[k - 1], t = edges[k], middle = f + (t - f) / 2;
            // Inside the trajectory range, points come from the path. Otherwise they come from
            // linear interpolation between the row's own end points across from..to.
            Point3D At(double d) => HasTrajectory && d >= depths[0] && d <= depths[^1]
                ? this.At(d) : new Point3D(a.X + (b.X - a.X) * (d - from) / (to - from), a.Y + (b.Y - a.Y) * (d - from) / (to - from), a.Z + (b.Z - a.Z) * (d - from) / (to - from));
            // Spans are treated as half-open, [From, To), when testing the midpoint.
            yield return (f, t, At(f), At(t), !selected.Any(z => middle >= z.From && middle < z.To));
        }
    }
    sealed class LithologyPart : SondeoIntervalo { public bool Outside, JoinAtStart; }
    sealed class AssayPart : SondeoIntervaloMulti { public bool Outside; }
    public IEnumerable<SondeoIntervalo> LithologyIntervals()
    {
        foreach (var row in hole.Lithologias ?? [])
        {
            // With a trajectory, rows are still cut at vertices even if no zones are selected, so
            // that the parts follow the path.
            if (!HasTrajectory && !Enabled) { yield return row; continue; }
            foreach (var p in Parts(row.Desde, row.Hasta, row.PuntoInicio, row.PuntoFin))
                yield return new LithologyPart { Desde = p.From, Hasta = p.To, PuntoInicio = p.A, PuntoFin = p.B,
                    Outside = Enabled && p.Outside, JoinAtStart = p.From > row.Desde && bends.Contains(p.From) && !selected.Any(z => z.From == p.From || z.To == p.From),
                    IdItem = row.IdItem, Valor = row.Valor, Descripcion = row.Descripcion, ColorArgb = row.ColorArgb };
        }
    }
    public IEnumerable<SondeoIntervaloMulti> AssayIntervals()
    {
        foreach (var row in hole.Assays ?? [])
        {
            // Assays are not cut at vertices: with the selection disabled, each row passes through
            // unchanged.
            if (!Enabled) { yield return row; continue; }
            foreach (var p in Parts(row.Desde, row.Hasta, row.PuntoInicio, row.PuntoFin))
                yield return new AssayPart
                {
                    Desde = p.From, Hasta = p.To, PuntoInicio = p.A, PuntoFin = p.B, Outside = p.Outside,
                    Valores = row.Valores
                };
        }
    }
    public static int DisplayColor(int argb, object interval)
    {
        // Only parts flagged Outside change; every other interval keeps argb as given.
        if (interval is not (LithologyPart { Outside: true } or AssayPart { Outside: true })) return argb;
        var source = System.Drawing.Color.FromArgb(argb);
        // A value with zero alpha is reinterpreted as an OLE color.
        if (source.A == 0) source = System.Drawing.ColorTranslator.FromOle(argb);
        // Keeps 18% of the alpha; for example, 255 becomes Math.Round(45.9) = 46.
        return System.Drawing.Color.FromArgb((int)Math.Round(source.A * .18), source.R, source.G, source.B).ToArgb();
    }
}
