/*
 * Builds a triangle mesh of the exposed faces of a set of axis-aligned boxes, each given as a
 * block with a center, sizes and a color. Oriented blocks that share one pose are moved into that
 * pose's local frame, meshed, and their vertices mapped back. Each unique active block contributes
 * up to six faces. Each face loses the parts that other boxes hide, found through a median-split
 * bounding tree. The visible rectangles are then triangulated, with extra vertices wherever
 * neighbouring rectangles meet mid-edge.
 */
using GarmeRen;

namespace GalvaRo.Blocks;

public static class BlockEnvelopeGenerator
{
	public static BlockEnvelopeResult Generate(
		IReadOnlyList<BlockEntity> source,
		BlockEnvelopeFaces faces = BlockEnvelopeFaces.All,
		int? fixedColor = null,
		CancellationToken cancellation = default,
		IProgress<int>? progress = null)
	{
		if (!Enum.IsDefined(faces))
			throw new ArgumentException("InvalidFaces");

		// Only one pose is handled. Every block's Pose, with null counted as a default pose, must
		// equal the first block's Pose, or the call throws.
		if (source.Any(BlockSolid.IsOriented))
		{
			if (faces != BlockEnvelopeFaces.All)
				throw new ArgumentException("OrientedBlocks");
			var pose=source[0].Pose??new BlockPose();
			if (source.Any(b => (b.Pose??new BlockPose())!=pose))
				throw new ArgumentException("OrientedBlocks");
			var anchor=source[0].Center;
			var local=source.Select(b=>{
				// Each center is offset from the first block's center and passed through
				// pose.Inverse. Pose is cleared, so the recursive call takes the axis-aligned
				// path.
				b.Center=pose.Inverse(new Point3D(b.Center.X-anchor.X,b.Center.Y-anchor.Y,b.Center.Z-anchor.Z));
				b.Pose=null;return b;
			}).ToArray();
			var r=Generate(local,faces,fixedColor,cancellation,progress);
			// Vertices come back through pose.Vector plus the anchor. Triangle indices are
			// unchanged.
			return r with{Vertices=r.Vertices.Select(v=>{
				var w=pose.Vector(v);
				return new Point3D(w.X+anchor.X,w.Y+anchor.Y,w.Z+anchor.Z);
			}).ToList()};
		}

		var input = new List<Box>();
		// Exact-coordinate key. Boxes that differ by even one ulp are both kept.
		var exactBoxes = new HashSet<(double, double, double, double, double, double)>();
		int duplicateBlocks = 0;
		double minimumSize = double.PositiveInfinity;
		// This starts at 1.0, so the epsilon below never uses an ulp smaller than the one at 1.0.
		double maximumCoordinate = 1.0;
		foreach (var block in source)
		{
			cancellation.ThrowIfCancellationRequested();
			if (!block.Active) continue;

			double cx = block.Center.X, cy = block.Center.Y, cz = block.Center.Z;
			double hx = block.SizeX / 2, hy = block.SizeY / 2, hz = block.SizeZ / 2;
			if (!double.IsFinite(cx) || !double.IsFinite(cy) || !double.IsFinite(cz) ||
				!double.IsFinite(hx) || !double.IsFinite(hy) || !double.IsFinite(hz) ||
				hx <= 0 || hy <= 0 || hz <= 0)
				throw new ArgumentException("InvalidBlocks");

			double x0 = cx - hx, y0 = cy - hy, z0 = cz - hz;
			double x1 = cx + hx, y1 = cy + hy, z1 = cz + hz;
			// Id is the index the box will have in data. Face ties between coplanar boxes are
			// broken by Id.
			var box = new Box(x0, y0, z0, x1, y1, z1, fixedColor ?? block.ColorArgb, input.Count);
			if (!double.IsFinite(box.X0) || !double.IsFinite(box.X1) ||
				!double.IsFinite(box.Y0) || !double.IsFinite(box.Y1) ||
				!double.IsFinite(box.Z0) || !double.IsFinite(box.Z1) ||
				box.X0 >= box.X1 || box.Y0 >= box.Y1 || box.Z0 >= box.Z1)
				throw new ArgumentException("InvalidBlocks");
			if (!exactBoxes.Add((box.X0, box.Y0, box.Z0, box.X1, box.Y1, box.Z1)))
			{
				duplicateBlocks++;
				continue;
			}

			input.Add(box);
			minimumSize = Math.Min(minimumSize, Math.Min(hx, Math.Min(hy, hz)) * 2);
			maximumCoordinate = Math.Max(maximumCoordinate, Math.Max(Math.Abs(cx) + hx,
				Math.Max(Math.Abs(cy) + hy, Math.Abs(cz) + hz)));
		}

		if (input.Count == 0) throw new ArgumentException("EmptyBlocks");

		// Worked example: extent 1000 has ulp 2^-43, about 1.1e-13, times 4 gives about 4.5e-13,
		// which is raised to the 1e-12 floor. A smallest size of 1 gives 1e-9, so epsilon is 1e-9.
		// The check below rejects sets whose epsilon reaches 0.1% of the smallest block.
		double planeEpsilon = Math.Max(minimumSize * 1e-9, Math.Max(1e-12,
			(Math.BitIncrement(maximumCoordinate) - maximumCoordinate) * 4));
		if (planeEpsilon >= minimumSize * 0.001)
			throw new ArgumentException("InvalidBlocks");

		var data = input.ToArray();
		var order = Enumerable.Range(0, data.Length).ToArray();
		var root = BuildFast(0, data.Length);
		var candidates = new List<int>(32);
		var vertices = new List<Point3D>();
		var triangles = new List<BlockEnvelopeTriangle>();
		// Vertices with identical coordinates share one index, so faces of touching boxes share
		// corners exactly.
		var vertexIds = new Dictionary<(double, double, double), int>();
		int patches = 0;
		var quads = new List<(int a, int b, int c, int d, bool positive, int color)>();

		int AddVertex((double x, double y, double z) key)
		{
			if (!vertexIds.TryGetValue(key, out int id))
			{
				id = vertices.Count;
				vertices.Add(new Point3D(key.x, key.y, key.z));
				vertexIds.Add(key, id);
			}
			return id;
		}

		// Maps face coordinates back to x, y, z. u runs along (axis+1)%3 and v along (axis+2)%3,
		// so axis 1 gives (v, plane, u).
		int AddPoint(int axis, double plane, double u, double v) =>
			AddVertex(axis == 0 ? (plane, u, v) : axis == 1 ? (v, plane, u) : (u, v, plane));

		void AddQuad(Rect rect, int axis, double plane, bool positive, int color)
		{
			int a = AddPoint(axis, plane, rect.U0, rect.V0);
			int b = AddPoint(axis, plane, rect.U1, rect.V0);
			int c = AddPoint(axis, plane, rect.U1, rect.V1);
			int d = AddPoint(axis, plane, rect.U0, rect.V1);
			quads.Add((a, b, c, d, positive, color));
			patches++;
		}

		for (int i = 0; i < data.Length; i++)
		{
			cancellation.ThrowIfCancellationRequested();
			var box = data[i];
			for (int axis = 0; axis < 3; axis++)
				foreach (bool positive in new[] { false, true })
				{
					if (faces == BlockEnvelopeFaces.Top && (axis != 2 || positive != true)) continue;
					if (faces == BlockEnvelopeFaces.Bottom && (axis != 2 || positive != false)) continue;
					if ((faces == BlockEnvelopeFaces.ExceptTop
						|| faces == BlockEnvelopeFaces.OpenPit) && axis == 2 && positive)
						continue;
					int a = (axis + 1) % 3, b = (axis + 2) % 3;
					// The face is the box's slab flattened onto the plane. The tree query finds
					// boxes touching it within epsilon.
					double plane = positive ? box.Max(axis) : box.Min(axis);
					var rect = new Rect(box.Min(a), box.Min(b), box.Max(a), box.Max(b));
					var owner = axis == 0 ? box with { X0 = plane, X1 = plane } :
						axis == 1 ? box with { Y0 = plane, Y1 = plane } : box with { Z0 = plane, Z1 = plane };
					if (faces == BlockEnvelopeFaces.OpenPit)
						owner = owner with { Z0 = root.Bounds.Z0 };
					candidates.Clear();
					Query(root, owner);
					List<Rect>? visible=null;
					bool covered=false;
					foreach (int id in candidates)
					{
						cancellation.ThrowIfCancellationRequested();
						if (id == i) continue;
						var other = data[id];
						// A neighbour hides this face if it spans the plane on the outward side. A
						// coplanar face pointing the same way counts only if the neighbour has a
						// lower Id. That way exactly one of two identical faces survives.
						bool sameSide = positive
							? other.Min(axis) <= plane + planeEpsilon &&
								(other.Max(axis) > plane + planeEpsilon ||
								(Math.Abs(other.Max(axis) - plane) <= planeEpsilon && other.Id < box.Id))
							: other.Max(axis) >= plane - planeEpsilon &&
								(other.Min(axis) < plane - planeEpsilon ||
								(Math.Abs(other.Min(axis) - plane) <= planeEpsilon && other.Id < box.Id));
						// Under OpenPit, a bottom face is hidden by any overlapping box that
						// starts lower, even with a gap between them.
						if (faces == BlockEnvelopeFaces.OpenPit && axis == 2)
							sameSide = other.Z0 < plane - planeEpsilon
								|| (Math.Abs(other.Z0 - plane) <= planeEpsilon && other.Id < box.Id);
						if (!sameSide) continue;
						var effective = other;
						if (faces == BlockEnvelopeFaces.OpenPit && axis != 2)
						{
							// Under OpenPit, a side neighbour that crosses the plane is treated as
							// reaching at least this box's top.
							if (positive ? other.Max(axis) > plane + planeEpsilon : other.Min(axis) < plane - planeEpsilon)
								effective = other with { Z1 = Math.Max(other.Z1, box.Z1) };
						}
						var cut = new Rect(effective.Min(a), effective.Min(b), effective.Max(a), effective.Max(b));
						if (Math.Min(rect.U1, cut.U1) - Math.Max(rect.U0, cut.U0) <= planeEpsilon)
							continue;
						if (Math.Min(rect.V1, cut.V1) - Math.Max(rect.V0, cut.V0) <= planeEpsilon)
							continue;
						// A cut covering the whole face skips subtraction. visible stays null
						// until the first partial cut.
						if (cut.U0 <= rect.U0 + planeEpsilon && cut.V0 <= rect.V0 + planeEpsilon &&
							cut.U1 >= rect.U1 - planeEpsilon && cut.V1 >= rect.V1 - planeEpsilon)
						{
							covered = true;
							break;
						}
						visible = SubtractRect(visible ?? new List<Rect> { rect }, cut);
						if (visible.Count == 0)
						{
							covered = true;
							break;
						}
					}
					if (!covered)
						if (visible == null) AddQuad(rect, axis, plane, positive, box.Color);
						else foreach (var piece in visible) AddQuad(piece, axis, plane, positive, box.Color);
				}
			// Progress runs 0 to 85 during face culling and 85 to 100 during triangulation.
			if ((i & 255) == 0 && progress != null) progress.Report((int)(85L * i / data.Length));
		}

		static double Coord(Point3D p, int axis) => axis == 0 ? p.X : axis == 1 ? p.Y : p.Z;
		// Identifies the axis-parallel line through a segment. The first item is the axis it runs
		// along, and the other two are its fixed coordinates. For example, a segment with equal X
		// and Y runs along Z and gives (2, X, Y).
		static (int, double, double) LineKey(Point3D p0, Point3D p1) =>
			p0.X == p1.X ? (p0.Y == p1.Y ? (2, p0.X, p0.Y) : (1, p0.Z, p0.X)) : (0, p0.Y, p0.Z);

		// For each line, gathers every quad corner lying on it. A quad edge can then pick up
		// corners of smaller neighbours that end mid-edge.
		var edges = new Dictionary<(int, double, double), SortedSet<double>>();
		foreach (var q in quads)
		{
			cancellation.ThrowIfCancellationRequested();
			foreach (var edge in new[] { (a: q.a, b: q.b), (a: q.b, b: q.c), (a: q.c, b: q.d), (a: q.d, b: q.a) })
			{
				Point3D p0 = vertices[edge.a], p1 = vertices[edge.b];
				var key = LineKey(p0, p1);
				if (!edges.TryGetValue(key, out var values)) edges[key] = values = new SortedSet<double>();
				values.Add(Coord(p0, key.Item1));
				values.Add(Coord(p1, key.Item1));
			}
		}

		void AddTriangle(int a, int b, int c, bool positive, int color)
		{
			// Negative faces swap b and c, so winding follows the face's outward direction.
			triangles.Add(positive ? new BlockEnvelopeTriangle(a, b, c, color) : new BlockEnvelopeTriangle(a, c, b, color));
		}

		int count = 0;
		foreach (var q in quads)
		{
			cancellation.ThrowIfCancellationRequested();
			var points=new List<int>(4);
			foreach (var edge in new[] { (a: q.a, b: q.b), (a: q.b, b: q.c), (a: q.c, b: q.d), (a: q.d, b: q.a) })
			{
				var start = vertices[edge.a]; var end = vertices[edge.b];
				var key = LineKey(start, end);
				double c0 = Coord(start, key.Item1), c1 = Coord(end, key.Item1);
				// Gives the positions along the edge in walking order. The end is skipped because
				// it is the next edge's start, so points lists the outline once.
				IEnumerable<double> list = edges[key].GetViewBetween(Math.Min(c0, c1), Math.Max(c0, c1));
				if(c0>c1) list = list.Reverse();
				foreach(double c in list)
				{
					if(c==c1) continue;
					(double x,double y,double z) p=key.Item1==0 ? (c,start.Y,start.Z) : key.Item1==1 ? (start.X,c,start.Z) : (start.X,start.Y,c);
					points.Add(AddVertex(p));
				}
			}
			// Four points means no mid-edge corners, so two triangles. Otherwise the outline is
			// fanned from the midpoint of corners a and c, which avoids cracks at the T-junctions.
			if(points.Count==4)
			{
				AddTriangle(q.a,q.b,q.c,q.positive,q.color);
				AddTriangle(q.a,q.c,q.d,q.positive,q.color);
			}
			else
			{
				var center=vertices[q.a]; var oppositeVertex=vertices[q.c];
				int centerId=AddVertex((center.X+(oppositeVertex.X-center.X)/2,center.Y+(oppositeVertex.Y-center.Y)/2,center.Z+(oppositeVertex.Z-center.Z)/2));
				for(int k=0;k<points.Count;k++) AddTriangle(centerId,points[k],points[(k+1)%points.Count],q.positive,q.color);
			}
			if (++count % 256 == 0 && progress != null) progress.Report(85 + (int)(15L * count / quads.Count));
		}
		progress?.Report(100);
		// Blocks counts unique active boxes, not the input length.
		return new BlockEnvelopeResult(vertices, triangles, data.Length, duplicateBlocks, patches);

		// Sorts the order[start..start+len) range by center along the bounds' longest axis. It
		// then splits at the median. Ranges of 12 or fewer become leaves. Centers are computed as
		// Min/2 + Max/2, so the sum cannot exceed double range.
		Node BuildFast(int start, int len)
		{
			cancellation.ThrowIfCancellationRequested();
			var first = data[order[start]];
			double minX = first.X0, minY = first.Y0, minZ = first.Z0;
			double maxX = first.X1, maxY = first.Y1, maxZ = first.Z1;
			for (int i = start + 1; i < start + len; i++)
			{
				var box = data[order[i]];
				minX = Math.Min(minX, box.X0); minY = Math.Min(minY, box.Y0); minZ = Math.Min(minZ, box.Z0);
				maxX = Math.Max(maxX, box.X1); maxY = Math.Max(maxY, box.Y1); maxZ = Math.Max(maxZ, box.Z1);
			}
			var node = new Node
			{
				Bounds = new Box(minX, minY, minZ, maxX, maxY, maxZ, 0, 0),
				Start = start,
				Count = len
			};
			if (len <= 12) return node;
			int axis = maxX - minX >= maxY - minY && maxX - minX >= maxZ - minZ ? 0 :
				maxY - minY >= maxZ - minZ ? 1 : 2;
			Array.Sort(order, start, len, Comparer<int>.Create((a, b) =>
				(data[a].Min(axis)/2 + data[a].Max(axis)/2).CompareTo(data[b].Min(axis)/2 + data[b].Max(axis)/2)));
			int half = len / 2;
			node.Left = BuildFast(start, half);
			node.Right = BuildFast(start + half, len - half);
			return node;
		}

		// Appends to the shared candidates list the indices in every leaf whose bounds come within
		// epsilon of the query box. Callers clear the list first.
		void Query(Node node, Box bounds)
		{
			var b = node.Bounds;
			if (b.X1 < bounds.X0 - planeEpsilon || b.X0 > bounds.X1 + planeEpsilon ||
				b.Y1 < bounds.Y0 - planeEpsilon || b.Y0 > bounds.Y1 + planeEpsilon ||
				b.Z1 < bounds.Z0 - planeEpsilon || b.Z0 > bounds.Z1 + planeEpsilon) return;
			if (node.Left == null)
			{
				for (int i = node.Start; i < node.Start + node.Count; i++)
					candidates.Add(order[i]);
				return;
			}
			Query(node.Left, bounds); Query(node.Right!, bounds);
		}

		// Removes cut from each piece, leaving up to four parts: full-height strips left and
		// right, plus middle strips below and above. For example, [0,10]x[0,10] minus [4,6]x[4,6]
		// leaves [0,4]x[0,10], [6,10]x[0,10], [4,6]x[0,4] and [4,6]x[6,10]. Slivers no wider than
		// epsilon are dropped.
		List<Rect> SubtractRect(List<Rect> pieces, Rect cut)
		{
			var result = new List<Rect>(pieces.Count + 3);
			foreach (var piece in pieces)
			{
				double u0 = Math.Max(piece.U0, cut.U0), v0 = Math.Max(piece.V0, cut.V0);
				double u1 = Math.Min(piece.U1, cut.U1), v1 = Math.Min(piece.V1, cut.V1);
				if (u1 - u0 <= planeEpsilon || v1 - v0 <= planeEpsilon)
				{
					result.Add(piece);
					continue;
				}
				void Add(double a, double b, double c, double d)
				{
					if (c - a > planeEpsilon && d - b > planeEpsilon)
						result.Add(new Rect(a, b, c, d));
				}
				Add(piece.U0, piece.V0, u0, piece.V1);
				Add(u1, piece.V0, piece.U1, piece.V1);
				Add(u0, piece.V0, u1, v0);
				Add(u0, v1, u1, piece.V1);
			}
			return result;
		}
	}

	readonly record struct Box(double X0, double Y0, double Z0, double X1, double Y1, double Z1, int Color, int Id)
	{
		public double Min(int axis) => axis == 0 ? X0 : axis == 1 ? Y0 : Z0;
		public double Max(int axis) => axis == 0 ? X1 : axis == 1 ? Y1 : Z1;
	}
	readonly record struct Rect(double U0, double V0, double U1, double V1);
	/// <summary>
	/// Tree node over the order[Start..Start+Count) range. Left is null only for leaves.
	/// </summary>
	sealed class Node
	{
		public Box Bounds;
		public Node? Left, Right;
		public int Start, Count;
	}
}
