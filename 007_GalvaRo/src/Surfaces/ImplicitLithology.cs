/*
 * Builds a closed mesh for one lithology category from borehole logs. ZoneSegments relabels a
 * hole's intervals into alternating inside and outside stretches over its full depth. Constraints
 * samples those segments into deduplicated interior, exterior and contact controls. Generate fits
 * a scalar field to the controls, clips it to the model box and an optional upper surface,
 * extracts an isosurface, then rejects the mesh unless every edge joins two faces with opposite
 * directions and the enclosed volume is positive. Progress runs 0–60 while fitting, 60–95 while
 * triangulating and 95–100 while checking the mesh.
 */
using GalvaRo.Blocks;
using System.Globalization;
using System.Collections.Immutable;
using GalvaRo.Lines;
using GarmeRen;

namespace GalvaRo.Surfaces;

/// <summary>
/// Volume is the signed volume summed in Generate, so it is always positive here, and Residual
/// comes from the fitted field.
/// </summary>
public sealed record ImplicitLithologyResult(BlockEnvelopeResult Mesh, ImplicitControl[] Controls,
    double Volume, double Residual)
{
    /// <summary>
    /// Null when Generate used legacy sampling.
    /// </summary>
    public ImplicitSamplingStatistics Sampling { get; init; }
    public double RegularizationUsed { get; init; }
    public double GeneralRegularizationUsed { get; init; }
    public ImplicitLocalEllipsoid[] LocalEllipsoids { get; init; } = [];
    /// <summary>
    /// Counted only when local ellipsoids are enabled; otherwise stays 0.
    /// </summary>
    public int DisconnectedLinks { get; init; }
}

public static class ImplicitLithology
{
    /// <summary>
    /// Divides the smallest radius by 4 plus twice the detail level, e.g. smallest radius 100 with
    /// detail 2 gives 100 / 8 = 12.5.
    /// </summary>
    public static double AdaptiveControlSpacing(LithologyModelParameters options) =>
        options.Radii().Min() / (4 + 2 * (int)options.ImplicitDetail);

