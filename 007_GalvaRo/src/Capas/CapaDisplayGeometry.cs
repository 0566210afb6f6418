/*
 * Turns a capa group into display triangles with normals for each corner, and picks a color for
 * each face. Build takes each unit's eight faces from CapaGeometry.Faces. In exterior-only mode it
 * drops side walls shared between units, and with smoothing it also blends normals across
 * neighbouring tops and bottoms. Otherwise it shrinks each unit toward its centroid by the
 * draw-size percentage and gives every corner the flat facet normal. ColorArgb takes a face from
 * Build and finds its unit through UnitIndex.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GarmeRen;

namespace GalvaRo.Capas;

public static class CapaDisplayGeometry
{
	public static IReadOnlyList<CapaDisplayFace> Build(CapaGroup group)
	{
		(CapaEntity Unit, int Index, IReadOnlyList<CapaFace> Faces)[] units = group.Units.Select((unit, index) => (unit, index, CapaGeometry.Faces(group, unit))).ToArray();// top, bottom, three sides per unit.
		// Each key holds the unit's Active flag and the edge's vertex ids in ascending order. An
		// edge shared by two units with the same activity counts 2, and a border edge counts 1.
		// Units that differ in Active never hide each other's walls.
		Dictionary<(bool Active, int A, int B), int> visiblePairs = new();
		Point3D[] topNormals = new Point3D[group.Vertices.Count];// weighted sum
		Point3D[] bottomNormals = new Point3D[group.Vertices.Count];
		bool smooth = group.ExteriorOnly && group.SmoothSurfaces;
		if (group.ExteriorOnly)
		{
			foreach ((CapaEntity Unit, int _, IReadOnlyList<CapaFace> Faces) in units)
			{
				int[] ids = Ids(Unit);
				for (int i = 0; i < 3; i++)
				{
					(int a, int b) = Edge(ids[i], ids[(i + 1) % 3]);
					var key = (Unit.Active, a, b);
					visiblePairs[key] = visiblePairs.GetValueOrDefault(key) + 1;
				}
				if (smooth)
				{
					Accumulate(group, Faces[0], Unit, false, topNormals);
					Accumulate(group, Faces[1], Unit, true, bottomNormals);
				}
			}
		}
		// A non-finite percentage draws at full size. Finite values are clamped to 1..100, so 50
		// gives scale 0.5 and 250 gives 1.
		double targetSize = double.IsFinite(group.DrawSizePercent) ? Math.Clamp(group.DrawSizePercent, 1, 100) : 100;
		// Exterior-only mode always draws at scale 1. This keeps smoothed corners equal to the
		// vertex points that Vertex looks up.
		double scale = group.ExteriorOnly ? 1 : targetSize / 100;
		List<CapaDisplayFace> result = new(units.Length * 8);
		foreach ((CapaEntity Unit, int Index, IReadOnlyList<CapaFace> Faces) entry in units)
		{
			int[] ids = Ids(entry.Unit);
			Point3D[] points = ids.Select(i => group.Vertices[i].Center).ToArray();
			Point3D center = new(points.Average(p => p.X), points.Average(p => p.Y), points.Average(p => p.Z));
			for (int i = 0; i < entry.Faces.Count; i++)
			{
				bool side = i >= 2;
				if (side && group.ExteriorOnly)
				{
					// Side faces come in pairs after top and bottom. Faces 2-3, 4-5 and 6-7 give k
					// = 0, 1 and 2, which are the edges V0-V1, V1-V2 and V2-V0 in the order
					// CapaGeometry.Faces adds them.
					int k = (i - 2) / 2;
					(int a, int b) = Edge(ids[k], ids[(k + 1) % 3]);
					if (visiblePairs[(entry.Unit.Active, a, b)] != 1) continue;// internal
				}
				CapaFace face = entry.Faces[i], local = scale == 1 ? face : new CapaFace(Scale(face.A), Scale(face.B), Scale(face.C));// scale each corner about the centroid
				Point3D facet = Normalize(Cross(Sub(local.B, local.A), Sub(local.C, local.A)));// recompute over the transformed face
				Point3D[]? normals = i == 0 ? topNormals : bottomNormals;
				result.Add(new CapaDisplayFace(local, entry.Index, side, Normal(face.A), Normal(face.B), Normal(face.C)));
				// Only tops and bottoms are smoothed. A vertex whose summed normal has zero length
				// falls back to the facet normal.
				Point3D Normal(Point3D position) => smooth && !side ? Normalize(normals[Vertex(group, entry.Unit, position, i == 1)], facet) : facet;// center-moving scale leaves directions unchanged
				Point3D Scale(Point3D p) => new(center.X + (p.X - center.X) * scale, center.Y + (p.Y - center.Y) * scale, center.Z + (p.Z - center.Z) * scale);
			}
		}
		return result;
	}
	public static int ColorArgb(CapaGroup group, CapaDisplayFace face)
	{
		// A fixed side color wins for side faces. Otherwise an empty legend name uses the group
		// color, and a named legend uses the unit's own color.
		int argb = face.IsSide && group.UseFixedSideColor ? group.SideColorArgb
			: string.IsNullOrEmpty(group.ColorLegendName) ? group.ColorArgb : group.Units[face.UnitIndex].ColorArgb;
		return UnitActivityAppearance.Apply(argb, group.Units[face.UnitIndex].Active);
	}
	static int[] Ids(CapaEntity unit) => [unit.V0, unit.V1, unit.V2];
	static (int, int) Edge(int a, int b) => a < b ? (a, b) : (b, a);
	static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
	static Point3D Cross(Point3D a, Point3D b) => new(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
	static double Length(Point3D p) => Math.Sqrt(p.X * p.X + p.Y * p.Y + p.Z * p.Z);
	static Point3D Normalize(Point3D p, Point3D fallback = default)
	{
		double length = Length(p);
		return length > 0 ? new(p.X / length, p.Y / length, p.Z / length) : fallback;
	}
	// Angle-weighted vertex normals (Thürmer-Wüthrich 1998).
	static void Accumulate(CapaGroup group, CapaFace face, CapaEntity unit, bool lower, Point3D[] normals)
	{
		Corner(face.A, face.B, face.C);
		Corner(face.B, face.C, face.A);
		Corner(face.C, face.A, face.B);
		void Corner(Point3D a, Point3D b, Point3D c)
		{
			Point3D ab = Sub(b, a), ac = Sub(c, a), newell = Cross(ab, ac);
			double length = Length(newell);
			// A corner with zero area adds nothing.
			if (length <= 0) return;
			// Atan2 of the cross length and the dot product gives the corner angle in 0..π. That
			// angle weights the unit facet normal added to the vertex.
			double angle = Math.Atan2(length, ab.X * ac.X + ab.Y * ac.Y + ab.Z * ac.Z);
			int point = Vertex(group, unit, a, lower);
			Point3D n = normals[point];
			normals[point] = new(n.X + newell.X / length * angle, n.Y + newell.Y / length * angle, n.Z + newell.Z / length * angle);
		}
	}
	static int Vertex(CapaGroup group, CapaEntity unit, Point3D p, bool lower)
	{
		// Maps a face corner back to a vertex id by comparing it with the Upper or Lower point of
		// the unit's three vertices. The first match wins.
		foreach (int id in Ids(unit))
			if (p.Equals(lower ? group.Vertices[id].Lower : group.Vertices[id].Upper)) return id;
		throw new InvalidOperationException("Capa face does not reference its unit vertices.");
	}
}
