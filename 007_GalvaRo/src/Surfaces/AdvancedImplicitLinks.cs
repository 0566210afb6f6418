/*
 * Turns borehole lithology intervals and correlation links into labelled implicit-modelling
 * control points. Constraints samples each interval into Interior, Exterior or Contact controls,
 * deduplicated by rounded position. Correlate adds low-weight controls along each link, and
 * Conflicts reports other-category intervals that cross a link. Conflicts and Correlate both build
 * a Strip per link: a solid of tetrahedra spanning consecutive sampling sections, used for
 * segment-crossing and point-inside tests. Kind clashes at one position, too many points for the
 * memory budget, and bad parameters all end in an ArgumentException.
 */
using GalvaRo.Blocks;
using GalvaRo.Surfaces;
using GarmeRen;
using DalleTo;

namespace GalvaRo.Surfaces;

public static class AdvancedImplicitLinks
{
	private sealed class Strip
	{
		/// <summary>
		/// Each section becomes a four-corner ring, and two consecutive rings form an eight-corner
		/// cell. The cell is split into six tetrahedra that share the diagonal from corner 0 (top,
		/// -side, earlier ring) to corner 6 (bottom, +side, later ring). Each tetrahedron keeps its
		/// first corner, three edge vectors and their triple product, which is six times its signed
		/// volume. Near-flat ones are dropped so Bary never divides by almost zero.
		/// </summary>
		public Strip(ImplicitIntervalLink link, LithologyModelParameters options)
		{
			var sections = ImplicitIntervalLinks.SamplingSections(link, options);
			var rings = sections.Select(Ring).ToArray();
			var points = rings.SelectMany(p => p).ToArray();
			min = new(points.Min(p => p.X), points.Min(p => p.Y), points.Min(p => p.Z));
			max = new(points.Max(p => p.X), points.Max(p => p.Y), points.Max(p => p.Z));
			for (int i = 1; i < sections.Length; i++)
			{
				var hexa = rings[i - 1].Concat(rings[i]).ToArray();
				int[][] tetra = [[0, 1, 2, 6], [0, 2, 3, 6], [0, 3, 7, 6], [0, 7, 4, 6], [0, 4, 5, 6], [0, 5, 1, 6]];
				foreach (var indices in tetra)
				{
					var a = hexa[indices[0]];
					var b = Sub(hexa[indices[1]], a);
					var c = Sub(hexa[indices[2]], a);
					var d = Sub(hexa[indices[3]], a);
					var volume = Dot(b, Cross(c, d));
					if (Math.Abs(volume) > 1e-15) tetrahedra.Add((a, b, c, d, volume));
				}
			}
		}

		public bool Intersects(Point3D a, Point3D b)
		{
			// Rejects a segment whose bounding box misses the strip's box before any
			// per-tetrahedron work.
			if (Math.Max(a.X, b.X) < min.X || Math.Min(a.X, b.X) > max.X || Math.Max(a.Y, b.Y) < min.Y || Math.Min(a.Y, b.Y) > max.Y || Math.Max(a.Z, b.Z) < min.Z || Math.Min(a.Z, b.Z) > max.Z) return false;
			foreach (var tetra in tetrahedra)
			{
				var first = Bary(a, tetra);
				var last = Bary(b, tetra);
				// Barycentric coordinates are affine in position, so along a+t(b-a) each
				// coordinate is first+t*delta; t is clipped to the range where all four stay at
				// least -1e-9.
				double enter = 0, exit = 1;
				for (int i = 0; i < 4 && exit >= enter; i++)
				{
					double delta = last[i] - first[i];
					// A coordinate that does not change along the segment holds either everywhere
					// or nowhere; if it starts outside, exit=-1 empties the range.
					if (Math.Abs(delta) < 1e-14)
					{
						if (first[i] < -1e-9) exit = -1;
					}
					else if (delta > 0) enter = Math.Max(enter, (-1e-9 - first[i]) / delta);
					else exit = Math.Min(exit, (-1e-9 - first[i]) / delta);
				}
				// With a coordinate going from -0.5 to 0.5, enter becomes about 0.5. The midpoint
				// of the clipped part must then pass Contains, so a segment that only touches the
				// strip's surface is not counted.
				if (exit > enter + 1e-8 && exit >= 0 && enter <= 1)
				{
					var midpoint = ImplicitIntervalLinks.At(a, b, (Math.Max(0, enter) + Math.Min(1, exit)) / 2);
					if (Contains(midpoint)) return true;
				}
			}
			return false;
		}

