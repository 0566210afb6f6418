/*
 * Builds a closed triangulated prism for a unit between the Upper and Lower points of its three
 * vertices, and derives the unit's volume and weight. Faces lists top, bottom, then two triangles
 * per edge. If the signed volume comes out negative, it flips every winding so that Volume is
 * positive.
 */
using System.Collections.Generic;
using System.Linq;
using GarmeRen;

namespace GalvaRo.Capas;

public readonly record struct CapaFace(Point3D A, Point3D B, Point3D C);
public static class CapaGeometry
{
	public static IReadOnlyList<CapaFace> Faces(CapaGroup group, CapaEntity unit)
	{
		CapaVertex p = group.Vertices[unit.V0], q = group.Vertices[unit.V1], r = group.Vertices[unit.V2];
		List<CapaFace> faces = new(8)
		{
			new(p.Upper, q.Upper, r.Upper), new(p.Lower, r.Lower, q.Lower)
		};
		AddSide(p, q); AddSide(q, r); AddSide(r, p);
		if (SignedVolume(faces) < 0) return faces.Select(f => new CapaFace(f.A, f.C, f.B)).ToArray();
		return faces;
		void AddSide(CapaVertex a, CapaVertex b)
		{
			// Ordering by Id gives the same diagonal whichever direction an edge is walked. The
			// diagonal runs from the Lower point of the smaller-Id vertex to the Upper point of
			// the other.
			if (string.CompareOrdinal(a.Id, b.Id) < 0)
			{
				faces.Add(new(a.Upper, a.Lower, b.Upper));
				faces.Add(new(a.Lower, b.Lower, b.Upper));
			}
			else
			{
				faces.Add(new(a.Upper, a.Lower, b.Lower));
				faces.Add(new(a.Upper, b.Lower, b.Upper));
			}
		}
	}
	public static double Volume(CapaGroup group, CapaEntity unit) => SignedVolume(Faces(group, unit));
	public static double Weight(CapaGroup group, CapaEntity unit) => Volume(group, unit) * unit.Density;
	static double SignedVolume(IReadOnlyList<CapaFace> faces)
	{
		Point3D o = faces[0].A;
		double area = 0;
		foreach (CapaFace f in faces)
		{
			Point3D a = Sub(f.A, o), b = Sub(f.B, o), c = Sub(f.C, o);
			// Each triangle adds the triple product of its corners measured from o. For a closed
			// surface, this sum divided by 6 is the enclosed volume.
			area += a.X * (b.Y * c.Z - b.Z * c.Y) + a.Y * (b.Z * c.X - b.X * c.Z) + a.Z * (b.X * c.Y - b.Y * c.X);
		}
		return area / 6;
	}
	static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
}