    /// <summary>
    /// Returns segments covering the whole hole from top to bottom, with the matching intervals
    /// merged and every gap between them marked as outside.
    /// </summary>
    public static List<LithologySegment> ZoneSegments(Sondeo hole,
        IReadOnlyList<SondeoIntervalo> zones, string category)
    {
        // Stored 3D points are used when there are at least two; otherwise the trajectory is
        // computed from the collar and deviation records.
        var points = hole.Puntos3D.Count >= 2
            ? hole.Puntos3D
            : SondeoTrajectory.Calculate(hole.X0, hole.Y0, hole.Z0, hole.Desviaciones);
        if (points.Count < 2)
            throw new ArgumentException("InvalidTrajectory");
        double top = 0, bottom = 0;
        // When deviations pair one-to-one with points, the depth range comes from the first and
        // last survey distance; otherwise top stays 0 and bottom is the summed polyline length.
        if (hole.Desviaciones.Count == points.Count)
        {
            top = hole.Desviaciones[0].Distancia;
            bottom = hole.Desviaciones[^1].Distancia;
        }
        else
            for (int i = 1; i < points.Count; i++)
            {
                var a = points[i - 1]; var b = points[i];
                bottom += Math.Sqrt(
                    (a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y) +
                    (a.Z - b.Z) * (a.Z - b.Z));
            }
        if (!double.IsFinite(top) || !double.IsFinite(bottom) || top < 0 || bottom <= top)
            throw new ArgumentException("InvalidTrajectory");

        // Sorting by start lets the merge below compare each interval only with the last merged
        // one.
        var selected = zones.Where(z => string.Equals(Value(z), category,
            StringComparison.OrdinalIgnoreCase)).OrderBy(z => z.Desde).ToArray();
        var merged = new List<(double Start, double End)>();
        foreach (var z in selected)
        {
            if (!double.IsFinite(z.Desde) || !double.IsFinite(z.Hasta) ||
                z.Desde < 0 || z.Hasta <= z.Desde)
                throw new ArgumentException("InvalidIntervals");
            // Intervals may pass either end by up to 1e-8 and are then clamped to the hole's
            // range.
            if (z.Desde < top - 1e-8 || z.Hasta > bottom + 1e-8)
                throw new ArgumentException("InvalidTrajectory");
            double start = Math.Max(top, z.Desde), end = Math.Min(bottom, z.Hasta);
            // Overlapping or touching intervals are joined, e.g. [2,5] then [4,8] become [2,8],
            // while a later [9,10] starts a new run.
            if (merged.Count > 0 && start <= merged[^1].End + 1e-8)
                merged[^1] = (merged[^1].Start, Math.Max(merged[^1].End, end));
            else merged.Add((start, end));
        }
        var rows = new List<SondeoIntervalo>();
        double cursor = top;
        // Zero-length gaps are skipped, for example when a zone starts exactly at the top.
        void add(double from, double to, bool inside)
        {
            if (to <= from) return;
            // Gaps get a fixed label beginning with a null character instead of the category, and
            // all rows take the first selected interval's colour, or 0 when none matched.
            rows.Add(new SondeoIntervalo
            {
                Desde = from,
                Hasta = to,
                Valor = inside ? category : "\0outside-zone",
                ColorArgb = selected.FirstOrDefault()?.ColorArgb ?? 0
            });
        }
        // With top 0, bottom 20 and merged runs [2,8] and [12,15], the rows are outside 0–2,
        // inside 2–8, outside 8–12, inside 12–15 and outside 15–20.
        foreach (var item in merged)
        {
            add(cursor, item.Start, false);
            add(item.Start, item.End, true);
            cursor = item.End;
        }
        add(cursor, bottom, false);
        // Copies the hole's identity and trajectory but replaces its lithologies with the rebuilt
        // rows.
        var rock = new Sondeo
        {
            Id = hole.Id,
            Nombre = hole.Nombre,
            Puntos3D = points,
            Desviaciones = hole.Desviaciones,
            Lithologias = rows
        };
        return LithologyModel.FromBorehole(rock);
    }

    /// <summary>
    /// Label priority is the trimmed value, then the trimmed description, then a positive item id
    /// in invariant culture, else an empty string.
    /// </summary>
    internal static string Value(SondeoIntervalo z) =>
        !string.IsNullOrWhiteSpace(z.Valor) ? z.Valor.Trim() :
        !string.IsNullOrWhiteSpace(z.Descripcion) ? z.Descripcion.Trim() :
        z.IdItem > 0 ? z.IdItem.ToString(CultureInfo.InvariantCulture) : "";

