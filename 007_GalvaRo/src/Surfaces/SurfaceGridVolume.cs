/*
 * Computes the volume between an upper and a lower triangulated surface by cutting their shared XY
 * extent into a grid of cells. Each surface becomes a HeightIndex of planar faces held in a
 * bounding-box tree, which Calculate queries per cell. The cell rectangle is clipped to each upper
 * face, then to each lower face, then to where the gap exceeds minimumHeight. Areas, volume and
 * surface areas are summed with compensation. When meshSide is set, the kept pieces are
 * triangulated into a shared, deduplicated vertex list.
 */
using System.Diagnostics;

using GarmeRen;

using GalvaRo.Lines;

namespace GalvaRo.Surfaces;

public static class SurfaceGridVolume
{
	/// <summary>
	/// Compensated (Kahan) sum: correction keeps the low-order bits lost by the last addition, and
	/// the next Add subtracts them, so millions of small cell terms do not drift.
	/// </summary>
	private struct Sum
	{
		public double Value, correction;
		public void Add(double value)
		{
			var adjusted = value - correction;
			var sum = Value + adjusted;

			correction = (sum - Value) - adjusted;
			Value = sum;
		}
	}

	/// <summary>
	/// A triangle stored as the plane z = A.Z + SlopeX·(x−A.X) + SlopeY·(y−A.Y), with its XY
	/// bounding box and doubled signed projected area Det.
	/// </summary>
	private sealed class Face
	{
		public Point3D A, B, C;
		public double MinX, MinY, MaxX, MaxY, Det, SlopeX, SlopeY;
		public double Height(Point3D p) => A.Z + SlopeX * (p.X - A.X) + SlopeY * (p.Y - A.Y);
		/// <summary>
		/// Ratio of true to projected area for this plane; a face rising 1 in x and flat in y gives
		/// √2 ≈ 1.414.
		/// </summary>
		public double AreaScale => Math.Sqrt(1 + SlopeX * SlopeX + SlopeY * SlopeY);
		/// <summary>
		/// Treats two faces as one plane when both slopes agree within 1e-12 and their heights at
		/// origin agree within 1e-9.
		/// </summary>
		public bool SamePlane(Face other, Point3D origin) =>
			Math.Abs(SlopeX - other.SlopeX) < 1e-12 && Math.Abs(SlopeY - other.SlopeY) < 1e-12
			&& Math.Abs(Height(origin) - other.Height(origin)) < 1e-9;
	}

	/// <summary>
	/// Leaf nodes hold Faces; inner nodes have both Left and Right set by Build and an empty Faces
	/// array.
	/// </summary>
	private sealed class Node
	{
		public double MinX, MinY, MaxX, MaxY;
		public Face[] Faces = [];
		public Node? Left, Right;
	}

	private sealed class HeightIndex
	{
		public readonly Node Root;

		public HeightIndex(IReadOnlyList<ProjectionFace> input, CancellationToken token)
		{
			var faces = SurfaceGeometryCleanup.Faces(input, token).Faces;
			if (faces.Length == 0) throw new ArgumentException("EmptySource");

			var list = new List<Face>();
			foreach (var face in faces)
			{
				token.ThrowIfCancellationRequested();
				var a = face.A;
				var b = face.B;
				var c = face.C;
				// Twice the signed XY area of the triangle; near zero means the face projects to a
				// line and has no single height per point.
				var det = (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X);
				if (Math.Abs(det) <= 1e-16) throw new ArgumentException("VerticalFaces");

				// Slopes solve the two edge equations by Cramer's rule with det as the divisor.
				list.Add(new Face
				{
					A = a,
					B = b,
					C = c,
					Det = det,
					SlopeX = ((b.Z - a.Z) * (c.Y - a.Y) - (c.Z - a.Z) * (b.Y - a.Y)) / det,
					SlopeY = ((b.X - a.X) * (c.Z - a.Z) - (c.X - a.X) * (b.Z - a.Z)) / det,
					MinX = Math.Min(a.X, Math.Min(b.X, c.X)),
					MinY = Math.Min(a.Y, Math.Min(b.Y, c.Y)),
					MaxX = Math.Max(a.X, Math.Max(b.X, c.X)),
					MaxY = Math.Max(a.Y, Math.Max(b.Y, c.Y))
				});
			}
			Root = Build([.. list], token);
		}

