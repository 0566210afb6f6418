/*
 * Checks two surface operations against answers that follow from plain geometry. The first builds
 * a roof-base model from four hole contacts at the corners of a 100 m square. The second
 * intersects a flat grid with a closed box. Both meshes come from the Grid and Box helpers of the
 * other test classes.
 */
using GalvaRo.Surfaces;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoModelSurfaceTests
{
    [Fact]
    public void RoofBaseModel_of_four_holes_with_a_flat_10_m_layer_holds_area_times_thickness()
    {
        var corners = new[] { (0.0, 0.0), (100.0, 0.0), (100.0, 100.0), (0.0, 100.0) };
        // Each contact has its first point at z 50 and its second at z 40, so all four holes show
        // the same 10 m thickness.
        var contacts = corners.Select((c, i) => new RoofBaseContact(i, "H" + i, "Coal", new Point3D(c.Item1, c.Item2, 50), new Point3D(c.Item1, c.Item2, 40))).ToList();
        var result = RoofBaseModel.Generate(contacts, [], new RoofBaseOptions(10));
        // 100 m by 100 m gives 10000 m², checked to three decimals.
        Assert.Equal(10000, result.Area, 3);
        // 10000 m² times the 10 m between z 50 and z 40 gives 100000 m³.
        Assert.Equal(100000, result.Volume, 3);
        // Every roof vertex lies at the z 50 of the contacts' first points.
        Assert.All(result.Roof.Vertices, v => Assert.Equal(50, v.Z, 6));
    }

    [Fact]
    public void MeshIntersections_of_a_plane_through_a_box_is_the_box_section_outline()
    {
        // A 10 m square split into 2 × 2 cells, flat at z 5, which cuts the box halfway up.
        var (plane, planeFaces) = GalvaRoMeshTests.Grid(2, (x, y) => 5);
        // The box spans 2 to 8 in x and y and 0 to 10 in z, so its section at z 5 is a 6 m square.
        var box = GalvaRoGeometryTests.Box(2, 2, 0, 8, 8, 10);
        // Box returns free-standing triangles, so their corners are de-duplicated to give the
        // shared vertex list the Source type takes.
        var positions = box.SelectMany(f => new[] { f.A, f.B, f.C }).Distinct().ToList();
        // IndexOf matches by Point3D equality, which finds each corner because every position was
        // taken from these same faces.
        var boxSource = new MeshIntersections.Source(positions.Select(p => new TriVertex { Position = p }).ToArray(),
            box.Select(f => new Triangle { V0 = positions.IndexOf(f.A), V1 = positions.IndexOf(f.B), V2 = positions.IndexOf(f.C) }).ToArray());
        var result = MeshIntersections.Calculate(new MeshIntersections.Source(plane, planeFaces), boxSource);
        Assert.NotEmpty(result.Lines);
        Assert.All(result.Lines, s => Assert.Equal(5, s.StartPoint.Z, 9));
        // Only the horizontal length is summed, because every segment lies at z 5.
        double length = result.Lines.Sum(s => Math.Sqrt(Math.Pow(s.EndPoint.X - s.StartPoint.X, 2) + Math.Pow(s.EndPoint.Y - s.StartPoint.Y, 2)));
        // The outline of the 6 m square section is 4 × 6 = 24 m long.
        Assert.Equal(24, length, 6);
    }
}