		/// <summary>
		/// A point is inside only when it is strictly within the box and each of six probes 1e-6
		/// away along the axes falls in some tetrahedron, with -1e-10 slack. Points on the surface
		/// therefore count as outside, while points on shared internal faces pass because probes
		/// may land in neighbouring tetrahedra.
		/// </summary>
		public bool Contains(Point3D p)
		{
			if (p.X <= min.X || p.X >= max.X || p.Y <= min.Y || p.Y >= max.Y || p.Z <= min.Z || p.Z >= max.Z) return false;
			return new Point3D[] { new(p.X + 1e-6, p.Y, p.Z), new(p.X - 1e-6, p.Y, p.Z), new(p.X, p.Y + 1e-6, p.Z), new(p.X, p.Y - 1e-6, p.Z), new(p.X, p.Y, p.Z + 1e-6), new(p.X, p.Y, p.Z - 1e-6) }
				.All(q => tetrahedra.Any(t => Bary(q, t).All(v => v >= -1e-10)));
		}

		/// <summary>
		/// Corners come in the order top -side, top +side, bottom +side, bottom -side, which the
		/// tetrahedron index table relies on. Width is capped at half the top-to-bottom distance:
		/// with top and bottom 4 apart and Width 3, the corners sit 2 units either side.
		/// </summary>
		internal static Point3D[] Ring(ImplicitIntervalLinks.Section s)
		{
			double width = Math.Min(s.Width, Math.Sqrt(Dot(Sub(s.Top, s.Bottom), Sub(s.Top, s.Bottom))) * 0.5);
			return [P(s.Top, -1), P(s.Top, 1), P(s.Bottom, 1), P(s.Bottom, -1)];
			Point3D P(Point3D p, double side) => new(p.X + side * width * s.Side.X, p.Y + side * width * s.Side.Y, p.Z + side * width * s.Side.Z);
		}