		/// <summary>
		/// Collects faces whose bounding boxes overlap the rectangle. Nodes that only touch the
		/// rectangle are still visited, but faces that only touch an edge are dropped by the strict
		/// tests.
		/// </summary>
		public List<Face> Query(double x0, double y0, double x1, double y1)
		{
			var result = new List<Face>();
			void Visit(Node node)
			{
				if (node.MaxX < x0 || node.MinX > x1 || node.MaxY < y0 || node.MinY > y1) return;
				if (node.Left != null)
				{
					Visit(node.Left);
					Visit(node.Right!);
					return;
				}
				foreach (var face in node.Faces)
					if (face.MaxX > x0 && face.MinX < x1 && face.MaxY > y0 && face.MinY < y1) result.Add(face);
			}
			Visit(Root);
			return result;
		}

		/// <summary>
		/// Splits faces at the median of box centres (min+max, so no halving) along the wider axis
		/// until a node holds at most 16 faces. Array.Sort reorders the caller's array in place.
		/// Above 16 faces middle is at least 8, so both halves are non-empty and Min/Max never see
		/// an empty array.
		/// </summary>
		static Node Build(Face[] faces, CancellationToken token)
		{
			token.ThrowIfCancellationRequested();
			var node = new Node
			{
				MinX = faces.Min(f => f.MinX),
				MinY = faces.Min(f => f.MinY),
				MaxX = faces.Max(f => f.MaxX),
				MaxY = faces.Max(f => f.MaxY)
			};
			if (faces.Length <= 16)
			{
				node.Faces = faces;
				return node;
			}
			var byXFirst = node.MaxX - node.MinX >= node.MaxY - node.MinY;
			Array.Sort(faces, (a, b) =>
			{
				var aa = byXFirst ? a.MinX + a.MaxX : a.MinY + a.MaxY;
				var bb = byXFirst ? b.MinX + b.MaxX : b.MinY + b.MaxY;
				return aa.CompareTo(bb);
			});
			var middle = faces.Length / 2;
			node.Left = Build(faces[..middle], token);
			node.Right = Build(faces[middle..], token);
			return node;
		}
	}

