/*
 * Works out the local face slope and bench width of a benched surface, taking them from the design
 * field on the parameters, then from the rosette, and otherwise from the constant slope and width.
 * On top of that sampling, it builds effective tangents along segments, solves for a tangent that
 * agrees with its own candidate point, and finds break parameters and elevations. It also splits
 * polylines at those breaks so each piece sees one design. All methods share only the parameters
 * object, and UseContourField must run first if a constant field is wanted.
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

internal static class BenchedSurfaceDesign
{
	internal static bool ConstantContourField(BenchedSurfaceParameters p) => p.DesignField is ConstantContourDesign;

	/// <summary>
	/// Installs a constant field only as a default; an existing design field or rosette is left in
	/// place.
	/// </summary>
	internal static void UseContourField(BenchedSurfaceParameters p)
	{
		if (p.DesignField is not null || p.Rosette is not null)
			return;
		p.DesignField = new ConstantContourDesign(p.FaceSlopeDegrees, p.BenchWidth);
	}

	/// <summary>
	/// Returns the break elevation nearest to from, strictly between from and to, or to itself when
	/// there is none. Example: from 10, to 0, breaks 7 and 3 give sign -1; sorting by -z puts 7
	/// first.
	/// </summary>
	internal static double NextElevation(BenchedSurfaceParameters p, OrderedPolyline3D contour, double from, double to)
	{
		if (p.DesignField is null)
			return to;
		double sign = to >= from ? 1 : -1;
		double tolerance = Math.Max(1.6E-05, p.BenchHeight * 1E-06);
		// The padding passed to the field is the bench width plus the access road width when the
		// road is included.
		double berm = p.BenchWidth + (p.IncludeAccessRoad ? p.AccessRoadWidth : 0);
		return p.DesignField.ElevationBreaks(contour.Vertices, from, to, berm).Where(z => double.IsFinite(z) && sign * (z - from) > tolerance && sign * (to - z) > tolerance).Append(to).OrderBy(z => sign * z).First();
	}

	/// <summary>
	/// corners[i] gives the first index and count of the generated vertices that belong to source
	/// vertex i. Each such edge that moves in the travel direction is checked at its block breaks.
	/// end only moves toward from when the slope really differs on the two sides of a break, so the
	/// nearest such crossing is returned.
	/// </summary>
	internal static double NextCellCrossing(BenchedSurfaceParameters p, OrderedPolyline3D source, OrderedPolyline3D generated, (int First, int Count)[] corners, double from, double target)
	{
		if (p.DesignField is not BlockSlopeDesignField blocks)
			return target;
		double sign = target >= from ? 1 : -1;
		double tolerance = Math.Max(1.6E-05, p.BenchHeight * 1E-06);
		double end = target;
		for (int i = 0; i < source.Count; i++)
		{
			Point3D start = source.Vertices[i];
			(int id, int count) = corners[i];
			for (int j = 0; j < count; j++)
			{
				Point3D candidate = generated.Vertices[id + j];
				if (sign * (candidate.Z - start.Z) <= tolerance)
					continue;
				double length = Math.Sqrt(Math.Pow(candidate.X - start.X, 2) + Math.Pow(candidate.Y - start.Y, 2) + Math.Pow(candidate.Z - start.Z, 2));
				foreach (double breakT in blocks.SegmentBreaks(start, candidate))
				{
					// Skips breaks within 0.001 length units of either end of the edge.
					if (breakT * length <= 0.001 || (1 - breakT) * length <= 0.001)
						continue;
					double z = start.Z + (breakT * (candidate.Z - start.Z));
					if (sign * (z - from) <= tolerance || sign * (end - z) <= tolerance)
						continue;
					// Sets the probe offset to half the parameter distance to the nearer end,
					// capped so the absolute step is at most 8e-6.
					double delta = Math.Min(Math.Min(breakT, 1 - breakT) / 2, 8E-06 / length);
					if (delta <= 0)
						continue;
					try
					{
						Point3D before = AccessRoadGeometry.Lerp(start, candidate, breakT - delta);
						Point3D after = AccessRoadGeometry.Lerp(start, candidate, breakT + delta);
						BenchedSurfaceLocalDesign left = blocks.Sample(new(start, candidate, start, candidate, before, p.BenchHeight));
						BenchedSurfaceLocalDesign right = blocks.Sample(new(start, candidate, start, candidate, after, p.BenchHeight));
						if (Math.Abs(left.FaceSlopeDegrees - right.FaceSlopeDegrees) > 0.00000001)
							end = z;
					}
					catch (BlockSlopeDesignException exception) when (exception.Message is "BlockSlope.Outside" or "BlockSlope.MissingValue")
					{
					}
				}
			}
		}
		return end;
	}

	/// <summary>
	/// Gives the same face slope and berm everywhere and reports no breaks, so it never triggers a
	/// split or a crossing.
	/// </summary>
	private sealed class ConstantContourDesign(double face, double berm) : IBenchedSurfaceDesignField
	{
		public BenchedSurfaceLocalDesign Sample(BenchedSurfaceDesignQuery query) => new(face, berm);
		public IEnumerable<double> SegmentBreaks(Point3D start, Point3D end) => [];
		public IEnumerable<double> ElevationBreaks(double from, double to) => [];
		public IEnumerable<double> ElevationBreaks(IReadOnlyList<Point3D> contour, double from, double to, double padding) => [];
	}

	/// <summary>
	/// True for any design field, the constant one included, or for a rosette whose sectors differ
	/// from the first in slope or bench width.
	/// </summary>
	internal static bool Variable(BenchedSurfaceParameters p) => p.DesignField is not null || (p.Rosette is not null && p.Rosette.Sectors.Any(s => s.MeanSlopeDegrees != p.Rosette.Sectors[0].MeanSlopeDegrees || s.BenchWidth != p.Rosette.Sectors[0].BenchWidth));

	internal static BenchedSurfaceLocalDesign Sample(BenchedSurfaceParameters p, Point3D a, Point3D b, Point3D position, Point3D generated, Point3D? sourcePosition = null)
	{
		BenchedSurfaceLocalDesign result;
		// A design field is queried with edge a-b and also with that edge shifted by the offset
		// from the source point to the generated point.
		if (p.DesignField is not null)
		{
			Point3D source = sourcePosition ?? position;
			Point3D candidateA = new(a.X + generated.X - source.X, a.Y + generated.Y - source.Y, a.Z + generated.Z - source.Z);
			Point3D candidateB = new(b.X + generated.X - source.X, b.Y + generated.Y - source.Y, b.Z + generated.Z - source.Z);
			result = p.DesignField.Sample(new(a, b, candidateA, candidateB, position, p.BenchHeight));
		}
		else if (p.Rosette is not null)
		{
			double horizontal = RosetteOffsetEngine.Distance(p.Rosette, position, p.BenchHeight, false);
			double vertical = RosetteOffsetEngine.Distance(p.Rosette, position, p.BenchHeight, true);
			// The rosette engine's horizontal distance becomes the face angle over one bench
			// height. For example, a bench height of 10 and a distance of 10 give 45°.
			result = new(Math.Atan2(p.BenchHeight, horizontal) * 180 / Math.PI, vertical);
		}
		else
			result = new(p.FaceSlopeDegrees, p.BenchWidth);
		// Every source must yield a slope strictly between 0 and 90 degrees and a finite,
		// non-negative width.
		if (!double.IsFinite(result.FaceSlopeDegrees) || result.FaceSlopeDegrees <= 0 || result.FaceSlopeDegrees >= 90 || !double.IsFinite(result.BenchWidth) || result.BenchWidth < 0)
			throw new ArgumentException("Rosette.Values");
		return result;
	}

	/// <summary>
	/// Splits [0,1] at design breaks, samples eight midpoints per interval and returns the
	/// reciprocal of the summed run per rise. Halves with tangents 1 and 2 give 1/(0.5/1+0.5/2) ≈
	/// 1.333. If every sample agrees, the first tangent is returned exactly.
	/// </summary>
	internal static double Tangent(BenchedSurfaceParameters p, Point3D a, Point3D b, Point3D source, Point3D candidate)
	{
		if (!Variable(p))
			return Math.Tan(Sample(p, a, b, source, candidate).FaceSlopeDegrees * Math.PI / 180);
		double constrained = 0, first = 0;
		bool same = true, hasFirst = false;
		SortedSet<double> breaks = [0, 1];
		foreach (double value in Breaks(p, source, candidate))
			if (double.IsFinite(value) && value > 0 && value < 1)
				breaks.Add(value);
		double[] ordered = [.. breaks];
		for (int i = 1; i < ordered.Length; i++)
			for (int j = 0; j < 8; j++)
			{
				double t = ordered[i - 1] + ((ordered[i] - ordered[i - 1]) * (j + .5) / 8);
				Point3D point = AccessRoadGeometry.Lerp(source, candidate, t);
				double angle = Sample(p, a, b, point, candidate, source).FaceSlopeDegrees * Math.PI / 180;
				double tangent = Math.Tan(angle);
				if (!hasFirst) { first = tangent; hasFirst = true; } else if (tangent != first) same = false;
				constrained += ((ordered[i] - ordered[i - 1]) / 8) / tangent;
			}
		return same ? first : 1 / constrained;
	}

	/// <summary>
	/// Finds t such that Tangent at candidate(t) equals t. Up to 32 damped fixed-point steps run
	/// first, starting from the high end. After that, bisection runs over a bracket: a fallback
	/// around the initial value, narrowed by the block tangent limits or by the rosette sector
	/// limits.
	/// </summary>
	internal static double SolveTangent(BenchedSurfaceParameters p, Point3D a, Point3D b, Point3D source, Func<double, Point3D> candidate, double minimum)
	{
		double initial = Math.Max(Math.BitIncrement(minimum), Tangent(p, a, b, source, source));
		double high = initial;
		if (p.DesignField is BlockSlopeDesignField blocks)
			high = Math.Max(initial, blocks.MaximumTangent(p.BenchHeight));
		double residual(double value)
		{
			try { return Tangent(p, a, b, source, candidate(value)) - value; }
			catch (BlockSlopeDesignException exception) when (exception.Message is "BlockSlope.Outside" or "BlockSlope.MissingValue") { return double.NaN; }
		}
		for (int i = 0; i < 32; i++)
		{
			double solved;
			try { solved = Tangent(p, a, b, source, candidate(high)); }
			catch (BlockSlopeDesignException exception) when (exception.Message is "BlockSlope.Outside" or "BlockSlope.MissingValue") { break; }
			if (Math.Abs(solved - high) < .00000000001)
				return solved;
			// Averages toward the new estimate, never below just above minimum, to damp
			// oscillation.
			high = (high + Math.Max(solved, Math.BitIncrement(minimum))) / 2;
		}
		double low = Math.Max(Math.BitIncrement(minimum), initial / 16);
		high = Math.Max(initial * 16, (minimum * 2) + 1);
		if (p.DesignField is BlockSlopeDesignField finiteBlocks)
		{
			low = Math.Max(Math.BitIncrement(minimum), finiteBlocks.MinimumTangent);
			high = Math.Max(finiteBlocks.MaximumTangent(p.BenchHeight), Math.BitIncrement(low));
		}
		if (p.Rosette is { } rosette && p.DesignField is null)
		{
			// Each sector limit is BenchHeight / (BenchHeight/tan(slope) − BenchWidth). A height
			// of 10, a slope of 45° and a width of 2 give 10/8 = 1.25.
			IEnumerable<double> limits = rosette.Sectors.Select(v => Math.Tan(Math.Atan2(p.BenchHeight, (p.BenchHeight / Math.Tan(v.MeanSlopeDegrees * Math.PI / 180)) - v.BenchWidth)));
			low = Math.Max(Math.BitIncrement(minimum), limits.Min());
			high = Math.Max(low, limits.Max());
		}
		double lowValue = residual(low), highValue = residual(high);
		if (Math.Abs(lowValue) < .00000000001) return low;
		if (Math.Abs(highValue) < .00000000001) return high;
		// The bracket must have a positive residual at the low end and a negative one at the high
		// end; otherwise no root is bracketed and the input is rejected.
		if (lowValue < 0 || highValue > 0)
			throw new ArgumentException("Rosette.SpatialConvergence");
		// Keeps a positive residual at low. A NaN residual fails value > 0 and therefore moves
		// high down.
		for (int i = 0; i < 64; i++)
		{
			double middle = (low + high) / 2, value = residual(middle);
			if (Math.Abs(value) < .00000000001) return middle;
			if (value > 0) low = middle; else high = middle;
		}
		return (low + high) / 2;
	}

	/// <summary>
	/// Uses the edge midpoint as the sample point.
	/// </summary>
	internal static double EdgeTangent(BenchedSurfaceParameters p, Point3D a, Point3D b, double elevation, GenerationSide side) => PointTangent(p, a, b, AccessRoadGeometry.Lerp(a, b, .5), elevation, side);

	internal static double PointTangent(BenchedSurfaceParameters p, Point3D a, Point3D b, Point3D point, double elevation, GenerationSide side)
	{
		double initial = Tangent(p, a, b, point, point);
		if (!Variable(p))
			return initial;
		AccessRoadGeometry.Vector direction = AccessRoadGeometry.Difference(a, b).Unit;
		// The normal points left or right according to the generation side.
		AccessRoadGeometry.Vector normal = direction.Normal(side == GenerationSide.Left ? 1 : -1);
		// longitudinal is the edge grade; a tangent t splits into this along-edge part and a cross
		// part sqrt(t² − grade²).
		double longitudinal = (b.Z - a.Z) / AccessRoadGeometry.Distance(a, b);
		return SolveTangent(p, a, b, point, t =>
		{
			// The candidate offset is scaled by the elevation change divided by t², so the
			// returned point always lies at the target elevation.
			double vertical = Math.Sqrt(Math.Max(0, t * t - longitudinal * longitudinal));
			int sign = p.VerticalDirection == VerticalDirection.Up ? 1 : -1;
			double delta = elevation - point.Z;
			AccessRoadGeometry.Vector vector = (direction * (longitudinal / (t * t))) + (normal * (sign * vertical / (t * t)));
			return new(point.X + (vector.X * delta), point.Y + (vector.Y * delta), elevation);
		}, Math.Abs(longitudinal) * (1 - 1E-12));
	}

	/// <summary>
	/// For a rosette, each sector start azimuth and two boundaries at ±width are intersected with
	/// segment a-b. The width is at most 2°, or half of the narrower neighbouring sector. Each
	/// boundary is a ray from the origin along (sin, cos), so azimuth runs from +Y toward +X.
	/// Results may repeat.
	/// </summary>
	internal static IEnumerable<double> Breaks(BenchedSurfaceParameters p, Point3D a, Point3D b)
	{
		if (p.DesignField is not null)
			return p.DesignField.SegmentBreaks(a, b);
		if (p.Rosette is not { } r)
			return [];
		List<double> values = [];
		double dx = b.X - a.X, dy = b.Y - a.Y;
		for (int i = 0; i < r.Sectors.Count; i++)
		{
			SlopeRosetteSector current = r.Sectors[i], previous = r.Sectors[(i + r.Sectors.Count - 1) % r.Sectors.Count];
			double width = Math.Min(2, Math.Min(current.EndAzimuth - current.StartAzimuth, previous.EndAzimuth - previous.StartAzimuth) / 2);
			foreach (double boundary in new[] { current.StartAzimuth, current.StartAzimuth - width, current.StartAzimuth + width })
			{
				double radians = boundary * Math.PI / 180, s = Math.Sin(radians), co = Math.Cos(radians);
				double det = (dx * co) - (dy * s);
				if (Math.Abs(det) < 1E-12)
					continue;
				double t = ((r.OriginX - a.X) * co - (r.OriginY - a.Y) * s) / det;
				// Keeps hits strictly inside the segment and on the forward side of the ray.
				if (!(t > 1E-10 && t < .9999999999 && ((a.X + (t * dx) - r.OriginX) * s) + ((a.Y + (t * dy) - r.OriginY) * co) >= 0))
					continue;
				values.Add(t);
			}
		}
		return values;
	}

	/// <summary>
	/// Gives the constant slope, the single sector's combined bench angle, or 90 when the design
	/// varies.
	/// </summary>
	internal static double MeshLimit(BenchedSurfaceParameters p) => !Variable(p) ? p.Rosette is null ? p.FaceSlopeDegrees : Math.Atan2(p.BenchHeight, (p.BenchHeight / Math.Tan(p.Rosette.Sectors[0].MeanSlopeDegrees * Math.PI / 180)) - p.Rosette.Sectors[0].BenchWidth) * 180 / Math.PI : 90;

	internal static double TriangleLimit(BenchedSurfaceParameters p, Point3D a, Point3D b, Point3D c)
	{
		Point3D centroid = new((a.X + b.X + c.X) / 3, (a.Y + b.Y + c.Y) / 3, (a.Z + b.Z + c.Z) / 3);
		// Samples the three corners and the centroid; uniform slopes away from any transition give
		// that slope, otherwise 90.
		double[] values = [Sample(p, a, b, a, a).FaceSlopeDegrees, Sample(p, a, b, b, b).FaceSlopeDegrees, Sample(p, a, b, c, c).FaceSlopeDegrees, Sample(p, a, b, centroid, centroid).FaceSlopeDegrees];
		return values.Max() - values.Min() < .00000001 && !TouchesTransition(p, [a, b, c]) ? values.Max() : 90;
	}

	private static bool TouchesTransition(BenchedSurfaceParameters p, params Point3D[] points)
	{
		if (p.DesignField is BlockSlopeDesignField blocks)
			return blocks.TouchesTransition(points, p.BenchHeight);
		if (p.DesignField is not null || p.Rosette is not { } r || !Variable(p))
			return false;
		for (int i = 0; i < r.Sectors.Count; i++)
		{
			SlopeRosetteSector current = r.Sectors[i], previous = r.Sectors[(i + r.Sectors.Count - 1) % r.Sectors.Count];
			if (current.MeanSlopeDegrees == previous.MeanSlopeDegrees && current.BenchWidth == previous.BenchWidth)
				continue;
			double width = Math.Min(2, Math.Min(current.EndAzimuth - current.StartAzimuth, previous.EndAzimuth - previous.StartAzimuth) / 2);
			// Folds the azimuth difference into [-180, 180). Azimuth 359 against start 1 gives
			// (898 % 360) − 180 = −2, so 2°.
			if (points.Any(point => Math.Abs((r.Azimuth(point) - current.StartAzimuth + 540) % 360 - 180) <= width + .0000001))
				return true;
		}
		return false;
	}

	/// <summary>
	/// Flags the edge and its generated edge when they touch a transition or when the four samples
	/// differ in slope or width by more than 1e-8.
	/// </summary>
	internal static bool Transition(BenchedSurfaceParameters p, Point3D a, Point3D b, Point3D generatedA, Point3D generatedB)
	{
		if (!Variable(p))
			return false;
		if (TouchesTransition(p, a, b, generatedA, generatedB))
			return true;
		try
		{
			BenchedSurfaceLocalDesign[] values = [Sample(p, a, b, a, generatedA, a), Sample(p, a, b, b, generatedB, b), Sample(p, a, b, generatedA, generatedA, a), Sample(p, a, b, generatedB, generatedB, b)];
			return values.Max(v => v.FaceSlopeDegrees) - values.Min(v => v.FaceSlopeDegrees) > .00000001 || values.Max(v => v.BenchWidth) - values.Min(v => v.BenchWidth) > .00000001;
		}
		catch (BlockSlopeDesignException exception) when (exception.Message is "BlockSlope.Outside" or "BlockSlope.MissingValue")
		{
			// Points outside the blocks or without a value count as a transition.
			return true;
		}
	}

	/// <summary>
	/// A rosette without a design field is split by the rosette engine. Without either, the input
	/// is returned unchanged. Otherwise, design breaks are inserted into each edge.
	/// </summary>
	internal static OrderedPolyline3D Split(OrderedPolyline3D input, BenchedSurfaceParameters p, CancellationToken token)
	{
		if (p.Rosette is not null && p.DesignField is null)
			return RosetteOffsetEngine.Split(input, p.Rosette, token, false);
		if (p.DesignField is null)
			return input;
		List<Point3D> points = [];
		for (int i = 0; i < input.EdgeCount; i++)
		{
			token.ThrowIfCancellationRequested();
			Point3D start = input.Vertices[i], end = input.Vertices[(i + 1) % input.Count];
			points.Add(start);
			// The access road edge from Outer to Inner is never subdivided.
			if (input.AccessRoadSection is { } section && start.Equals(section.Outer) && end.Equals(section.Inner))
				continue;
			double length = Math.Sqrt((end.X - start.X) * (end.X - start.X) + (end.Y - start.Y) * (end.Y - start.Y) + (end.Z - start.Z) * (end.Z - start.Z));
			double previous = 0;
			foreach (double value in p.DesignField.SegmentBreaks(start, end).Where(t => double.IsFinite(t) && t > 0 && t < 1).Distinct().Order())
			{
				// Drops breaks closer than 4e-6 to the last inserted point or to the edge end.
				if ((value - previous) * length <= .000004 || (1 - value) * length <= .000004) continue;
				points.Add(AccessRoadGeometry.Lerp(start, end, value));
				previous = value;
			}
		}
		// Each edge adds only its start vertex, so an open line must append its final vertex.
		if (!input.IsClosed) points.Add(input.Vertices[^1]);
		return new(points, input.IsClosed, input.AccessRoadSection);
	}
}