    /// <summary>
    /// Each segment is cut into equal pieces no longer than spacing, with one control at each
    /// piece's midpoint; endpoints become contacts where inside and outside segments meet on the
    /// same hole. Manual controls are merged last, and the result is sorted by X, Y, Z so its order
    /// does not depend on dictionary order.
    /// </summary>
    public static ImplicitControl[] Constraints(IReadOnlyList<LithologySegment> intervals,
        string category, double spacing, IReadOnlyList<ImplicitControl> manual = null,
        CancellationToken cancellation = default, int minimumSamples = 1)
    {
        if (!double.IsFinite(spacing) || spacing <= 0 || minimumSamples < 1 || minimumSamples > 8)
            throw new ArgumentException("InvalidParameters");

        // Bit mask per hole and endpoint: 1 when an inside segment ends there, 2 when an outside
        // one does, so 3 marks a contact between them.
        var boundary = new Dictionary<(string, double, double, double), int>();
        foreach (var s in intervals)
            foreach (var p in new[] { s.A, s.B })
            {
                var key = Key(s.Borehole, p);
                boundary.TryGetValue(key, out var value);
                boundary[key] = value | (Inside(s, category) ? 1 : 2);
            }
        var points = new Dictionary<(double, double, double), ImplicitControl>();
        // Caps both a single segment's sample count and the total number of distinct controls at
        // the memory budget divided by 256 bytes.
        long capacity = Math.Max(1, LithologyModelMemory.BudgetBytes() / 256);
        foreach (var segment in intervals)
        {
            cancellation.ThrowIfCancellationRequested();
            var kind = Inside(segment, category) ? ImplicitControlKind.Interior : ImplicitControlKind.Exterior;
            double dx = segment.B.X - segment.A.X, dy = segment.B.Y - segment.A.Y,
                   dz = segment.B.Z - segment.A.Z;
            // A segment of length 10 with spacing 3 gives ceil(3.33) = 4 samples at t = 0.125,
            // 0.375, 0.625 and 0.875; a zero-length segment gives 0 and falls back to
            // minimumSamples.
            double count = Math.Ceiling(Math.Sqrt(dx * dx + dy * dy + dz * dz) / spacing);
            if (!double.IsFinite(count) || count > capacity || count > int.MaxValue)
                throw new ArgumentException("ImplicitTooDense");
            int samples = Math.Max(minimumSamples, (int)count);
            for (int i = 0; i < samples; i++)
            {
                // Cancellation is checked once every 256 samples.
                if ((i & 255) == 0) cancellation.ThrowIfCancellationRequested();
                double t = (i + .5) / samples;
                Add(new ImplicitControl(new Point3D(segment.A.X + t * dx, segment.A.Y + t * dy,
                    segment.A.Z + t * dz), kind, segment.Borehole), points, capacity);
            }
            // An endpoint keeps the segment's own kind unless both bits are set in the mask.
            foreach (var p in new[] { segment.A, segment.B })
                Add(new ImplicitControl(p,
                    boundary[Key(segment.Borehole, p)] == 3 ? ImplicitControlKind.Contact : kind,
                    segment.Borehole), points, capacity);
        }
        if (manual is not null) foreach (var item in manual) Add(item, points, capacity);
        // The fit needs controls on both sides of the surface.
        if (!points.Values.Any(p => p.Kind == ImplicitControlKind.Interior))
            throw new ArgumentException("NoImplicitInterior");
        if (!points.Values.Any(p => p.Kind == ImplicitControlKind.Exterior))
            throw new ArgumentException("NoImplicitExterior");
        return points.Values.OrderBy(p => p.Position.X).ThenBy(p => p.Position.Y)
            .ThenBy(p => p.Position.Z).ToArray();
    }