	/// <summary>
	/// Cells run row by row over the intersection of both surfaces' bounds. Empty input,
	/// projected-vertical faces, bad grid sizes, non-finite totals or more than 2,000,000 mesh
	/// triangles throw ArgumentException.
	/// </summary>
	public static SurfaceVolumeResult Calculate(IReadOnlyList<ProjectionFace> upper, IReadOnlyList<ProjectionFace> lower,
		double sizeX, double sizeY, CancellationToken cancellation = default, IProgress<SurfaceVolumeProgress>? progress = null,
		double minimumHeight = 0, SurfaceVolumeMeshSide meshSide = SurfaceVolumeMeshSide.None)
	{
		cancellation.ThrowIfCancellationRequested();
		if (!double.IsFinite(sizeX) || !double.IsFinite(sizeY) || sizeX <= 0 || sizeY <= 0) throw new ArgumentException("InvalidGrid");
		if (!double.IsFinite(minimumHeight) || minimumHeight < 0) throw new ArgumentException("InvalidTolerance");
		if (!Enum.IsDefined(meshSide)) throw new ArgumentException("InvalidGeometry");

		var upperIndex = new HeightIndex(upper, cancellation);
		var lowerIndex = new HeightIndex(lower, cancellation);
		var x0 = Math.Max(upperIndex.Root.MinX, lowerIndex.Root.MinX);
		var y0 = Math.Max(upperIndex.Root.MinY, lowerIndex.Root.MinY);
		var x1 = Math.Min(upperIndex.Root.MaxX, lowerIndex.Root.MaxX);
		var y1 = Math.Min(upperIndex.Root.MaxY, lowerIndex.Root.MaxY);
		var result = new SurfaceVolumeResult();
		// Disjoint or merely touching extents return a result with zero cells and zero totals.
		if (x1 <= x0 || y1 <= y0) return result;

		// Last column is trimmed to x1 later: width 10 with sizeX 3 gives 4 columns, the last 1
		// wide.
		var columns = Math.Ceiling((x1 - x0) / sizeX);
		var rows = Math.Ceiling((y1 - y0) / sizeY);
		// Rejects counts that overflow long or exceed 2^53−1 (where the double-to-long cast stops
		// being exact) and steps too small to move x0 or y0 in floating point.
		if (!double.IsFinite(columns * rows) || columns * rows >= long.MaxValue || columns > (1L << 53) - 1 || rows > (1L << 53) - 1 ||
			x0 + sizeX <= x0 || y0 + sizeY <= y0) throw new ArgumentException("GridTooFine");
		var columnCount = (long)columns;
		var rowCount = (long)rows;
		result.TotalCells = checked(columnCount * rowCount);

		Sum volume = default, area = default, overlap = default, upperArea = default, lowerArea = default;
		var vertexIds = new Dictionary<Point3D, int>();
		var timer = Stopwatch.StartNew();
		long processed = 0;

		// Fan-triangulates a convex polygon onto face's plane, skipping slivers. Vertices get
		// their Z from the face and are shared through vertexIds by exact Point3D equality.
		void AddTriangles(List<Point3D> polygon, Face face)
		{
			Point3D evaluate(Point3D p)
			{
				p.Z = face.Height(p);
				if (!double.IsFinite(p.Z)) throw new ArgumentException("InvalidGeometry");
				return p;
			}

			int vertex(Point3D p)
			{
				p = evaluate(p);
				if (!vertexIds.TryGetValue(p, out var index))
				{
					index = result.Vertices.Count;
					vertexIds.Add(p, index);
					result.Vertices.Add(p);
				}

				return index;
			}

			for (var i = 1; i < polygon.Count - 1; i++)
			{
				cancellation.ThrowIfCancellationRequested();
				if (Math.Abs(Cross(polygon[0], polygon[i], polygon[i + 1])) <= 1e-16) continue;
				if (result.Triangles.Count >= 2_000_000) throw new ArgumentException("MeshTooDense");
				result.Triangles.Add(new Triangle
				{
					V0 = vertex(polygon[0]),
					V1 = vertex(polygon[i]),
					V2 = vertex(polygon[i + 1]),
					GroupIndex = -1
				});
			}
		}

		for (long row = 0; row < rowCount; row++)
		{
			var cy0 = y0 + row * sizeY;
			var cy1 = Math.Min(y1, y0 + (row + 1) * sizeY);
			for (long column = 0; column < columnCount; column++)
			{
				cancellation.ThrowIfCancellationRequested();
				var cx0 = x0 + column * sizeX;
				var cx1 = Math.Min(x1, x0 + (column + 1) * sizeX);
				var rectangle = new List<Point3D>(4)
				{
					new(cx0, cy0, 0),
					new(cx1, cy0, 0),
					new(cx1, cy1, 0),
					new(cx0, cy1, 0)
				};
				var upperFaces = upperIndex.Query(cx0, cy0, cx1, cy1);
				var lowerFaces = lowerIndex.Query(cx0, cy0, cx1, cy1);
				var rowResult = new List<(Face Face, List<Point3D> Polygon)>();
				double cellPositive = 0, cellNoData = 0;
				foreach (var upperFace in upperFaces)
				{
					cancellation.ThrowIfCancellationRequested();
					var upperClip = ClipFace(rectangle, upperFace);
					if (Area(upperClip) <= 1e-16) continue;
					foreach (var lowerFace in lowerFaces)
					{
						cancellation.ThrowIfCancellationRequested();
						// Skips face pairs whose boxes are apart, before any clipping.
						if (upperFace.MaxX < lowerFace.MinX || lowerFace.MaxX < upperFace.MinX || upperFace.MaxY < lowerFace.MinY || lowerFace.MaxY < upperFace.MinY) continue;
						var clip = ClipFace(upperClip, lowerFace);
						var noDataArea = Area(clip);
						if (noDataArea <= 1e-16) continue;
						cellNoData += noDataArea;
						// Strict clip keeps only points where the gap is strictly above
						// minimumHeight, so zero-thickness contact adds no area.
						var clipped = Clip(clip, p => upperFace.Height(p) - lowerFace.Height(p) - minimumHeight, true);
						var dataArea = Area(clipped);
						if (dataArea <= 1e-16) continue;
						cellPositive += dataArea;
						// Positive area lifted onto each sloped face gives that surface's true
						// area over the positive region.
						upperArea.Add(dataArea * upperFace.AreaScale);
						lowerArea.Add(dataArea * lowerFace.AreaScale);
						// The gap is linear over the convex piece, so area times mean vertex gap
						// is exact: a triangle of area 2 with gaps 1, 2, 3 adds 4. The gap here is
						// not reduced by minimumHeight.
						for (var i = 1; i < clipped.Count - 1; i++)
						{
							var a = clipped[0];
							var b = clipped[i];
							var c = clipped[i + 1];
							var triangle = Math.Abs(Cross(a, b, c)) / 2;
							volume.Add(triangle * (upperFace.Height(a) - lowerFace.Height(a) + (upperFace.Height(b) - lowerFace.Height(b)) + (upperFace.Height(c) - lowerFace.Height(c))) / 3);
						}
						if (meshSide != SurfaceVolumeMeshSide.None) rowResult.Add((meshSide == SurfaceVolumeMeshSide.Upper ? upperFace : lowerFace, clipped));
					}
				}
				area.Add(cellPositive);
				overlap.Add(cellNoData);
				// A cell with positive area counts as positive, else one with overlap as
				// non-positive, else as having no data.
				if (cellPositive > 0) result.PositiveCells++;
				else if (cellNoData > 0) result.NonPositiveCells++;
				else result.NoDataCells++;
				if (rowResult.Count > 0)
				{
					var cellArea = (cx1 - cx0) * (cy1 - cy0);
					var firstFace = rowResult[0].Face;
					// When the positive area fills the cell within 1e-10 relative and all pieces
					// share one plane, the whole rectangle becomes two triangles instead of many
					// fragments.
					if (Math.Abs(cellPositive - cellArea) <= 1e-10 * (cx1 - cx0) * (cy1 - cy0) && rowResult.All(p => firstFace.SamePlane(p.Face, rectangle[0])))
						AddTriangles(rectangle, firstFace);
					else foreach (var item in rowResult) AddTriangles(item.Polygon, item.Face);
				}
				processed++;
				// Progress is throttled to about every 100 ms, plus once on the final cell.
				if (timer.ElapsedMilliseconds >= 100 || processed == result.TotalCells)
				{
					progress?.Report(new SurfaceVolumeProgress(processed, result.TotalCells));
					timer.Restart();
				}
			}
		}
		cancellation.ThrowIfCancellationRequested();
		result.Volume = volume.Value;
		result.PositiveArea = area.Value;
		result.OverlapArea = overlap.Value;
		result.UpperSurfaceArea = upperArea.Value;
		result.LowerSurfaceArea = lowerArea.Value;
		if (!double.IsFinite(result.Volume) || !double.IsFinite(result.OverlapArea) || !double.IsFinite(result.UpperSurfaceArea) || !double.IsFinite(result.LowerSurfaceArea))
			throw new ArgumentException("InvalidGeometry");
		return result;
	}