		private static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
		private static double Dot(Point3D a, Point3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
		private static Point3D Cross(Point3D a, Point3D b) => new(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
		private readonly Point3D min;
		private readonly Point3D max;
		private readonly List<(Point3D O, Point3D A, Point3D B, Point3D C, double Volume)> tetrahedra = [];

		/// <summary>
		/// Solves p-O = c1*A + c2*B + c3*C by Cramer's rule, using the stored triple product as
		/// determinant. The first returned weight belongs to O, and all four are non-negative
		/// exactly inside.
		/// </summary>
		private static double[] Bary(Point3D p, (Point3D O, Point3D A, Point3D B, Point3D C, double Volume) t)
		{
			var r = Sub(p, t.O);
			double c1 = Dot(r, Cross(t.B, t.C)) / t.Volume, c2 = Dot(t.A, Cross(r, t.C)) / t.Volume, c3 = Dot(t.A, Cross(t.B, r)) / t.Volume;
			return [1 - c1 - c2 - c3, c1, c2, c3];
		}
	}

	public static ImplicitControl[] Constraints(IReadOnlyList<LithologySegment> intervals, string category, LithologyModelParameters options,
		IReadOnlyList<ImplicitControl>? manual = null, CancellationToken cancellation = default)
	{
		var spacing = ControlSpacing(options);
		// Every interval gets at least three samples, even a very short or zero-length one.
		int seed = 3;
		if (!double.IsFinite(spacing) || spacing <= 0 || seed is < 1 or > 8) throw new ArgumentException("InvalidParameters");
		bool Matches(LithologySegment s) => string.Equals(s.Category, category, StringComparison.OrdinalIgnoreCase);
		// Maps each borehole endpoint, rounded to 7 decimals, to a mask: 1 if a matching-category
		// interval touches it, 2 if a non-matching one does. Mask 3 marks a category boundary and
		// yields a Contact control.
		var endpointKinds = new Dictionary<(string Hole, double X, double Y, double Z), int>();
		foreach (var interval in intervals)
			foreach (var p in new[] { interval.A, interval.B })
			{
				var key = Key(interval.Borehole, p);
				endpointKinds.TryGetValue(key, out int mask);
				endpointKinds[key] = mask | (Matches(interval) ? 1 : 2);
			}

		var byPosition = new Dictionary<(double X, double Y, double Z), ImplicitControl>();
		// Allows one control per 256 bytes of the memory budget, and never fewer than one.
		long capacity = Math.Max(1, LithologyModelMemory.BudgetBytes() / 256);
		// Deduplicates on position rounded to 8 decimals. A repeat of another kind throws; a
		// repeat of the same kind is dropped, except that an unscaled Contact replaces a scaled
		// one while keeping the earlier Source.
		void Add(ImplicitControl control)
		{
			var p = control.Position;
			if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z) || !Enum.IsDefined(control.Kind)) throw new ArgumentException("InvalidImplicitControl");
			var q = (Math.Round(p.X, 8), Math.Round(p.Y, 8), Math.Round(p.Z, 8));
			if (byPosition.TryGetValue(q, out var previous))
			{
				if (previous.Kind != control.Kind) throw new ArgumentException("ConflictingImplicitControls");
				if (previous.ScaleByContactDistance && !control.ScaleByContactDistance && control.Kind == ImplicitControlKind.Contact)
					byPosition[q] = control with { Source = previous.Source };
				return;
			}
			if (byPosition.Count >= capacity) throw new ArgumentException("ImplicitTooDense");
			byPosition.Add(q, control);
		}

		foreach (var interval in intervals)
		{
			cancellation.ThrowIfCancellationRequested();
			var kind = Matches(interval) ? ImplicitControlKind.Interior : ImplicitControlKind.Exterior;
			double dx = interval.B.X - interval.A.X, dy = interval.B.Y - interval.A.Y, dz = interval.B.Z - interval.A.Z;
			double count = Math.Ceiling(Math.Sqrt(dx * dx + dy * dy + dz * dz) / spacing);
			if (!double.IsFinite(count) || count > capacity || count > int.MaxValue) throw new ArgumentException("ImplicitTooDense");
			// Samples sit at the centres of equal parts: length 10 with spacing 2 gives 5 parts at
			// t = 0.1, 0.3 … 0.9, i.e. 1, 3, 5, 7, 9 along the interval. A zero-length interval
			// gives three samples, all at A.
			int parts = Math.Max(seed, (int)count);
			for (int part = 0; part < parts; part++)
			{
				if ((part & 255) == 0) cancellation.ThrowIfCancellationRequested();
				double t = (part + 0.5) / parts;
				Add(new(new(interval.A.X + t * dx, interval.A.Y + t * dy, interval.A.Z + t * dz), kind, interval.Borehole, true, 1));
			}
			foreach (var p in new[] { interval.A, interval.B })
			{
				var k = Key(interval.Borehole, p);
				// endpointKinds was filled from every interval beforehand, so the Contact decision
				// sees both neighbours whatever the interval order.
				Add(new(p, endpointKinds[k] == 3 ? ImplicitControlKind.Contact : kind, interval.Borehole, true, 1));
			}
		}
		// Manual controls are added last, so at a used position they only take effect through the
		// Contact replacement rule, and a kind clash throws.
		if (manual != null) foreach (var control in manual) Add(control);
		if (!byPosition.Values.Any(p => p.Kind == ImplicitControlKind.Interior)) throw new ArgumentException("NoImplicitInterior");
		if (!byPosition.Values.Any(p => p.Kind == ImplicitControlKind.Exterior)) throw new ArgumentException("NoImplicitExterior");
		return byPosition.Values.OrderBy(p => p.Position.X).ThenBy(p => p.Position.Y).ThenBy(p => p.Position.Z).ToArray();
	}

