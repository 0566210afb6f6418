/*
 * Computes the outline rings of a surface seen in plan, either from line segments or from triangle
 * meshes. For segments, Prepare merges endpoints by plan position and can cut each segment into
 * short pieces. It then runs a Delaunay triangulation on offset coordinates and measures a trimmed
 * mean edge length. The resulting PreparedBoundary keeps that triangulation, so extraction can run
 * repeatedly with different edge limits: it drops long triangles, checks that source pieces lie on
 * kept triangles, and walks the rim half-edges into rings. For meshes, Builder counts how often
 * each vertex pair is used, and Finish chains the pairs used once into closed rings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using DelaunatorNetStd;

namespace GalvaRo.Surfaces;

/// <summary>
/// Generates the exterior perimeter of a surface from segments or from triangles.
/// Segments are triangulated with a Delaunay triangulation before the perimeter is traced.
/// </summary>
public static partial class SurfaceBoundary
{
	private sealed partial class PlanPoint : IPoint
	{
		public double X { get; set; }

		public double Y { get; set; }
	}

	/// <summary>
	/// Computes one prepared boundary and extracts one envelope with its limit.
	/// </summary>
	public static List<GarmeRen.Point3D[]> Envelope(
		GarmeRen.SurfaceSegment[] segments,
		CancellationToken cancellation = default,
		IProgress<BoundaryProgress>? progress = null,
		double maximumEdge = 0,
		bool includeInterior = true)
	{
		// Prepares without subdivision, so the returned boundary still holds the segments and
		// Extract can subdivide them itself when maximumEdge is shorter than twice the longest
		// segment.
		return Prepare(segments, cancellation, progress).Extract(maximumEdge, includeInterior, cancellation, progress);
	}

	/// <summary>
	/// Prepares the planned surface once: densifies the source into pieces of at most half
	/// of <paramref name="maximumSegmentLength"/> (0 starts from the source
	/// segments as given), triangulates, and measures the spacing. The source vertices
	/// survive unchanged, later edge-length limits only filter triangles.
	/// </summary>
	public static PreparedBoundary Prepare(
		GarmeRen.SurfaceSegment[] segments,
		CancellationToken cancellation = default,
		IProgress<BoundaryProgress>? progress = null,
		double maximumSegmentLength = 0)
	{
		// NaN, infinities and negative lengths are rejected; zero is the only value that switches
		// subdivision off.
		if (!double.IsFinite(maximumSegmentLength) || maximumSegmentLength < 0)
		{
			throw new ArgumentException("InvalidGeometry");
		}

		// Maps an exact plan position to a vertex id, so endpoints shared by several segments
		// become one vertex and the triangulation never sees duplicate points.
		Dictionary<(double, double), int> points = new Dictionary<(double, double), int>();
		List<GarmeRen.Point3D> positions = new List<GarmeRen.Point3D>();
		List<(int, int)> constraints = new List<(int, int)>();
		// Plan length of the longest input segment, kept so extraction can tell whether its limit
		// needs finer pieces.
		double longestSegment = 0;
		// Running count of vertices added between endpoints, bounded to keep the triangulation
		// size in check.
		long pieces = 0;

		// Returns the id for a point. A later point at the same plan position must match the first
		// height within 1e-7, otherwise VerticalFaces is thrown; the first height seen is the one
		// stored.
		int Vertex(GarmeRen.Point3D p)
		{
			if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z))
			{
				throw new ArgumentException("InvalidGeometry");
			}
			(double, double) key = (p.X, p.Y);
			if (points.TryGetValue(key, out int existing))
			{
				if (Math.Abs(positions[existing].Z - p.Z) > 1.0e-7)
				{
					throw new ArgumentException("VerticalFaces");
				}
				return existing;
			}
			int id = positions.Count;
			points.Add(key, id);
			positions.Add(p);
			return id;
		}

		for (int i = 0; i < segments.Length; i++)
		{
			cancellation.ThrowIfCancellationRequested();
			GarmeRen.Point3D a = segments[i].StartPoint;
			GarmeRen.Point3D b = segments[i].EndPoint;
			int start = Vertex(a);
			int end = Vertex(b);
			double dx = b.X - a.X;
			double dy = b.Y - a.Y;
			double length = Math.Sqrt((dx * dx) + (dy * dy));
			longestSegment = Math.Max(longestSegment, length);
			// Pieces are at most half the maximum long. Example: length 10 with maximum 4 gives
			// ceil(10 / 2) = 5 pieces, so waypoints are added at ratios 0.2, 0.4, 0.6 and 0.8. A
			// zero-length segment still counts as one piece.
			double pieceCount = maximumSegmentLength > 0
				? Math.Max(1, Math.Ceiling(length / (maximumSegmentLength * 0.5)))
				: 1;
			// Rejects infinite counts and totals above ten million extra waypoints before any
			// waypoint of this segment is added.
			if (!double.IsFinite(pieceCount) || pieceCount > int.MaxValue || pieces + pieceCount - 1 > 10_000_000)
			{
				throw new ArgumentException("SubdivisionTooDense");
			}
			pieces += (long)pieceCount - 1;
			int previous = start;
			for (int step = 1; step < pieceCount; step++)
			{
				// Checks cancellation every 8192 waypoints so a very long segment stays
				// responsive.
				if ((step & 0x1FFF) == 0)
				{
					cancellation.ThrowIfCancellationRequested();
				}
				// Heights are interpolated linearly, so waypoints lie on the straight 3D segment.
				double ratio = step / pieceCount;
				GarmeRen.Point3D waypoint = new GarmeRen.Point3D(
					a.X + (dx * ratio),
					a.Y + (dy * ratio),
					a.Z + ((b.Z - a.Z) * ratio));
				// A waypoint can land on an existing vertex, including the previous one when
				// pieces are tiny; equal consecutive ids are skipped so no zero-length constraint
				// is recorded.
				int id = Vertex(waypoint);
				if (previous != id)
				{
					constraints.Add((previous, id));
				}
				previous = id;
			}
			// Closes the chain at the true end vertex, so the constraints of one segment run from
			// start to end through every waypoint.
			if (previous != end)
			{
				constraints.Add((previous, end));
			}
			if ((i & 0x3FFF) == 0 && progress != null)
			{
				progress.Report(new BoundaryProgress(maximumSegmentLength > 0 ? "Subdividing" : "Reading", i, segments.Length, 0, 0));
			}
		}
		// Fewer than three distinct plan positions cannot form a triangle.
		if (points.Count < 3)
		{
			throw new ArgumentException("EmptySource");
		}
		GarmeRen.Point3D[] vertices = positions.ToArray();
		points.Clear();
		GarmeRen.Point3D first = vertices[0];
		GarmeRen.Point3D second = vertices[1];
		// Tests every vertex against the line through the first two with an exact zero cross
		// product; distinct plan positions guarantee those two differ. An all-collinear set is
		// rejected here before triangulation.
		bool flat = vertices.All(p => (second.X - first.X) * (p.Y - first.Y) - (second.Y - first.Y) * (p.X - first.X) == 0);
		if (flat)
		{
			throw new ArgumentException("NoBoundary");
		}

		double minimumX = vertices.Min(p => p.X);
		double minimumY = vertices.Min(p => p.Y);
		// Triangulate relative coordinates. The offset horizontal translation does not
		// change the partition but preserves far more double precision.
		IPoint[] input = new IPoint[vertices.Length];
		for (int id = 0; id < input.Length; id++)
		{
			cancellation.ThrowIfCancellationRequested();
			input[id] = new PlanPoint(vertices[id].X - minimumX, vertices[id].Y - minimumY);
		}

		if (progress != null)
		{
			progress.Report(new BoundaryProgress("Triangulating", 0, 0, 0, 0));
		}
		// Triangles holds three half-edge entries per triangle; Halfedges holds the twin of each
		// half-edge, or -1 on the convex hull.
		Delaunator delaunator = new Delaunator(input);
		cancellation.ThrowIfCancellationRequested();
		int[] triangles = delaunator.Triangles;
		int[] opposite = delaunator.Halfedges;
		if (triangles.Length == 0)
		{
			throw new ArgumentException("NoBoundary");
		}

		// Uses the offset coordinates, which give the same lengths as the originals with less
		// rounding.
		double LengthSquared(int edge)
		{
			IPoint a = input[triangles[edge]];
			IPoint b = input[triangles[Next(edge)]];
			return ((a.X - b.X) * (a.X - b.X)) + ((a.Y - b.Y) * (a.Y - b.Y));
		}

		if (progress != null)
		{
			progress.Report(new BoundaryProgress("Spacing", 0, 0, 0, 0));
		}
		double[] edges = new double[triangles.Length];
		int edgeCount = 0;
		for (int e = 0; e < triangles.Length; e++)
		{
			if ((e & 0x3FFF) == 0)
			{
				cancellation.ThrowIfCancellationRequested();
			}
			// Counts each undirected edge once: a hull edge has twin -1, below any index, and a
			// shared edge is taken at the larger of its two indices.
			if (opposite[e] < e)
			{
				edges[edgeCount++] = Math.Sqrt(LengthSquared(e));
			}
		}
		Array.Sort(edges, 0, edgeCount);
		cancellation.ThrowIfCancellationRequested();
		// Drops the shortest and longest tenth when there are at least ten edges. Example: 25
		// edges give trim 2, so the mean covers the 21 middle values.
		int trim = edgeCount >= 10 ? edgeCount / 10 : 0;
		double spacing = 0;
		for (int i = trim; i < edgeCount - trim; i++)
		{
			spacing += edges[i] / (edgeCount - (2 * trim));
		}
		// Source segments are kept only for an unsubdivided preparation, which lets extraction
		// subdivide later; a subdivided result carries none and so never subdivides again.
		return new PreparedBoundary(vertices, triangles, opposite, spacing, constraints.ToArray(),
			maximumSegmentLength == 0 ? segments : null, longestSegment);
	}

	/// <summary>Prepared boundary triangulation with cheap deterministic limit extraction.</summary>
	public sealed class PreparedBoundary
	{
		/// <summary>
		/// Unique plan vertices with their heights, indexed by the ids stored in triangles.
		/// </summary>
		private readonly GarmeRen.Point3D[] vertices;
		private readonly int[] triangles;
		/// <summary>
		/// Twin half-edge of each triangles entry, -1 on the hull.
		/// </summary>
		private readonly int[] opposite;
		/// <summary>
		/// Source segments, or their subdivided pieces, as vertex id pairs; coverage is checked
		/// against these.
		/// </summary>
		private readonly (int, int)[] sourcePieces;
		private readonly GarmeRen.SurfaceSegment[]? source;
		private readonly double longestSource;
		/// <summary>
		/// Boundary re-prepared for the last limit that needed subdivision; subdividedMaximum
		/// records that limit so a repeated call with it reuses the result.
		/// </summary>
		private PreparedBoundary? subdivided;
		private double subdividedMaximum;

		/// <summary>Trimmed mean edge length of the triangulation, ignoring the shortest and longest tenth.</summary>
		public double Spacing { get; }

		/// <summary>Default limit: three times the spacing.</summary>
		public double SuggestedMaximum => Spacing * 3;

		public int TriangleCount => triangles.Length / 3;

		public int VertexCount => vertices.Length;

		internal PreparedBoundary(GarmeRen.Point3D[] vertices, int[] triangles, int[] opposite,
			double spacing, (int, int)[] sourcePieces,
			GarmeRen.SurfaceSegment[]? source, double longestSource)
		{
			this.vertices = vertices;
			this.triangles = triangles;
			this.opposite = opposite;
			Spacing = spacing;
			this.sourcePieces = sourcePieces;
			this.source = source;
			this.longestSource = longestSource;
		}

		/// <summary>
		/// Half-edge following edge inside its triangle: 0 to 1, 1 to 2 and 2 back to 0; edge 5
		/// gives 3.
		/// </summary>
		private static int Next(int edge) => (edge % 3) == 2 ? edge - 2 : edge + 1;

		/// <summary>
		/// Squared plan length of a half-edge, compared with the squared limit to avoid square
		/// roots.
		/// </summary>
		private double LengthSquared(int edge)
		{
			GarmeRen.Point3D a = vertices[this.triangles[edge]];
			GarmeRen.Point3D b = vertices[this.triangles[Next(edge)]];
			return ((a.X - b.X) * (a.X - b.X)) + ((a.Y - b.Y) * (a.Y - b.Y));
		}

		/// <summary>
		/// Keeps the triangles whose edges fit within the limit and returns the rings bounding them.
		/// </summary>
		/// <param name="maximumEdge">Zero uses <see cref="SuggestedMaximum"/>.</param>
		/// <param name="includeInterior">Include closed holes and components.</param>
		public List<GarmeRen.Point3D[]> Extract(
			double maximumEdge = 0,
			bool includeInterior = true,
			CancellationToken cancellation = default,
			IProgress<BoundaryProgress>? progress = null)
		{
			return ExtractCore(maximumEdge, includeInterior, cancellation, progress, partial: false).Paths;
		}

		/// <summary>
		/// Tolerant extraction: problems and uncovered source pieces are reported
		/// in the result instead of being thrown.
		/// </summary>
		public BoundaryTrialResult ExtractTrial(
			double maximumEdge = 0,
			bool includeInterior = true,
			CancellationToken cancellation = default,
			IProgress<BoundaryProgress>? progress = null)
		{
			return ExtractCore(maximumEdge, includeInterior, cancellation, progress, partial: true);
		}

		/// <summary>
		/// Filters triangles by the limit, verifies source coverage, then traces rim half-edges
		/// into rings. With partial false every problem throws; with partial true problems are
		/// collected in the result and tracing continues where it can.
		/// </summary>
		private BoundaryTrialResult ExtractCore(
			double maximumEdge,
			bool includeInterior,
			CancellationToken cancellation,
			IProgress<BoundaryProgress>? progress,
			bool partial)
		{
			double spacing = Spacing;
			// Zero selects three times the spacing; the check below still rejects negative, NaN
			// and infinite limits.
			double limit = maximumEdge == 0 ? SuggestedMaximum : maximumEdge;
			double limitSquared = limit * limit;
			if (!double.IsFinite(limit) || limit <= 0)
			{
				throw new ArgumentException("InvalidGeometry");
			}

			// Segments longer than half the limit make extraction run on a preparation subdivided
			// to that limit; the 1e-12 factor keeps a segment of exactly half the limit from
			// triggering it through rounding.
			if (source != null && longestSource > limit * 0.5 * (1 + 1e-12))
			{
				if (subdivided == null || subdividedMaximum != limit)
				{
					// The new preparation is stored only after it completes, so a cancelled one
					// leaves the previous cache in place.
					PreparedBoundary prepared = Prepare(source, cancellation, progress, limit);
					cancellation.ThrowIfCancellationRequested();
					subdivided = prepared;
					subdividedMaximum = limit;
				}
				return subdivided.ExtractCore(limit, includeInterior, cancellation, progress,
					partial);
			}

			bool[] triangleKept = new bool[triangles.Length / 3];
			int kept = 0;
			for (int t = 0; t < triangleKept.Length; t++)
			{
				if ((t & 0x3FFF) == 0)
				{
					cancellation.ThrowIfCancellationRequested();
					if (progress != null)
					{
						progress.Report(new BoundaryProgress("Filtering", t, triangleKept.Length, spacing, limit));
					}
				}
				int e = t * 3;
				// A triangle is kept only if all three edges are within the limit; the 1e-10
				// relative slack keeps edges equal to the limit from being lost to rounding.
				triangleKept[t] = LengthSquared(e) <= limitSquared * (1 + 1e-10)
					&& LengthSquared(e + 1) <= limitSquared * (1 + 1e-10)
					&& LengthSquared(e + 2) <= limitSquared * (1 + 1e-10);
				if (triangleKept[t])
				{
					kept++;
				}
			}
			// With nothing kept, the trial result reports every source piece as uncovered, listing
			// at most 20000 of them.
			if (kept == 0)
			{
				if (!partial)
				{
					throw new ArgumentException("LimitTooSmall");
				}
				IReadOnlyList<GarmeRen.SurfaceSegment> open = sourcePieces.Take(20000).Select(
					p => new GarmeRen.SurfaceSegment { StartPoint = vertices[p.Item1], EndPoint = vertices[p.Item2] }).ToArray();
				return new BoundaryTrialResult(new List<GarmeRen.Point3D[]>(), open,
					sourcePieces.Length, new[] { "LimitTooSmall" });
			}

			(List<GarmeRen.SurfaceSegment> openPieces, int notCovered) =
				VerifySourceCoverage(triangleKept, limit, cancellation, progress, partial);
			// Strict coverage throws at the first uncovered piece, so notCovered is nonzero only
			// in trial mode.
			List<string> problems = new List<string>();
			if (notCovered > 0)
			{
				problems.Add("SegmentsNotCovered");
			}

			if (progress != null)
			{
				progress.Report(new BoundaryProgress("Linking", 0, 0, spacing, limit));
			}
			// Marks half-edges already placed on a ring, so each rim edge starts or joins one ring
			// only.
			bool[] visited = new bool[triangles.Length];
			List<GarmeRen.Point3D[]> paths = new List<GarmeRen.Point3D[]>();
			for (int start = 0; start < triangles.Length; start++)
			{
				if ((start & 0x3FFF) == 0)
				{
					cancellation.ThrowIfCancellationRequested();
				}
				// A ring starts at a rim half-edge: one in a kept triangle whose twin is absent or
				// lies in a dropped triangle.
				if (visited[start] || !triangleKept[start / 3])
				{
					continue;
				}
				int opposed = opposite[start];
				if (opposed >= 0 && triangleKept[opposed / 3])
				{
					continue;
				}

				List<GarmeRen.Point3D> boundary = new List<GarmeRen.Point3D>();
				int edge = start;
				bool closed = true;
				// Each step records the start vertex of the current rim edge and moves to the rim
				// edge that leaves its end vertex.
				do
				{
					cancellation.ThrowIfCancellationRequested();
					// Reaching a used edge before returning to the start means the rim touches
					// itself at a vertex; trial mode ends the path there and leaves it open.
					if (visited[edge])
					{
						if (!partial)
						{
							throw new ArgumentException("NonManifold");
						}
						if (!problems.Contains("NonManifold"))
						{
							problems.Add("NonManifold");
						}
						boundary.Add(vertices[triangles[edge]]);
						closed = false;
						break;
					}
					visited[edge] = true;
					boundary.Add(vertices[triangles[edge]]);
					int next = Next(edge);
					// Pivots around the end vertex: while the candidate edge has a kept triangle
					// across it, cross into that triangle and take its next edge, until an edge
					// with no kept neighbour is found. That edge is the next rim edge in the same
					// winding.
					while (opposite[next] >= 0 && triangleKept[opposite[next] / 3])
					{
						cancellation.ThrowIfCancellationRequested();
						next = Next(opposite[next]);
					}
					edge = next;
				} while (edge != start);
				// Closed rings repeat their first point at the end.
				if (closed)
				{
					boundary.Add(boundary[0]);
				}

				// Delaunator emits every triangle with the same winding, so the first triangle
				// gives the sign all of them share.
				GarmeRen.Point3D a = vertices[triangles[0]];
				GarmeRen.Point3D b = vertices[triangles[1]];
				GarmeRen.Point3D c = vertices[triangles[2]];
				double triangleOrientation = ((b.X - a.X) * (c.Y - a.Y)) - ((b.Y - a.Y) * (c.X - a.X));
				// Shoelace sum as a fan from the first point, twice the signed area. Outer rims
				// run with the triangle winding and holes against it.
				double area = 0;
				GarmeRen.Point3D reference = boundary[0];
				for (int i = 1; i < boundary.Count - 1; i++)
				{
					area += ((boundary[i].X - reference.X) * (boundary[i + 1].Y - reference.Y))
						- ((boundary[i].Y - reference.Y) * (boundary[i + 1].X - reference.X));
				}
				// Open paths are always returned; closed rings winding against the triangles are
				// dropped when includeInterior is false. Single-point paths are skipped.
				if (boundary.Count > 1 && (!closed || includeInterior || Math.Sign(area) == Math.Sign(triangleOrientation)))
				{
					paths.Add(boundary.ToArray());
				}
			}
			// In trial mode an empty result is still returned, with NoBoundary among the problems.
			if (paths.Count == 0)
			{
				if (!partial)
				{
					throw new ArgumentException("NoBoundary");
				}
				problems.Add("NoBoundary");
			}
			if (progress != null)
			{
				// Reports the filtering stage as complete.
				progress.Report(new BoundaryProgress("Filtering", triangleKept.Length, triangleKept.Length, spacing, limit));
			}
			return new BoundaryTrialResult(paths, openPieces, notCovered, problems);
		}

		/// <summary>
		/// Order-independent key for an undirected vertex pair: smaller id in the high 32 bits,
		/// larger in the low. Example: (7, 3) and (3, 7) both give 3 &lt;&lt; 32 | 7.
		/// </summary>
		private static ulong EdgeKey(int a, int b)
		{
			return ((ulong)(uint)Math.Min(a, b) << 32) | (uint)Math.Max(a, b);
		}

		/// <summary>
		/// Checks that every source piece is covered by kept triangles. Pieces that are not
		/// edges of kept triangles are clipped against the kept triangles found through a
		/// per-cell spatial index.
		/// </summary>
		private (List<GarmeRen.SurfaceSegment>, int) VerifySourceCoverage(
			bool[] kept,
			double maximum,
			CancellationToken cancellation,
			IProgress<BoundaryProgress>? progress,
			bool partial)
		{
			List<GarmeRen.SurfaceSegment> open = new List<GarmeRen.SurfaceSegment>();
			int count = 0;
			if (progress != null)
			{
				progress.Report(new BoundaryProgress("Coverage", 0, sourcePieces.Length, 0, 0));
			}
			// Starts with every source piece and removes those that are exact edges of kept
			// triangles; only the rest need geometric clipping.
			HashSet<ulong> remaining = new HashSet<ulong>(
				sourcePieces.Select(p => EdgeKey(p.Item1, p.Item2)), EdgeComparer.Instance);
			for (int t = 0; t < kept.Length; t++)
			{
				if ((t & 0x1FFF) == 0)
				{
					cancellation.ThrowIfCancellationRequested();
				}
				if (!kept[t])
				{
					continue;
				}
				int e = t * 3;
				remaining.Remove(EdgeKey(triangles[e], triangles[e + 1]));
				remaining.Remove(EdgeKey(triangles[e + 1], triangles[e + 2]));
				remaining.Remove(EdgeKey(triangles[e + 2], triangles[e]));
			}
			if (remaining.Count == 0)
			{
				if (progress != null)
				{
					progress.Report(new BoundaryProgress("Coverage", sourcePieces.Length, sourcePieces.Length, 0, 0));
				}
				return (open, 0);
			}

			// Grid cells are maximum wide from the lowest vertex coordinates, so every vertex has
			// a non-negative cell index; kept triangles have edges within maximum, so each spans
			// only a few cells.
			double minX = vertices.Min(p => p.X);
			double minY = vertices.Min(p => p.Y);
			// Cell index of a coordinate; NaN, negative or out-of-range indices throw instead of
			// reaching the cast.
			long Cell(double p, double origin)
			{
				double index = Math.Floor((p - origin) / maximum);
				if (!double.IsFinite(index) || index < 0 || index > 9.223372036854772e18)
				{
					throw new ArgumentException("InvalidGeometry");
				}
				return (long)index;
			}
			// Each kept triangle is listed in every cell its bounding box touches, so a piece
			// finds every triangle whose box overlaps its own by scanning the cells of its box.
			Dictionary<(long, long), List<int>> index_ = new Dictionary<(long, long), List<int>>();
			for (int t = 0; t < kept.Length; t++)
			{
				if ((t & 0x1FFF) == 0)
				{
					cancellation.ThrowIfCancellationRequested();
				}
				if (!kept[t])
				{
					continue;
				}
				int e = t * 3;
				GarmeRen.Point3D a = vertices[triangles[e]];
				GarmeRen.Point3D b = vertices[triangles[e + 1]];
				GarmeRen.Point3D c = vertices[triangles[e + 2]];
				long x0 = Cell(Math.Min(a.X, Math.Min(b.X, c.X)), minX);
				long x1 = Cell(Math.Max(a.X, Math.Max(b.X, c.X)), minX);
				long y0 = Cell(Math.Min(a.Y, Math.Min(b.Y, c.Y)), minY);
				long y1 = Cell(Math.Max(a.Y, Math.Max(b.Y, c.Y)), minY);
				for (long x = x0; x <= x1; x++)
				{
					for (long y = y0; y <= y1; y++)
					{
						if (!index_.TryGetValue((x, y), out List<int>? list))
						{
							index_.Add((x, y), list = new List<int>());
						}
						list.Add(t);
					}
				}
			}

			List<(double, double)> hits = new List<(double, double)>();
			int processed = 0;
			foreach ((int, int) piece in sourcePieces)
			{
				// Counts every piece, covered ones included, so progress advances evenly.
				if ((processed++ & 0x1FFF) == 0)
				{
					cancellation.ThrowIfCancellationRequested();
					if (progress != null)
					{
						progress.Report(new BoundaryProgress("Coverage", processed, sourcePieces.Length, 0, 0));
					}
				}
				// Skips pieces that are triangle edges, and repeats of a piece already clipped,
				// since each is removed from remaining after processing.
				if (!remaining.Contains(EdgeKey(piece.Item1, piece.Item2)))
				{
					continue;
				}
				hits.Clear();
				GarmeRen.Point3D a = vertices[piece.Item1];
				GarmeRen.Point3D b = vertices[piece.Item2];
				long x0 = Cell(Math.Min(a.X, b.X), minX);
				long x1 = Cell(Math.Max(a.X, b.X), minX);
				long y0 = Cell(Math.Min(a.Y, b.Y), minY);
				long y1 = Cell(Math.Max(a.Y, b.Y), minY);
				for (long x = x0; x <= x1; x++)
				{
					for (long y = y0; y <= y1; y++)
					{
						if (!index_.TryGetValue((x, y), out List<int>? list))
						{
							continue;
						}
						foreach (int t in list)
						{
							// A triangle listed in several cells can add the same interval more
							// than once; repeats do not change the sweep.
							if (Clip(a, b, t, maximum, out double start, out double end))
							{
								hits.Add((start, end));
							}
						}
					}
				}
				// Sweeps the intervals by start to see whether they chain from 0 to 1 with no gap
				// over 1e-8. Example: (0, 0.4) and (0.35, 1) reach 1 and cover the piece; (0, 0.4)
				// and (0.5, 1) stop at 0.4 and leave it uncovered.
				hits.Sort((p, q) => p.Item1.CompareTo(q.Item1));
				double reached = 0;
				foreach ((double start, double end) in hits)
				{
					if (start > reached + 1e-8)
					{
						break;
					}
					reached = Math.Max(reached, end);
					if (reached >= 1 - 1e-8)
					{
						break;
					}
				}
				if (reached < 1 - 1e-8)
				{
					// Strict mode stops at the first uncovered piece; trial mode counts all of
					// them but lists at most 20000.
					if (!partial)
					{
						throw new ArgumentException("SegmentsNotCovered");
					}
					count++;
					if (open.Count < 20000)
					{
						open.Add(new GarmeRen.SurfaceSegment { StartPoint = a, EndPoint = b });
					}
				}
				remaining.Remove(EdgeKey(piece.Item1, piece.Item2));
			}
			if (progress != null)
			{
				progress.Report(new BoundaryProgress("Coverage", sourcePieces.Length, sourcePieces.Length, 0, 0));
			}
			return (open, count);
		}

		/// <summary>
		/// Clips the piece a to b against one triangle, returning the parameter range inside it,
		/// with 0 at a and 1 at b. Degenerate triangles give no range.
		/// </summary>
		private bool Clip(GarmeRen.Point3D a, GarmeRen.Point3D b, int triangle,
			double maximum, out double start, out double end)
		{
			start = 0;
			end = 1;
			int e = triangle * 3;
			GarmeRen.Point3D p0 = vertices[this.triangles[e]];
			GarmeRen.Point3D p1 = vertices[this.triangles[e + 1]];
			GarmeRen.Point3D p2 = vertices[this.triangles[e + 2]];
			// The orientation sign makes the edge tests positive inside for either winding.
			double orientation = Math.Sign(((p1.X - p0.X) * (p2.Y - p0.Y)) - ((p1.Y - p0.Y) * (p2.X - p0.X)));
			if (orientation == 0)
			{
				return false;
			}
			// The tolerance has the units of the cross products below, squared lengths, scaled by
			// the square of the limit.
			double epsilon = maximum * maximum * 1e-12;
			for (int i = 0; i < 3; i++)
			{
				GarmeRen.Point3D u = vertices[this.triangles[e + i]];
				GarmeRen.Point3D v = vertices[this.triangles[e + ((i + 1) % 3)]];
				// ds and de are the signed areas of a and b against edge u to v; negative means
				// outside that edge.
				double ds = ((v.X - u.X) * (a.Y - u.Y) - ((v.Y - u.Y) * (a.X - u.X))) * orientation;
				double de = ((v.X - u.X) * (b.Y - u.Y) - ((v.Y - u.Y) * (b.X - u.X))) * orientation;
				if (ds < -epsilon || de < -epsilon)
				{
					// Both endpoints outside one edge puts the whole piece outside the triangle.
					if (ds < -epsilon && de < -epsilon)
					{
						return false;
					}
					// Parameter where the piece crosses the edge line; an outside start raises the
					// lower bound, an outside end lowers the upper bound. Example: ds = -1 and de
					// = 3 give t = 0.25.
					double t = -ds / (de - ds);
					if (ds < 0)
					{
						start = Math.Max(start, t);
					}
					else
					{
						end = Math.Min(end, t);
					}
					// An empty range after clipping means the piece misses the triangle.
					if (start > end + 1e-10)
					{
						return false;
					}
				}
			}
			return true;
		}
	}

	/// <summary>
	/// Regenerates the outside edges of imported triangular faces. Vertices are matched
	/// by their exact three-dimensional coordinates.
	/// </summary>
	public static List<GarmeRen.Point3D[]> Generate(
		IEnumerable<Lines.ProjectionFace> faces,
		CancellationToken cancellation = default)
	{
		// Faces are added in order; Builder merges vertices by exact coordinates, and Finish
		// chains the edges used by one face only.
		Builder builder = new Builder(cancellation);
		foreach (Lines.ProjectionFace face in faces)
		{
			builder.Face(face.A, face.B, face.C);
		}
		return builder.Finish();
	}

	/// <summary>
	/// Regenerates the outside edges of shared mesh triangles. No geometric tolerance is
	/// applied: callers must import vertices unchanged before requesting regeneration.
	/// </summary>
	public static List<GarmeRen.Point3D[]> Generate(
		GarmeRen.Point3D[] vertices,
		(int A, int B, int C)[] triangles,
		CancellationToken cancellation = default,
		IProgress<BoundaryProgress>? progress = null)
	{
		Builder builder = new Builder(cancellation);
		for (int t = 0; t < triangles.Length; t++)
		{
			(int a, int b, int c) = triangles[t];
			// The unsigned cast also catches negative indices.
			if ((uint)a >= vertices.Length || (uint)b >= vertices.Length || (uint)c >= vertices.Length)
			{
				throw new ArgumentException("InvalidGeometry");
			}
			builder.Face(vertices[a], vertices[b], vertices[c]);
			if ((t & 0x3FFF) == 0 && progress != null)
			{
				progress.Report(new BoundaryProgress("MeshEdges", t, triangles.Length, 0, 0));
			}
		}
		if (progress != null)
		{
			progress.Report(new BoundaryProgress("Linking", 0, 0, 0, 0));
		}
		return builder.Finish();
	}

	/// <summary>
	/// Half-edge following edge within its triangle, used by the local length function in Prepare.
	/// </summary>
	internal static int Next(int edge) => (edge % 3) == 2 ? edge - 2 : edge + 1;

	private sealed class EdgeComparer : IEqualityComparer<ulong>
	{
		public static readonly EdgeComparer Instance = new EdgeComparer();

		public bool Equals(ulong a, ulong b) => a == b;

		/// <summary>
		/// Hashes both 32-bit halves of a packed edge key.
		/// </summary>
		public int GetHashCode(ulong value) => HashCode.Combine((uint)(value >> 32), (uint)value);
	}

	/// <summary>
	/// Collects mesh faces and how often each undirected edge is used; an edge used once lies on
	/// the rim.
	/// </summary>
	private sealed class Builder
	{
		private CancellationToken cancellation;
		private readonly Dictionary<(double, double, double), int> ids;
		private readonly List<GarmeRen.Point3D> points;
		/// <summary>
		/// Use count per packed vertex pair; a third use throws, so stored counts are 1 or 2.
		/// </summary>
		private readonly Dictionary<ulong, byte> counts;

		public Builder(CancellationToken cancellation)
		{
			this.cancellation = cancellation;
			ids = new Dictionary<(double, double, double), int>();
			points = new List<GarmeRen.Point3D>();
			counts = new Dictionary<ulong, byte>(EdgeComparer.Instance);
		}

		/// <summary>
		/// Exact coordinate match: points differing in any coordinate, even by rounding, become
		/// separate vertices.
		/// </summary>
		private int Vertex(GarmeRen.Point3D p)
		{
			if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z))
			{
				throw new ArgumentException("InvalidGeometry");
			}
			(double, double, double) key = (p.X, p.Y, p.Z);
			if (!ids.TryGetValue(key, out int id))
			{
				id = points.Count;
				ids.Add(key, id);
				points.Add(p);
			}
			return id;
		}

		private static ulong Key(int a, int b)
		{
			int low = Math.Min(a, b);
			int high = Math.Max(a, b);
			return ((ulong)(uint)low << 32) | (uint)high;
		}

		public void Face(GarmeRen.Point3D a, GarmeRen.Point3D b, GarmeRen.Point3D c)
		{
			cancellation.ThrowIfCancellationRequested();
			int ia = Vertex(a);
			int ib = Vertex(b);
			int ic = Vertex(c);
			// A face with a repeated vertex has no area and is rejected.
			if (ia == ib || ib == ic || ic == ia)
			{
				throw new ArgumentException("InvalidGeometry");
			}
			Edge(ia, ib);
			Edge(ib, ic);
			Edge(ic, ia);
		}

		private void Edge(int a, int b)
		{
			ulong key = Key(a, b);
			// A missing key reads as zero, so the first use stores 1.
			counts.TryGetValue(key, out byte count);
			if (count >= 2)
			{
				throw new ArgumentException("NonManifold");
			}
			counts[key] = (byte)(count + 1);
		}

		/// <summary>
		/// Builds neighbour lists from edges used once; every rim vertex must have exactly two such
		/// neighbours, else the rim branches and NonManifold is thrown.
		/// </summary>
		public List<GarmeRen.Point3D[]> Finish()
		{
			Dictionary<int, List<int>> adjacent = new Dictionary<int, List<int>>();
			void Add(int a, int b)
			{
				if (!adjacent.TryGetValue(a, out List<int>? neighbours))
				{
					adjacent.Add(a, neighbours = new List<int>(2));
				}
				neighbours.Add(b);
			}
			foreach ((ulong key, byte count) in counts)
			{
				cancellation.ThrowIfCancellationRequested();
				if (count != 1)
				{
					continue;
				}
				// Unpacks the key: high bits hold the smaller id, low bits the larger.
				int a = (int)(key >> 32);
				int b = (int)key;
				Add(a, b);
				Add(b, a);
			}
			if (adjacent.Count == 0)
			{
				throw new ArgumentException("NoBoundary");
			}
			if (adjacent.Values.Any(n => n.Count != 2))
			{
				throw new ArgumentException("NonManifold");
			}

			HashSet<int> visited = new HashSet<int>();
			List<GarmeRen.Point3D[]> paths = new List<GarmeRen.Point3D[]>();
			// The Where filter is evaluated lazily as rings are walked, so vertices taken by
			// earlier rings are skipped as starts.
			foreach (int start in adjacent.Keys.Where(id => !visited.Contains(id)))
			{
				List<GarmeRen.Point3D> ring = new List<GarmeRen.Point3D>();
				int current = start;
				int previous = -1;
				do
				{
					cancellation.ThrowIfCancellationRequested();
					if (!visited.Add(current))
					{
						throw new ArgumentException("NonManifold");
					}
					ring.Add(points[current]);
					List<int> neighbours = adjacent[current];
					// Continues to the neighbour that is not the vertex just left; the first step,
					// with previous -1, takes the first neighbour.
					int next = neighbours[0] == previous ? neighbours[1] : neighbours[0];
					previous = current;
					current = next;
				} while (current != start);
				if (ring.Count < 3)
				{
					throw new ArgumentException("InvalidGeometry");
				}
				// The ring is closed by repeating its start point.
				ring.Add(points[start]);
				paths.Add(ring.ToArray());
			}
			return paths;
		}
	}
}