	static double Cross(Point3D a, Point3D b, Point3D c) => (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X);
	/// <summary>
	/// Fan sum from vertex 0 with absolute values; correct here because clipping a rectangle by
	/// half-planes keeps every polygon convex.
	/// </summary>
	static double Area(List<Point3D> polygon)
	{
		double area = 0;
		for (var i = 1; i < polygon.Count - 1; i++) area += Math.Abs(Cross(polygon[0], polygon[i], polygon[i + 1])) / 2;
		return area;
	}
	static List<Point3D> ClipFace(List<Point3D> polygon, Face face)
	{
		Point3D[] vertices = [face.A, face.B, face.C];
		// Multiplying by the sign of Det makes the interior non-negative for both windings.
		var sign = Math.Sign(face.Det);
		for (var i = 0; i < 3 && polygon.Count > 0; i++)
		{
			var a = vertices[i];
			var b = vertices[(i + 1) % 3];
			polygon = Clip(polygon, p => sign * Cross(a, b, p));
		}
		return polygon;
	}
	/// <summary>
	/// Sutherland–Hodgman clip against the half-plane where distance is non-negative, or positive
	/// when strict; consecutive duplicates are dropped. New crossing points get Z 0, which is
	/// filled in later from a face.
	/// </summary>
	static List<Point3D> Clip(List<Point3D> polygon, Func<Point3D, double> distance, bool strict = false)
	{
		var result = new List<Point3D>();
		if (polygon.Count == 0) return result;
		void Add(Point3D p)
		{
			if (result.Count == 0 || !result[^1].Equals(p)) result.Add(p);
		}
		var previous = polygon[^1];
		var previousValue = distance(previous);
		var previousInside = strict ? previousValue > 0 : previousValue >= 0;
		foreach (var current in polygon)
		{
			var currentValue = distance(current);
			var currentInside = strict ? currentValue > 0 : currentValue >= 0;
			if (previousInside != currentInside)
			{
				// Linear crossing point: previous value 2, current −1 gives ratio 2/3 of the way
				// to current; the clamp keeps it on the edge.
				var ratio = Math.Clamp(previousValue / (previousValue - currentValue), 0, 1);
				Add(new Point3D(previous.X + (current.X - previous.X) * ratio, previous.Y + (current.Y - previous.Y) * ratio, 0));
			}
			if (currentInside) Add(current);
			previous = current;
			previousValue = currentValue;
			previousInside = currentInside;
		}
		// Drops a closing vertex that repeats the first, so the ring stays open-ended like the
		// input.
		if (result.Count > 1 && result[0].Equals(result[^1])) result.RemoveAt(result.Count - 1);
		return result;
	}
}