    /// <summary>
    /// Runs in this order: link and ellipsoid setup, field fit, clipped evaluation, isosurface
    /// extraction, topology and volume check, then the link checks.
    /// </summary>
    public static ImplicitLithologyResult Generate(IReadOnlyList<ImplicitControl> controls,
        LithologyModelParameters options, int color,
        IReadOnlyList<ProjectionFace> upper = null, double regularization = 1e-5,
        CancellationToken cancellation = default, IProgress<int> progress = null,
        IProgress<ImplicitModelProgress> detailProgress = null,
        IReadOnlyList<ImplicitIntervalLink> links = null,
        IReadOnlyList<ImplicitLocalEllipsoid> localEllipsoids = null)
    {
        options.Grid();
        cancellation.ThrowIfCancellationRequested();
        links ??= [];
        ImplicitIntervalLinks.ValidateResolution(links, options);
        var localFields = ImplicitLocalEllipsoids.Capture(options, localEllipsoids, links);
        // With local ellipsoids the controls are used as given; otherwise the interval links are
        // correlated into the control set.
        var effectiveControls = options.UseLocalEllipsoids
            ? controls.ToArray()
            : ImplicitIntervalLinks.Correlate(controls, links, options, cancellation);
        var reporter = new ImplicitProgressReporter(progress, detailProgress);
        // Fitting progress is scaled into the first 60 percent of the overall range.
        var overallReporter = new InlineImplicitProgress<ImplicitModelProgress>(
            p => reporter.Report(p with { Percent = p.Percent * 60 / 100 }));
        bool isGeneralEllipsoid(ImplicitLocalEllipsoid e) =>
            !ImplicitLocalEllipsoids.SameMetric(e.Definition, ImplicitLocalEllipsoids.General(options));
        // The general constructor is used when any captured local field's metric differs from the
        // global ellipsoid; otherwise the stationary fit is used.
        var field = localFields.Any(isGeneralEllipsoid)
            ? new CompactRbfField(effectiveControls, options, regularization, cancellation,
                overallReporter, localFields)
            : CompactRbfField.FitStationary(effectiveControls, options, regularization,
                options.ImplicitSampling == ImplicitSamplingMode.Adaptive,
                cancellation, overallReporter);
        var regularizationUsed = field.RegularizationUsed;
        reporter.Report(new ImplicitModelProgress(ImplicitModelStage.Triangulating, 60, 0, double.NaN));
        var surface = upper is null ? null : new UpperSurfaceLimit(upper, cancellation);
        double scale = Math.Min(options.SizeX, Math.Min(options.SizeY, options.SizeZ));
        Func<Point3D, double> evaluateField =
            options.ImplicitSampling == ImplicitSamplingMode.Adaptive
                ? field.EvaluateAdaptive : field.Evaluate;
        Func<Point3D, double> detectionField = p =>
        {
            double value = evaluateField(p);
            // Taking the minimum with the normalised distance to the nearest box face forces the
            // value to zero at the box walls, so the surface closes there. For example, a point 5
            // units inside the box with scale 50 bounds the value at 0.1.
            double bounds = Math.Min(Math.Min(p.X - options.MinX, options.MaxX - p.X),
                Math.Min(Math.Min(p.Y - options.MinY, options.MaxY - p.Y),
                Math.Min(p.Z - options.MinZ, options.MaxZ - p.Z))) / scale;
            value = Math.Min(value, bounds);
            if (surface is not null)
            {
                // Points outside the upper surface's coverage count as outside; elsewhere the
                // value is capped by the normalised height below the surface.
                if (!surface.TryHeight(p.X, p.Y, out var height)) return -1;
                value = Math.Min(value, (height - p.Z) / scale);
            }
            return value;
        };
        // Triangulation progress maps onto 60–95; with integer division p = 50 gives 60 + 1750 /
        // 100 = 77.
        var meshProgress = new InlineImplicitProgress<int>(p =>
            reporter.Report(new ImplicitModelProgress(ImplicitModelStage.Triangulating,
                60 + 35 * p / 100, 0, double.NaN)));
        BlockEnvelopeResult mesh;
        ImplicitSamplingStatistics sampling = null;
        // Adaptive sampling also receives the controls, the links, the ellipsoids and a test
        // marking points at or above the upper surface or outside its coverage; legacy sampling
        // gets empty lists.
        if (options.ImplicitSampling == ImplicitSamplingMode.Adaptive)
        {
            (mesh, sampling) = AdaptiveImplicitIsoSurface.GenerateWithEllipsoids(detectionField,
                options, effectiveControls, links, color, cancellation, meshProgress,
                p => surface is not null && (!surface.TryHeight(p.X, p.Y, out var height)
                    || p.Z >= height), field.LocalEllipsoids);
        }
        else mesh = AdaptiveImplicitIsoSurface.Generate(detectionField,
            options, [], [], color, cancellation, meshProgress).Mesh;
        reporter.Report(new ImplicitModelProgress(ImplicitModelStage.CheckingMesh, 95, 0, double.NaN));
        // For each undirected edge, counts the faces using it and sums +1 or -1 by traversal
        // direction.
        var edges = new Dictionary<(int, int), (int Faces, int Orientation)>();
        // Coordinates are taken relative to the first vertex to limit rounding in the volume sum.
        double signed = 0; var origin = mesh.Vertices[0]; int meshCheck = 0;
        foreach (var face in mesh.Triangles)
        {
            cancellation.ThrowIfCancellationRequested();
            foreach (var (a, b) in new[] { (face.A, face.B), (face.B, face.C), (face.C, face.A) })
            {
                var key = a < b ? (a, b) : (b, a);
                edges.TryGetValue(key, out var edge);
                edges[key] = (edge.Faces + 1, edge.Orientation + (a < b ? 1 : -1));
            }
            var p0 = mesh.Vertices[face.A]; var p1 = mesh.Vertices[face.B]; var p2 = mesh.Vertices[face.C];
            double x0 = p0.X - origin.X, y0 = p0.Y - origin.Y, z0 = p0.Z - origin.Z;
            double x1 = p1.X - origin.X, y1 = p1.Y - origin.Y, z1 = p1.Z - origin.Z;
            double x2 = p2.X - origin.X, y2 = p2.Y - origin.Y, z2 = p2.Z - origin.Z;
            // Adds the signed volume of the tetrahedron from the origin to this face; over a
            // closed mesh the total is the enclosed volume, positive when faces are oriented
            // outward.
            signed += (x0 * (y1 * z2 - z1 * y2) + y0 * (z1 * x2 - x1 * z2) +
                z0 * (x1 * y2 - y1 * x2)) / 6;
            // Reports every 256 faces, spreading the check over 95–99.
            if ((++meshCheck & 255) == 0)
                reporter.Report(new ImplicitModelProgress(ImplicitModelStage.CheckingMesh,
                    95 + (int)(4L * meshCheck / mesh.Triangles.Count), 0, double.NaN));
        }
        // Rejects edges that are not shared by exactly two faces traversed in opposite directions,
        // and any non-finite or non-positive volume.
        if (edges.Values.Any(e => e.Faces != 2 || e.Orientation != 0) || !double.IsFinite(signed) ||
            signed <= 0)
            throw new ArgumentException("ImplicitTopology");
        if (options.UseLocalEllipsoids && options.ImplicitSampling == ImplicitSamplingMode.Legacy)
            ImplicitLocalEllipsoids.CheckObservations(mesh, effectiveControls, options,
                p => surface is not null && (!surface.TryHeight(p.X, p.Y, out var height) ||
                    p.Z >= height), cancellation);
        int disconnected = 0;
        // With local ellipsoids, broken links are only counted; otherwise CheckMesh validates the
        // mesh against them.
        if (options.UseLocalEllipsoids)
            disconnected = ImplicitIntervalLinks.CountDisconnected(mesh, links, cancellation);
        else
            ImplicitIntervalLinks.CheckMesh(mesh, links, options, cancellation);
        reporter.Report(new ImplicitModelProgress(ImplicitModelStage.CheckingMesh, 100, 0, double.NaN));
        return new(mesh, effectiveControls, signed, field.Residual)
        {
            Sampling = sampling,
            RegularizationUsed = regularizationUsed,
            GeneralRegularizationUsed = field.GeneralRegularizationUsed,
            LocalEllipsoids = field.LocalEllipsoids.ToArray(),
            DisconnectedLinks = disconnected
        };
    }

