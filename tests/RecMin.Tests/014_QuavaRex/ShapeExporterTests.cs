/*
 * Exports the sample project as shapefiles into a new folder and reads selected files back with
 * ShapeImporter. The tests check geometry, group names, colours and attribute fields, and match
 * the report against the manifest. A second test covers refusals: a destination folder that
 * already exists, a non-shapefile format and an unreadable .shp.
 */
using System.Text.Json;
using GarmeRen;
using QuavaRex.Gis;

namespace RecMin.Tests;

public class ShapeExporterTests : IDisposable
{
    readonly string _folder = Path.Combine(Path.GetTempPath(), "quavarex-shp-" + Guid.NewGuid().ToString("N"));

    public ShapeExporterTests() => Directory.CreateDirectory(_folder);
    public void Dispose() => Directory.Delete(_folder, true);

    [Fact]
    public async Task ExportedShapefilesImportWithTheirGeometryAndFields()
    {
        using var project = QuavaRexSampleProject.Make();
        var destination = Path.Combine(_folder, "out");

        var report = await ShapeExporter.ExportAsync(project, destination);

        Assert.Equal(destination, report.Directory);
        // No directory other than the destination is left in the temporary folder.
        Assert.Empty(Directory.GetDirectories(_folder).Where(d => d != destination));
        using (var manifest = JsonDocument.Parse(File.ReadAllText(Path.Combine(destination, "manifest.json"))))
            Assert.Equal(report.Shapefiles, manifest.RootElement.GetProperty("Files").GetArrayLength());

        using (var points = ShapeImporter.Read(Path.Combine(destination, "PTS_1_puntos.shp")))
        {
            var group = Assert.Single(points.Puntos.Groups);
            Assert.Equal("Samples", group.Name);
            Assert.Equal(System.Drawing.Color.Blue.ToArgb(), group.ColorArgb);
            var read = points.Puntos.GetPointsOfGroup(0).ToList();
            // A labelled point is written twice: the point, and its text as a point with TEXTO.
            Assert.Equal(new[] { (10d, 10d, 101d, ""), (10d, 10d, 101d, "S1"), (20d, 20d, 102d, "") }, read.Select(p => (p.Position.X, p.Position.Y, p.Position.Z, p.Text)));
            Assert.Equal(new double?[] { 2 }, read[1].Values);   // ID, the numeric field
            using var fields = JsonDocument.Parse(read[1].Text2);
            Assert.Equal("PTS", fields.RootElement.GetProperty("TIPO").GetString());
            // COLOR holds Color.Blue as an RGB hex string without its alpha byte.
            Assert.Equal("#0000FF", fields.RootElement.GetProperty("COLOR").GetString());
        }
        // Each tuple is start x, y, z then end x, y, z, in the order the outline's segments were
        // added.
        using (var lines = ShapeImporter.Read(Path.Combine(destination, "LIN_1_lineas.shp")))
            Assert.Equal(new[] { (0d, 0d, 100d, 100d, 0d, 100d), (100d, 0d, 100d, 100d, 100d, 100d), (100d, 100d, 100d, 0d, 100d, 100d), (0d, 100d, 100d, 0d, 0d, 100d) },
                lines.Lineas.GetSegmentsOfGroup(0).Select(s => (s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z, s.EndPoint.X, s.EndPoint.Y, s.EndPoint.Z)));
        // Faces are polygons: a triangle's outline comes back as three surface edges.
        using (var faces = ShapeImporter.Read(Path.Combine(destination, "T3_1_caras.shp")))
        {
            Assert.Equal("Surface", Assert.Single(faces.Superficies.Groups).Name);
            // Two triangles with three edges each give 6 segments; (100, 100, 86) is corner d of
            // the second triangle.
            Assert.Equal(6, faces.Superficies.GetSegmentsOfGroup(0).Count());
            Assert.Contains(faces.Superficies.GetSegmentsOfGroup(0), e => e.StartPoint.Equals(new Point3D(100, 100, 86)));
        }
    }

    [Fact]
    public void AnExistingFolderAndOtherFormatsAreRefused()
    {
        using var project = QuavaRexSampleProject.Make();
        var destination = Directory.CreateDirectory(Path.Combine(_folder, "taken")).FullName;

        // An existing destination is refused and left empty, so nothing is written into it.
        Assert.Equal("SHP_EXISTS", Assert.Throws<IOException>(() => ShapeExporter.Export(project, destination)).Message);
        Assert.Empty(Directory.GetFileSystemEntries(destination));

        var dxf = Path.Combine(_folder, "lines.dxf");
        QuavaRex.Dxf.DxfExporter.Export(project, dxf);
        // A file that is not a shapefile fails with SHP_FORMAT, while a .shp file whose content
        // cannot be opened fails with SHP_OPEN.
        Assert.Equal("SHP_FORMAT", Assert.Throws<InvalidDataException>(() => ShapeImporter.Read(dxf)).Message);
        var text = Path.Combine(_folder, "notes.shp");
        File.WriteAllText(text, "not a shapefile");
        Assert.Equal("SHP_OPEN", Assert.Throws<IOException>(() => ShapeImporter.Read(text)).Message);
    }
}
