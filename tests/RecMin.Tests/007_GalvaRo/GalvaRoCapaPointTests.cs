/*
 * Tests for layer units read from a DataTable and their prism volumes, for removing duplicates
 * from lines, points and meshes, and for reading point tables from CSV and GSLIB files. The Table
 * helper builds two triangular units that share an edge, so vertex sharing and subsetting can be
 * checked. The file-based tests write temporary files and always delete them in finally.
 */
using System.Data;
using GalvaRo.Capas;
using GalvaRo.Cleanup;
using GalvaRo.Points;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoCapaTests
{
    /// <summary>
    /// The columns are the unit fields, then three vertex groups numbered 1 to 3. Each group has an
    /// id (NPSIDA), a position, a normal and its own P_R.
    /// </summary>
    static DataTable Table()
    {
        var table = new DataTable();
        foreach (var name in new[] { "IDPP", "P_R", "AREA", "DENSIDAD", "CU" }) table.Columns.Add(name, typeof(double));
        for (int i = 1; i <= 3; i++)
        {
            table.Columns.Add($"NPSIDA{i}", typeof(string));
            foreach (var name in new[] { "X", "Y", "Z", "NX", "NY", "NZ", "P_R" }) table.Columns.Add(name + i, typeof(double));
        }
        // Adds one unit row. The unit has P_R 2, area 50 and density 2.5, and its CU equals its
        // id. All vertices are at z 100 with an upward normal.
        void Unit(int id, params (string Id, double X, double Y)[] v)
        {
            var row = table.NewRow();
            row["IDPP"] = id; row["P_R"] = 2; row["AREA"] = 50; row["DENSIDAD"] = 2.5; row["CU"] = id;
            for (int i = 0; i < 3; i++)
            {
                int n = i + 1;
                row[$"NPSIDA{n}"] = v[i].Id; row[$"X{n}"] = v[i].X; row[$"Y{n}"] = v[i].Y; row[$"Z{n}"] = 100;
                row[$"NX{n}"] = 0; row[$"NY{n}"] = 0; row[$"NZ{n}"] = 1; row[$"P_R{n}"] = 2;
            }
            table.Rows.Add(row);
        }
        // The two units share vertices b and c, so the table refers to four distinct vertices six
        // times.
        Unit(1, ("a", 0, 0), ("b", 10, 0), ("c", 0, 10));
        Unit(2, ("b", 10, 0), ("d", 10, 10), ("c", 0, 10));
        return table;
    }

    [Fact]
    public void CapaTable_is_read_into_shared_vertices_and_each_unit_is_a_prism_of_its_thickness()
    {
        var group = CapaTableReader.Read(Table(), "Calc", 7, CapaVariant.Geological);
        // The shared b and c are stored once, which gives 4 vertices rather than 6.
        Assert.Equal(4, group.Vertices.Count);
        Assert.Equal(2, group.Units.Count);
        var unit = group.Units[0];
        // The prism has top and bottom triangles plus three sides of two triangles each: 2 + 6 =
        // 8.
        Assert.Equal(8, CapaGeometry.Faces(group, unit).Count);
        // A 50 m² triangle, 2 m thick.
        Assert.Equal(100, CapaGeometry.Volume(group, unit), 6);
        // Weight is volume times density: 100 × 2.5 = 250.
        Assert.Equal(250, CapaGeometry.Weight(group, unit), 6);
        // Only unit 2 is kept. Vertex a is no longer used and is dropped, which leaves b, c and d.
        CapaSubset.Retain(group, u => u.IdPP == 2);
        Assert.Single(group.Units);
        Assert.Equal(3, group.Vertices.Count);
    }
}

public class GalvaRoCleanupTests
{
    [Fact]
    public void GeometryCleanup_removes_duplicate_and_zero_length_line_segments()
    {
        var a = new Point3D(0, 0, 0); var b = new Point3D(5, 0, 0); var c = new Point3D(5, 5, 0);
        LineSegment S(Point3D p, Point3D q) => new() { StartPoint = p, EndPoint = q };
        // The input is a–b, a zero-length b–b, and b–c twice. The zero-length segment and the
        // repeated b–c are removed, leaving 2.
        var result = GeometryCleanup.CleanLines([S(a, b), S(b, b), S(b, c), S(b, c)], false, new CleanupOptions(0.001));
        Assert.Equal(2, result.Lines.Length);
        Assert.True(result.Changed);
    }

