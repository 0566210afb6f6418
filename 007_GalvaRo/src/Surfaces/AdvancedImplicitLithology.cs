/*
 * Builds a closed lithology mesh from implicit controls and rejects it unless it passes topology
 * and contact checks. The controls are first correlated through the interval links, and an
 * implicit field is fitted to them. The field is then clipped by the model box walls and by an
 * optional upper surface, and the zero level is triangulated. Progress is mapped to three ranges:
 * 0–60 for the fit, 60–95 for triangulation and 95–100 for checks. The mesh must be watertight,
 * consistently oriented and of positive volume, and it must satisfy the contact, observation and
 * link-continuity checks before the result is returned.
 */
using GalvaRo.Blocks;
using GalvaRo.Lines;
using GarmeRen;
using System.Collections.Concurrent;

namespace GalvaRo.Surfaces;

public static class AdvancedImplicitLithology
{
	public static ImplicitLithologyResult Generate(
		IReadOnlyList<ImplicitControl> controls, LithologyModelParameters options,
		int color, IReadOnlyList<ProjectionFace>? upper = null,
		double regularization = 1e-5, CancellationToken cancellation = default,
		IProgress<int>? progress = null,
		IProgress<ImplicitModelProgress>? detailProgress = null,
		IReadOnlyList<ImplicitIntervalLink>? links = null,
		IReadOnlyList<ImplicitLocalEllipsoid>? localEllipsoids = null,
		bool requireContinuity = true)
	{
		options.Grid();
		cancellation.ThrowIfCancellationRequested();
		links ??= Array.Empty<ImplicitIntervalLink>();
		ImplicitLocalEllipsoid[] locals = ImplicitLocalEllipsoids.Capture(options, localEllipsoids, links);
		ImplicitControl[] linked = AdvancedImplicitLinks.Correlate(
			controls, links, options, cancellation);
		ImplicitProgressReporter reporter = new(progress, detailProgress);
		// Rescales the fit's own 0–100 percent into the first 60 percent of the overall progress;
		// for example, a fit at 50 reports 30.
		InlineImplicitProgress<ImplicitModelProgress> fitProgress = new(p =>
			reporter.Report(p with { Percent = p.Percent * 60 / 100 }));
		AdvancedImplicitField field = new(linked, options, regularization,
			cancellation, fitProgress, locals);
		double scale = Math.Min(options.SizeX, Math.Min(options.SizeY, options.SizeZ));
		double regularizationUsed = field.RegularizationUsed;
		reporter.Report(new(ImplicitModelStage.Triangulating, 60, 0, double.NaN));
		UpperSurfaceLimit? surface = upper is null ? null : new(upper, cancellation);
		Func<Point3D, double> evaluateField = options.ImplicitSampling == ImplicitSamplingMode.Adaptive
			? field.EvaluateAdaptive : field.Evaluate;
		// Positive values lie inside the body. Taking the minimum with the wall distance,
		// normalised by the smallest box size, forces the field negative outside the box, so the
		// surface closes at the walls. Points with no upper-surface height return -1, which keeps
		// them outside.
		Func<Point3D, double> evaluate = p =>
		{
			double v = evaluateField(p);
			double walls = Math.Min(Math.Min(p.X - options.MinX, options.MaxX - p.X),
				Math.Min(Math.Min(p.Y - options.MinY, options.MaxY - p.Y),
				Math.Min(p.Z - options.MinZ, options.MaxZ - p.Z))) / scale;
			v = Math.Min(v, walls);
			if (surface is not null)
			{
				if (!surface.TryHeight(p.X, p.Y, out double height)) return -1;
				v = Math.Min(v, (height - p.Z) / scale);
			}
			return v;
		};
		InlineImplicitProgress<int> triangleProgress = new(
			p => reporter.Report(new(ImplicitModelStage.Triangulating, 60 + 35 * p / 100, 0, double.NaN)));
		// Marks points that lie outside the upper surface's footprint, or on or above it, so the
		// adaptive sampler can discard them.
		Func<Point3D, bool> reject = p => surface is not null &&
			(!surface.TryHeight(p.X, p.Y, out double height) || p.Z >= height);
		var (model, sampling) = options.ImplicitSampling == ImplicitSamplingMode.Adaptive
			? AdaptiveImplicitIsoSurface.GenerateWithEllipsoids(
				evaluate, options, linked, links, color, cancellation, triangleProgress,
				reject, field.LocalEllipsoids)
			: (AdaptiveImplicitIsoSurface.Generate(evaluate, options, [], [], color, cancellation, triangleProgress).Mesh, null);
		reporter.Report(new(ImplicitModelStage.CheckingMesh, 95, 0, double.NaN));
		// For each undirected edge this counts how many triangles use it and the net traversal
		// direction. In a closed, consistently oriented mesh, edge (3,5) is walked 3→5 once (+1)
		// and 5→3 once (-1), giving (2, 0).
		Dictionary<(int, int), (int CrossingDifference, int OrderedDifference)> edges = new();
		double volume = 0;
		Point3D first = model.Vertices[0];
		int processed = 0;
		foreach (BlockEnvelopeTriangle t in model.Triangles)
		{
			cancellation.ThrowIfCancellationRequested();
			foreach ((int a, int b) in new[] { (t.A, t.B), (t.B, t.C), (t.C, t.A) })
			{
				(int low, int high) = a < b ? (a, b) : (b, a);
				edges.TryGetValue((low, high), out var value);
				edges[(low, high)] =
					(value.CrossingDifference + 1, value.OrderedDifference + (a < b ? 1 : -1));
			}
			Point3D a0 = model.Vertices[t.A], b0 = model.Vertices[t.B], c0 = model.Vertices[t.C];
			// Takes the signed volume of the tetrahedron formed by the first vertex and each
			// triangle. Their sum is the enclosed volume, which is positive when the faces are
			// oriented outward.
			double ax = a0.X - first.X, ay = a0.Y - first.Y, az = a0.Z - first.Z;
			double bx = b0.X - first.X, by = b0.Y - first.Y, bz = b0.Z - first.Z;
			double cx = c0.X - first.X, cy = c0.Y - first.Y, cz = c0.Z - first.Z;
			volume += (ax * (by * cz - bz * cy) +
				ay * (bz * cx - bx * cz) +
				az * (bx * cy - by * cx)) / 6;
			// Reports progress once every 256 triangles and maps the count into the 95–99 range.
			if ((++processed & 255) == 0)
				reporter.Report(new(ImplicitModelStage.CheckingMesh,
					95 + (int)(4L * processed / model.Triangles.Count), 0, double.NaN));
		}
		if (edges.Values.Any(e => e.CrossingDifference != 2 || e.OrderedDifference != 0) ||
			!double.IsFinite(volume) || volume <= 0)
			throw new ArgumentException("ImplicitTopology");
		AdvancedContactValidation.Check(model, linked, options, cancellation);
		// The observation check runs only for fixed sampling, because the adaptive generator
		// already receives the links and local ellipsoids.
		if (options.ImplicitSampling == ImplicitSamplingMode.Fixed)
			ImplicitLocalEllipsoids.CheckObservations(
				model, linked, options, reject, cancellation);
		int disconnected = 0;
		disconnected = ImplicitIntervalLinks.CountDisconnected(model, links, cancellation);
		// A negative count is reported as too dense, and a positive count as disconnected links.
		// When continuity is not required, the count is returned in the result instead.
		if (requireContinuity && disconnected != 0)
			throw new ArgumentException(disconnected < 0
				? "ImplicitTooDense" : "ImplicitLinkDisconnected");
		reporter.Report(new(ImplicitModelStage.CheckingMesh, 100, 0, double.NaN));
		return new(model, linked, volume, field.Residual)
		{
			Sampling = sampling,
			RegularizationUsed = regularizationUsed,
			GeneralRegularizationUsed = field.GeneralRegularizationUsed,
			LocalEllipsoids = field.LocalEllipsoids.ToArray(),
			DisconnectedLinks = disconnected
		};
	}
}