	/// <summary>
	/// Rounds to 7 decimals, one fewer than the position deduplication, so slightly noisy copies of
	/// an endpoint share one mask.
	/// </summary>
	internal static (string Hole, double X, double Y, double Z) Key(string hole, Point3D p) => (hole, Math.Round(p.X, 7), Math.Round(p.Y, 7), Math.Round(p.Z, 7));
	public static double ControlSpacing(LithologyModelParameters options)
	{
		double explicitSpacing = options.AdvancedControlSpacing;
		if (!double.IsFinite(explicitSpacing) || explicitSpacing < 0) throw new ArgumentException("InvalidParameters");
		// With AdvancedControlSpacing 0 the spacing falls back to a fifth of the smallest radius;
		// radii 50, 80 and 120 give 10.
		return explicitSpacing > 0 ? explicitSpacing : options.Radii().Min() / 5;
	}
	public static LithologySegment[] Conflicts(IReadOnlyList<ImplicitIntervalLink> links, IReadOnlyList<LithologySegment> observations, string category, LithologyModelParameters options)
	{
		var strips = links.Select(l => new Strip(l, options)).ToArray();
		// Keeps observations of any other category whose segment passes through the inside of some
		// link's strip.
		return observations.Where(s => !string.Equals(s.Category, category, StringComparison.OrdinalIgnoreCase) && strips.Any(b => b.Intersects(s.A, s.B))).ToArray();
	}
	public static ImplicitControl[] Correlate(IReadOnlyList<ImplicitControl> observations, IReadOnlyList<ImplicitIntervalLink> links, LithologyModelParameters options, CancellationToken cancellation = default)
	{
		if (links.Count == 0)
			return observations.ToArray();
		var strips = links.Select(l => new Strip(l, options)).ToArray();
		// A full-confidence observation that is not Interior but lies inside a strip contradicts
		// the link.
		if (observations.Any(c => c.Confidence >= 1 && c.Kind != ImplicitControlKind.Interior && strips.Any(s => s.Contains(c.Position))))
			throw new ArgumentException("ImplicitAdvancedLinkConflict");
		// ToDictionary throws if two observations round to the same key.
		var values = observations.ToDictionary(c => (Math.Round(c.Position.X, 8), Math.Round(c.Position.Y, 8), Math.Round(c.Position.Z, 8)));
		double Length(Point3D a, Point3D b) => Math.Sqrt(Math.Pow(a.X - b.X, 2) + Math.Pow(a.Y - b.Y, 2) + Math.Pow(a.Z - b.Z, 2));
		Point3D Offset(Point3D p, Point3D direction, double distance) => new(p.X + distance * direction.X, p.Y + distance * direction.Y, p.Z + distance * direction.Z);
		long limit = Math.Min(250000, LithologyModelMemory.BudgetBytes() / 512);
		// Link controls never override observations or each other: a same-kind key is skipped, a
		// different kind throws. They carry a final argument of 0.1, where Constraints uses 1.
		void Add(Point3D p, ImplicitControlKind kind, string source)
		{
			cancellation.ThrowIfCancellationRequested();
			var key = (Math.Round(p.X, 8), Math.Round(p.Y, 8), Math.Round(p.Z, 8));
			if (values.TryGetValue(key, out var old))
			{
				if (old.Kind != kind) throw new ArgumentException("ImplicitLinkDataConflict");
				return;
			}
			values.Add(key, new(p, kind, source, true, 0.1));
			if (values.Count > limit) throw new ArgumentException("ImplicitTooDense");
		}
		for (int linkIndex = 0; linkIndex < links.Count; linkIndex++)
		{
			cancellation.ThrowIfCancellationRequested();
			var link = links[linkIndex];
			ImplicitIntervalLinks.Validate(link);
			var sections = ImplicitIntervalLinks.SamplingSections(link, options);
			// Detects whether the second interval's path runs opposite to the sections by checking
			// which end lies farther from the last section's top. If it does, the second
			// interval's start and end contact flags are swapped.
			bool firstTypeReversed = Length(sections[^1].Top, (link.SecondPath ?? [link.Second.A, link.Second.B])[0]) > Length(sections[^1].Top, (link.SecondPath ?? [link.Second.A, link.Second.B])[^1]);
			bool startCaps = link.FirstStartContact && (firstTypeReversed ? link.SecondEndContact : link.SecondStartContact);
			bool endCaps = link.FirstEndContact && (firstTypeReversed ? link.SecondStartContact : link.SecondEndContact);
			// Spacing 10, smallest radius 50 and range 30 give step min(10, 30/4) = 7.5.
			double step = Math.Min(ControlSpacing(options), Math.Min(options.Radii().Min(), link.LocalRange ?? options.Range) / 4);
			for (int i = 0; i < sections.Length - 1; i++)
			{
				var start = sections[i];
				var end = sections[i + 1];
				double count = Math.Ceiling(Math.Max(Length(start.Top, end.Top), Length(start.Bottom, end.Bottom)) / step);
				if (!double.IsFinite(count) || count > limit) throw new ArgumentException("ImplicitTooDense");
				int parts = Math.Max(1, (int)count);
				for (int part = 0; part < parts; part++)
				{
					// t runs from 0 up to but not including 1, so each section is reached once as
					// part 0 of the pair it starts; the first section is skipped.
					if (i == 0 && part == 0) continue;
					double t = (double)part / parts;
					var top = ImplicitIntervalLinks.At(start.Top, end.Top, t);
					var bottom = ImplicitIntervalLinks.At(start.Bottom, end.Bottom, t);
					double length = Length(top, bottom);
					if (length <= 1e-8) throw new ArgumentException("ImplicitLinkGeometry");
					var normal = new Point3D((bottom.X - top.X) / length, (bottom.Y - top.Y) / length, (bottom.Z - top.Z) / length);
					double width = Math.Min(start.Width + (end.Width - start.Width) * t, length * 0.5);
					var coreName = "AdvancedCorrelation:" + linkIndex;
					// Lays three lines across the strip, at -width, the centre and +width along
					// the start section's Side.
					foreach (double side in new double[] { -1, 0, 1 })
					{
						var a = Offset(top, start.Side, side * width);
						var b = Offset(bottom, start.Side, side * width);
						if (startCaps) Add(a, ImplicitControlKind.Contact, coreName);
						if (endCaps) Add(b, ImplicitControlKind.Contact, coreName);
						foreach (double fraction in new double[] { 0.25, 0.5, 0.75 })
							Add(ImplicitIntervalLinks.At(a, b, fraction), ImplicitControlKind.Interior, coreName);
						// Exterior controls sit beyond each capped end, min(length/4, step) along
						// the top-to-bottom direction: above the top for startCaps, below the
						// bottom for endCaps.
						double cap = Math.Min(length * 0.25, step);
						if (startCaps) Add(Offset(a, normal, -cap), ImplicitControlKind.Exterior, coreName);
						if (endCaps) Add(Offset(b, normal, cap), ImplicitControlKind.Exterior, coreName);
					}
				}
			}
		}
		return values.Values.ToArray();
	}
}