    [Fact]
    public void GeometryCleanup_merges_duplicate_points()
    {
        // Points 1 and 2 have the same position and are merged into one, so 3 points become 2.
        var points = new[] { new PointEntity { Position = new Point3D(1, 1, 1), Number = 1 }, new PointEntity { Position = new Point3D(1, 1, 1), Number = 2 }, new PointEntity { Position = new Point3D(2, 2, 2), Number = 3 } };
        var result = GeometryCleanup.CleanPoints(points, new CleanupOptions(0.001, MergePointConflicts: true));
        Assert.Equal(2, result.Points.Length);
    }

    [Fact]
    public void GeometryCleanup_of_a_closed_box_mesh_reports_its_volume()
    {
        var faces = GalvaRoGeometryTests.Box(0, 0, 0, 2, 3, 4);
        var positions = faces.SelectMany(f => new[] { f.A, f.B, f.C }).Distinct().ToList();
        // Faces are turned into Triangle records that hold indices into the shared position list.
        var triangles = faces.Select(f => new Triangle { V0 = positions.IndexOf(f.A), V1 = positions.IndexOf(f.B), V2 = positions.IndexOf(f.C) }).ToList();
        var result = GeometryCleanup.CleanMesh(positions.Select(p => new TriVertex { Position = p }).ToList(), triangles, new CleanupOptions(0.001));
        // A clean closed box keeps all 12 triangles, and its volume is 2·3·4 = 24.
        Assert.Equal(12, result.Triangles.Length);
        Assert.Equal(24, result.Volume!.Value, 6);
    }
}

public class GalvaRoPointTableTests
{
    [Fact]
    public void PointTable_reads_csv_and_gslib_with_their_value_columns()
    {
        string csv = Path.GetTempFileName(), gslib = Path.GetTempFileName();
        try
        {
            // The CSV is split on semicolons. Row 5 is complete, row 6 has an empty au, and row 7
            // has a non-numeric x, so it is counted as an invalid coordinate and skipped. The text
            // column rock is ignored, which leaves au as the only value field.
            File.WriteAllText(csv, "id;x;y;z;au;rock\n5;1;2;3;0.5;ox\n6;4;5;6;;sul\n7;x;5;6;1;sul\n");
            var table = PointTableReader.Csv(csv);
            Assert.Equal(2, table.Points.Count);
            Assert.Equal(1, table.InvalidCoordinates);
            Assert.Equal(1, table.IgnoredTextFields);
            Assert.Equal("au", Assert.Single(table.Fields).Name);
            Assert.Equal(5, table.Points[0].Number);
            Assert.Equal(new Point3D(4, 5, 6), table.Points[1].Position);
            // The GSLIB file is a title line, a column count of 4, one name per line, then rows
            // separated by spaces.
            File.WriteAllText(gslib, "title\n4\nX\nY\nZ\nCu\n1 2 3 0.7\n4 5 6 1.1\n");
            var g = PointTableReader.Gslib(gslib);
            Assert.Equal(2, g.Points.Count);
            Assert.Equal(1.1, g.Points[1].Values[0]);
        }
        finally { File.Delete(csv); File.Delete(gslib); }
    }

    [Fact]
    public void PointTable_reads_csv_numbers_with_a_thousands_comma()
    {
        string csv = Path.GetTempFileName();
        try
        {
            // Because semicolons separate the fields, a comma inside a number is read as a
            // thousands separator: 1,000.5 becomes 1000.5.
            File.WriteAllText(csv, "x;y;z;tonnes\n1,000.5;2;3;12,345.5\n");
            var table = PointTableReader.Csv(csv);
            Assert.Equal(new Point3D(1000.5, 2, 3), Assert.Single(table.Points).Position);
            Assert.Equal(12345.5, table.Points[0].Values[0]);
        }
        finally { File.Delete(csv); }
    }
}
