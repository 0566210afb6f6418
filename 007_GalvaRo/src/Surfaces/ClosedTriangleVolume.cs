/*
 * Computes the volume enclosed by a triangle mesh that must form one or more closed shells, and
 * also sums its triangle area. Calculate cleans the faces and merges vertices that have identical
 * coordinates. It then counts the faces using each undirected edge, rejecting open or odd-count
 * edges, and flood-fills orientation signs across edges shared by exactly two faces. Edges with
 * four or more uses split the mesh into patches. OrientContactPatches orients those patches by
 * probing a point classifier, and a union-find then merges patches across those seams. Each shell
 * gets a pivot-based signed volume, and with several shells, containment parity decides whether a
 * shell adds or subtracts; the orientation array is shared state written by both methods.
 */
using System.Diagnostics.CodeAnalysis;
using GalvaRo.Lines;
using GarmeRen;

namespace GalvaRo.Surfaces;

[SuppressMessage("Style", "IDE0008:Use explicit type", Justification = "Local tuple names document mesh records")]
[SuppressMessage("Style", "IDE0017:Use object initializers", Justification = "Indexed arrays establish a stable mesh identity")]
public static class ClosedTriangleVolume
{
	/// <summary>
	/// Throws ClosedTriangleVolumeException with a failure code and caller face indices for
	/// invalid, open, non-manifold, misoriented, zero-volume or ambiguous input, and
	/// ArgumentException when cleanup leaves no faces. When allowBoundaryContacts is false, a
	/// vertex lying on another shell's boundary makes the pair ambiguous instead of being skipped.
	/// </summary>
	public static ClosedTriangleVolumeResult Calculate(IReadOnlyList<ProjectionFace> input, CancellationToken cancellation = default, bool allowBoundaryContacts = true)
	{
		cancellation.ThrowIfCancellationRequested();
		List<int> invalid = new();
		List<int> sourceIndices = new();
		// sourceIndices maps each cleaned face position back to its input index, so every failure
		// below reports caller indices through sourceIndices[face].
		CleanedSurfaceFaces geometry = SurfaceGeometryCleanup.Faces(input, cancellation, invalidIndices: 0, tolerance: 0.00000001d, invalid.Add, sourceIndices.Add);
		if (invalid.Count > 0) throw new ClosedTriangleVolumeException("InvalidGeometry", invalid);
		if (geometry.Faces.Length == 0) throw new ArgumentException("EmptySource");

		List<Point3D> positions = new();
		// Vertices merge only when all three coordinates are exactly equal; no tolerance applies,
		// so nearly coincident points stay distinct and can leave an edge with a single use.
		Dictionary<(double X, double Y, double Z), int> vertexIds = new();
		int vertex(Point3D p)
		{
			if (vertexIds.TryGetValue((p.X, p.Y, p.Z), out int index)) return index;
			index = positions.Count;
			positions.Add(p);
			vertexIds.Add((p.X, p.Y, p.Z), index);
			return index;
		}
		(int, int, int)[] faces = geometry.Faces.Select(f => (vertex(f.A), vertex(f.B), vertex(f.C))).ToArray();

		// Each undirected edge, keyed by (smaller id, larger id), lists the faces using it, with
		// +1 when the face walks it from the lower id to the higher and -1 otherwise.
		Dictionary<(int A, int B), List<(int Face, int Direction)>> edges = new();
		IEnumerable<(int A, int B)> boundaryEdges(int i)
		{
			var f = faces[i];
			yield return (f.Item1, f.Item2);
			yield return (f.Item2, f.Item3);
			yield return (f.Item3, f.Item1);
		}
		for (int f = 0; f < faces.Length; f++)
		{
			cancellation.ThrowIfCancellationRequested();
			foreach (var edge in boundaryEdges(f))
			{
				var key = (Math.Min(edge.A, edge.B), Math.Max(edge.A, edge.B));
				if (!edges.TryGetValue(key, out var uses)) edges.Add(key, uses = new());
				uses.Add((f, edge.A < edge.B ? 1 : -1));
			}
		}
		List<string> manifoldFailures = new();
		// A manifold edge has two uses; one use means a hole, an odd count above two cannot pair
		// up, and even counts of four or more are kept as contact edges, counted below.
		if (edges.Values.Any(e => e.Count > 2 && e.Count % 2 != 0)) manifoldFailures.Add("NonManifold");
		if (edges.Values.Any(e => e.Count == 1)) manifoldFailures.Add("OpenMesh");
		if (manifoldFailures.Count > 0) throw new ClosedTriangleVolumeException(manifoldFailures[0], edges.Values.Where(e => e.Count == 1 || e.Count % 2 != 0).SelectMany(e => e.Select(u => sourceIndices[u.Face])), manifoldFailures);

		int contacts = edges.Values.Count(e => e.Count > 2);

		int[] orientation = new int[faces.Length];
		List<Component> components = new();
		double openArea = 0;
		List<int[]> orientedComponents = new();
		HashSet<int> orientationFailures = new();
		for (int start = 0; start < faces.Length; start++)
		{
			cancellation.ThrowIfCancellationRequested();
			if (orientation[start] != 0) continue;
			// First traversal fixes relative orientation. It never assumes the caller had an outward normal.
			List<int> component = new();
			Queue<int> queue = new();
			orientation[start] = 1; queue.Enqueue(start);
			while (queue.TryDequeue(out int f))
			{
				cancellation.ThrowIfCancellationRequested();
				component.Add(f);
				foreach (var edge in boundaryEdges(f))
				{
					var use = edges[(Math.Min(edge.A, edge.B), Math.Max(edge.A, edge.B))];
					// Traversal crosses only two-use edges, so each patch stops at contact edges
					// and is oriented only relative to its own start face.
					if (use.Count != 2) continue;
					var other = use[0].Face == f ? use[1] : use[0];
					// Consistently wound neighbours walk a shared edge in opposite directions, so
					// orientation[f]*dirF + orientation[other]*dirOther must be zero. Example: f
					// has sign 1 and walks 2→5 (+1), and the neighbour also walks 2→5 (+1), so
					// expected is -1 and the neighbour is flipped.
					int expected = -orientation[f] * (edge.A < edge.B ? 1 : -1) * other.Direction;
					if (orientation[other.Face] == 0)
					{
						orientation[other.Face] = expected;
						queue.Enqueue(other.Face);
					}
					else if (orientation[other.Face] != expected)
					{
						// A face reached with two opposite required signs cannot be wound
						// consistently within its patch; both faces are reported.
						orientationFailures.Add(f);
						orientationFailures.Add(other.Face);
					}
				}
			}
			orientedComponents.Add(component.ToArray());
		}
		if (orientationFailures.Count > 0) throw new ClosedTriangleVolumeException("InvalidOrientation", orientationFailures.Select(i => sourceIndices[i]));
		// Same-direction surfaces exposed by the flood fill are aligned relative to each other.  The
		// required outward direction is found geometrically and may invert an entire coincident shell; no
		// input winding convention is assumed or rejected.
		if (contacts > 0)
		{
			OrientContactPatches(geometry.Faces, orientedComponents, orientation, sourceIndices, cancellation);
			// After patch orientation, the signed uses at every contact edge must cancel, as they
			// already do on two-use edges; a leftover sum means the seam cannot close.
			var ambiguous = edges.Values.Where(e => e.Count > 2 && e.Sum(u => orientation[u.Face] * u.Direction) != 0).ToArray();
			if (ambiguous.Length > 0) throw new ClosedTriangleVolumeException("NonManifold", ambiguous.SelectMany(e => e.Select(u => sourceIndices[u.Face])));
			int[] patchOf = new int[faces.Length];
			int[] parent = Enumerable.Range(0, orientedComponents.Count).ToArray();
			int find(int p) { while (parent[p] != p) p = parent[p] = parent[parent[p]]; return p; }
			for (int patch = 0; patch < orientedComponents.Count; patch++) foreach (int face in orientedComponents[patch]) patchOf[face] = patch;
			foreach (var seam in edges.Values.Where(e => e.Count > 2))
			{
				cancellation.ThrowIfCancellationRequested();
				// Patches whose own uses at this seam do not cancel continue through it into other
				// patches and are unioned into one shell. Example: four uses, two cancelling ones
				// from P and one each from Q and R, join only Q and R.
				int[] participants = seam.GroupBy(u => patchOf[u.Face]).Where(g => g.Sum(u => orientation[u.Face] * u.Direction) != 0).Select(g => g.Key).ToArray();
				for (int i = 1; i < participants.Length; i++) parent[find(participants[i])] = find(participants[0]);
			}
			orientedComponents = Enumerable.Range(0, orientedComponents.Count).GroupBy(find).Select(g => g.SelectMany(p => orientedComponents[p]).ToArray()).ToList();
		}
		List<int> zeroVolumeFailures = new();
		foreach (var component in orientedComponents)
		{
			int[] vertices = component.SelectMany(f => new[] { faces[f].Item1, faces[f].Item2, faces[f].Item3 }).Distinct().ToArray();
			var bounded = vertices.Select(i => positions[i]);
			Point3D min = new(bounded.Min(p => p.X), bounded.Min(p => p.Y), bounded.Min(p => p.Z));
			Point3D max = new(bounded.Max(p => p.X), bounded.Max(p => p.Y), bounded.Max(p => p.Z));
			// Placing the pivot at the box centre keeps the coordinates in each tetrahedron term
			// small; for a closed oriented surface the sum does not depend on the pivot.
			Point3D pivot = new(min.X + (max.X - min.X) / 2, min.Y + (max.Y - min.Y) / 2, min.Z + (max.Z - min.Z) / 2);
			double signed = 0, compensation = 0;
			foreach (int i in component)
			{
				cancellation.ThrowIfCancellationRequested();
				var f = faces[i];
				Point3D a = positions[f.Item1], b = positions[f.Item2], c = positions[f.Item3];
				// Each term is the signed volume of the tetrahedron from the pivot to the oriented
				// triangle; compensation carries lost low-order bits into the next term, Kahan
				// style.
				double term = orientation[i] * Dot(Sub(a, pivot), Cross(Sub(b, pivot), Sub(c, pivot))) / 6 - compensation;
				double sum = signed + term;
				compensation = sum - signed - term;
				signed = sum;
				// Adds every triangle's area, half its cross-product length, over all shells
				// regardless of orientation.
				openArea += Length(Cross(Sub(b, a), Sub(c, a))) / 2;
			}
			double span = Length(Sub(max, min));
			// The threshold scales with the cube of the box diagonal: a diagonal of 10 gives
			// 10*10*10*1e-14 = 1e-11. Fewer than four triangles cannot enclose a volume.
			if (component.Length < 4 || Math.Abs(signed) <= span * span * span * 0.00000000000001d) zeroVolumeFailures.AddRange(component.Select(i => sourceIndices[i]));
			components.Add(new Component(component.ToArray(), vertices, min, max, Math.Abs(signed)));
		}
		if (zeroVolumeFailures.Count > 0) throw new ClosedTriangleVolumeException("ZeroVolume", zeroVolumeFailures);
		double total = 0;
		if (components.Count == 1)
		{
			// The only separately-related volumes are nested inside the same closed shell.  They are
			// already included by the signed mesh integral and cannot stand in for another body.
			total = components[0].Volume;
		}
		else
		{
			// Faces with a negative sign are passed with their last two vertices swapped, so each
			// shell's classifier receives one consistent winding.
			var volumes = components.Select(c => new ClosedMeshVolume(positions, c.Faces.Select(i => orientation[i] > 0 ? faces[i] : (faces[i].Item1, faces[i].Item3, faces[i].Item2)), true, contacts > 0, cancellation)).ToArray();
			HashSet<int> contactFailures = new();
			for (int a = 0; a < components.Count; a++)
			{
				int parity = 0;
				Component current = components[a];
				for (int b = 0; b < components.Count; b++)
				{
					cancellation.ThrowIfCancellationRequested();
					if (a == b) continue;
					Component other = components[b];
					// Disjoint bounding boxes mean neither shell can contain the other, so
					// classification is skipped.
					if (current.Max.X < other.Min.X || current.Min.X > other.Max.X || current.Max.Y < other.Min.Y || current.Min.Y > other.Max.Y || current.Max.Z < other.Min.Z || current.Min.Z > other.Max.Z) continue;
					bool? inside = null;
					bool ambiguous = false;
					// Every decisive vertex must agree on inside or outside of shell b; a
					// disagreement or an uncertain result marks the pair ambiguous.
					foreach (int v in current.Vertices)
					{
						cancellation.ThrowIfCancellationRequested();
						var location = volumes[b].Classify(positions[v], cancellation);
						if (allowBoundaryContacts && location == VolumeLocation.Boundary) continue;
						if (location is VolumeLocation.Boundary or VolumeLocation.Uncertain) { ambiguous = true; break; }
						bool isInside = location == VolumeLocation.Inside;
						if (inside.HasValue && inside.Value != isInside) { ambiguous = true; break; }
						inside = isInside;
					}
					if (!inside.HasValue && !ambiguous && allowBoundaryContacts)
					{
						// Nested shells may coincide at a vertex or edge.  A triangle centroid is off both faces,
						// so the invariant containment test is unambiguous where a vertex is not.
						foreach (int faceIndex in current.Faces)
						{
							cancellation.ThrowIfCancellationRequested();
							var face = faces[faceIndex];
							Point3D pa = positions[face.Item1], pb = positions[face.Item2], pc = positions[face.Item3];
							var centroid = new Point3D(pa.X + (pb.X - pa.X) / 3 + (pc.X - pa.X) / 3, pa.Y + (pb.Y - pa.Y) / 3 + (pc.Y - pa.Y) / 3, pa.Z + (pb.Z - pa.Z) / 3 + (pc.Z - pa.Z) / 3);
							var location = volumes[b].Classify(centroid, cancellation);
							if (location == VolumeLocation.Boundary) continue;
							if (location == VolumeLocation.Uncertain) { ambiguous = true; break; }
							bool isInside = location == VolumeLocation.Inside;
							if (inside.HasValue && inside.Value != isInside) { ambiguous = true; break; }
							inside = isInside;
						}
					}
					if (!inside.HasValue || ambiguous)
					{
						contactFailures.UnionWith(current.Faces);
						contactFailures.UnionWith(other.Faces);
					}
					if (inside == true) parity++;
				}
				// Odd parity means the shell lies inside an odd number of others and bounds a
				// cavity. Example: A contains B contains C gives parities 0, 1 and 2, so the total
				// is A − B + C.
				total += (parity % 2 == 0 ? 1 : -1) * current.Volume;
			}
			if (contactFailures.Count > 0) throw new ClosedTriangleVolumeException("AmbiguousShells", contactFailures.Select(i => sourceIndices[i]));
		}
		// A negative total arises when cavity volumes exceed their enclosing shells; all caller
		// indices are reported.
		if (!double.IsFinite(total) || !double.IsFinite(openArea) || total < 0) throw new ClosedTriangleVolumeException("InvalidGeometry", sourceIndices);
		// The orientation count is the number of faces whose stored winding was treated as
		// reversed.
		return new ClosedTriangleVolumeResult(total, openArea, faces.Length, components.Count, orientation.Count(s => s < 0), geometry.Report.Duplicates) { ContactEdges = contacts };
	}
	// Winding alone is not a facing convention.  A patch is outward when its exterior offset is outside
	// the rest of a closed shell.
	private static void OrientContactPatches(ProjectionFace[] faces, List<int[]> patches, int[] orientation, List<int> sourceIndices, CancellationToken cancellation)
	{
		// One classifier built from all cleaned faces serves every patch; patch entries index both
		// faces and orientation.
		var shape = ClosedMeshVolume.FromEvenClosedFaces(faces, cancellation)!;
		foreach (var patch in patches)
		{
			cancellation.ThrowIfCancellationRequested();
			int? vote = null;
			bool conflicted = false;
			// Every normal vote is independently valid, so eight deterministic, spaced samples remain a
			// real per-patch consensus while keeping contact orientation independent of patch area.
			int[] samples = Enumerable.Range(0, Math.Min(8, patch.Length)).Select(k => patch[(int)((long)k * (patch.Length - 1) / Math.Max(1, Math.Min(8, patch.Length) - 1))]).Distinct().ToArray();
			foreach (int index in samples)
			{
				var f = faces[index];
				Point3D ab = Sub(f.B, f.A), ac = Sub(f.C, f.A), normal = Cross(ab, ac);
				double n = Length(normal);
				if (!double.IsFinite(n) || n == 0) throw new ClosedTriangleVolumeException("InvalidGeometry", new[] { sourceIndices[index] });
				double scale = Math.Min(Length(ab), Math.Min(Length(ac), Length(Sub(f.C, f.B))));
				// Example: with a boundary tolerance of 1e-9 and a shortest edge of 1, the probes
				// try offsets 1e-5, 1e-6, 1e-7 and 1e-8, never going below four times the
				// tolerance.
				double baseOffset = Math.Max(shape.BoundaryTolerance * 8, scale * 0.00001);
				int? first = null;
				// The centroid is tried first, then an off-centroid seed.  A sample that no probe resolves
				// is skipped rather than turned into a false ambiguity or false outward vote.
				foreach ((double u, double v) in new[] { (0.3333333333333333, 0.3333333333333333), (0.23, 0.31) })
				{
					var sample = new Point3D(f.A.X + u * ab.X + v * ac.X, f.A.Y + u * ab.Y + v * ac.Y, f.A.Z + u * ab.Z + v * ac.Z);
					for (int attempt = 0; attempt < 4; attempt++)
					{
						cancellation.ThrowIfCancellationRequested();
						double offset = Math.Max(shape.BoundaryTolerance * 4, baseOffset / Math.Pow(10, attempt));
						// The unit normal of the raw A, B, C winding is multiplied by the face's
						// current sign, so it points along the winding the patch has now.
						var offsetVector = new Point3D(normal.X / n * offset * orientation[index], normal.Y / n * offset * orientation[index], normal.Z / n * offset * orientation[index]);
						// Both sides are never outside the watertight shell, and a nested body is never
						// selected as the outward consensus if the other side is ambiguous or outside.
						var outside = shape.Classify(new Point3D(sample.X + offsetVector.X, sample.Y + offsetVector.Y, sample.Z + offsetVector.Z), cancellation);
						var inside = shape.Classify(new Point3D(sample.X - offsetVector.X, sample.Y - offsetVector.Y, sample.Z - offsetVector.Z), cancellation);
						// A vote of +1 confirms that the current signs already face outward, and
						// -1 means the patch is wound inward.
						if (outside == VolumeLocation.Outside && inside == VolumeLocation.Inside) { first = 1; break; }
						if (outside == VolumeLocation.Inside && inside == VolumeLocation.Outside) { first = -1; break; }
					}
					if (first.HasValue) break;
				}
				if (!first.HasValue) continue;
				if (vote.HasValue && vote != first) { conflicted = true; break; }
				vote = first;
			}
			if (!vote.HasValue || conflicted) throw new ClosedTriangleVolumeException("AmbiguousShells", patch.Select(i => sourceIndices[i]));
			// This consensus applies to the whole patch, not only to the sampled triangles.
			if (vote.Value < 0) foreach (int index in patch) orientation[index] = -orientation[index];
		}
	}
	private static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
	private static Point3D Cross(Point3D a, Point3D b) => new(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
	private static double Dot(Point3D a, Point3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
	private static double Length(Point3D p) => Math.Sqrt(Dot(p, p));
	/// <summary>
	/// Faces and Vertices index into faces and positions; Volume is stored unsigned, and the sign
	/// is reapplied from parity.
	/// </summary>
	private sealed record Component(int[] Faces, int[] Vertices, Point3D Min, Point3D Max, double Volume);
}
