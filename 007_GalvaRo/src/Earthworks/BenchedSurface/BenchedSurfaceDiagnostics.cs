/*
 * Carries a failure reason together with the segments it concerns, keeping only segments with
 * finite endpoints and their distinct points. LocateSource then maps those segments onto edge
 * indices of a source polyline. A segment whose endpoints match an edge in either direction maps
 * to that edge; otherwise each endpoint falls back to its nearest edge and the result is marked
 * approximate. The factories build diagnostics for chosen edges or for a whole polyline, wrapped
 * in an ArgumentException subclass whose message is the reason and whose parameter name is
 * "input".
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

public sealed class BenchedSurfaceDiagnostic
{
	public string Reason { get; }
	public IReadOnlyList<LineSegment> ProblemSegments { get; }
	public IReadOnlyList<LineSegment> SourceSegments { get; private set; } = [];
	public IReadOnlyList<Point3D> Points { get; }
	public IReadOnlyList<int> SourceSegmentIndices { get; private set; } = [];
	public bool IsApproximate { get; }
	public bool SourceIsApproximate { get; private set; }

	public BenchedSurfaceDiagnostic(string reason, IEnumerable<LineSegment> segments, bool approximate = false)
	{
		Reason = reason;
		ProblemSegments = segments.Where(s => Finite(s.StartPoint) && Finite(s.EndPoint)).ToArray();
		Points = ProblemSegments.SelectMany(s => new[] { s.StartPoint, s.EndPoint }).Distinct().ToArray();
		IsApproximate = approximate;
	}

	public void LocateSource(OrderedPolyline3D source)
	{
		HashSet<int> edges = [];
		Dictionary<(Point3D, Point3D), int> lookup = [];
		for (int i = 0; i < source.EdgeCount; i++)
			lookup.TryAdd((source.Vertices[i], source.Vertices[(i + 1) % source.Count]), i);
		SourceIsApproximate = IsApproximate;
		foreach (LineSegment segment in ProblemSegments)
			if (lookup.TryGetValue((segment.StartPoint, segment.EndPoint), out int edge) || lookup.TryGetValue((segment.EndPoint, segment.StartPoint), out edge))
				edges.Add(edge);
			else
			{
				SourceIsApproximate = true;
				foreach (Point3D point in new[] { segment.StartPoint, segment.EndPoint })
				{
					int nearest = -1;
					double distance = double.PositiveInfinity;
					for (int i = 0; i < source.EdgeCount; i++)
					{
						// Uses the squared 3D distance to the segment; squaring does not change
						// which edge is nearest.
						double value = DistanceSquared(point, source.Vertices[i], source.Vertices[(i + 1) % source.Count]);
						if (value < distance) { distance = value; nearest = i; }
					}
					if (nearest >= 0) edges.Add(nearest);
				}
			}
		SourceSegmentIndices = edges.Order().ToArray();
		SourceSegments = SourceSegmentIndices.Select(i => Segment(source, i)).ToArray();
	}

	internal static LineSegment Segment(OrderedPolyline3D line, int edge) => new() { StartPoint = line.Vertices[edge], EndPoint = line.Vertices[(edge + 1) % line.Count] };
	/// <summary>
	/// Discards repeated and out-of-range edge indices before building segments.
	/// </summary>
	internal static BenchedSurfaceGeometryException At(string reason, OrderedPolyline3D line, params int[] edges) => new(new BenchedSurfaceDiagnostic(reason, edges.Distinct().Where(i => i >= 0 && i < line.EdgeCount).Select(i => Segment(line, i)), false));
	/// <summary>
	/// Blames every edge and marks the diagnostic approximate.
	/// </summary>
	internal static BenchedSurfaceGeometryException Region(string reason, OrderedPolyline3D line, Exception inner = null) => new(new BenchedSurfaceDiagnostic(reason, Enumerable.Range(0, line.EdgeCount).Select(i => Segment(line, i)), true), inner);
	private static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);
	private static double DistanceSquared(Point3D p, Point3D a, Point3D b)
	{
		double dx = b.X - a.X, dy = b.Y - a.Y, dz = b.Z - a.Z, length = (dx * dx) + (dy * dy) + (dz * dz);
		// Clamps the projection onto the segment; a zero-length segment measures from a.
		double t = length == 0 ? 0 : Math.Clamp(((p.X - a.X) * dx + (p.Y - a.Y) * dy + (p.Z - a.Z) * dz) / length, 0, 1);
		return Math.Pow(p.X - a.X - t * dx, 2) + Math.Pow(p.Y - a.Y - t * dy, 2) + Math.Pow(p.Z - a.Z - t * dz, 2);
	}
}

public sealed class BenchedSurfaceGeometryException : ArgumentException
{
	public BenchedSurfaceDiagnostic Diagnostic { get; }
	public BenchedSurfaceGeometryException(BenchedSurfaceDiagnostic diagnostic, Exception inner = null) : base(diagnostic.Reason, "input", inner) => Diagnostic = diagnostic;
}