    /// <summary>
    /// Rounds to 7 decimals and includes the hole id, so endpoints only match within the same hole.
    /// </summary>
    internal static (string, double, double, double) Key(string hole, Point3D p) =>
        (hole, Math.Round(p.X, 7), Math.Round(p.Y, 7), Math.Round(p.Z, 7));
    static bool Inside(LithologySegment s, string category) =>
        string.Equals(s.Category, category, StringComparison.OrdinalIgnoreCase);
    /// <summary>
    /// Deduplicates controls from all holes at 8-decimal positions. A repeat of the same kind keeps
    /// one entry and prefers the control without contact-distance scaling, a repeat with another
    /// kind throws, and a new point beyond capacity throws.
    /// </summary>
    static void Add(ImplicitControl control, Dictionary<(double, double, double), ImplicitControl> points,
        long capacity)
    {
        var p = control.Position;
        if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z) ||
            !Enum.IsDefined(control.Kind))
            throw new ArgumentException("InvalidImplicitControl");
        var key = (Math.Round(p.X, 8), Math.Round(p.Y, 8), Math.Round(p.Z, 8));
        if (points.TryGetValue(key, out var existing))
        {
            if (existing.Kind != control.Kind) throw new ArgumentException("ConflictingImplicitControls");
            if (existing.ScaleByContactDistance && !control.ScaleByContactDistance) points[key] = control;
            return;
        }
        if (points.Count >= capacity) throw new ArgumentException("ImplicitTooDense");
        points.Add(key, control);
    }
}
