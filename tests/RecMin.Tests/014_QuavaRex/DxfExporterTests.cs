/*
 * Exports the shared sample project to DXF and reads the file back with the GDAL OGR reader. It
 * counts entities by layer and kind, then checks text labels in the raw file text. A second test
 * shows that a project whose only group is hidden fails with DXF_EMPTY and leaves an existing file
 * untouched. Each test instance gets its own temporary folder, created in the constructor and
 * deleted recursively on Dispose.
 */
using GarmeRen;
using MelviLor;
using OSGeo.OGR;
using QuavaRex.Dxf;

namespace RecMin.Tests;

public class DxfExporterTests : IDisposable
{
    readonly string _folder = Path.Combine(Path.GetTempPath(), "quavarex-dxf-" + Guid.NewGuid().ToString("N"));

    public DxfExporterTests() => Directory.CreateDirectory(_folder);
    public void Dispose() => Directory.Delete(_folder, true);

    [Fact]
    public async Task ExportWritesEachVisibleGroupOnItsLayer()
    {
        using var project = QuavaRexSampleProject.Make();
        var path = Path.Combine(_folder, "pit.dxf");

        var report = await DxfExporter.ExportAsync(project, path);

        // Read back with the OGR DXF reader: entity kind per layer.
        using var source = Ogr.Open(path, 0)!;
        var layer = source.GetLayerByIndex(0)!;
        var found = new List<(string Layer, string Entity, Geometry Geometry)>();
        for (var f = layer.GetNextFeature(); f != null; f = layer.GetNextFeature())
            found.Add((f.GetFieldAsString(0), f.GetFieldAsString(1), f.GetGeometryRef()!));
        int Count(string name, string entity) => found.Count(e => e.Layer == name && e.Entity == entity);
        Assert.Equal(4, Count("LIN_1_Pit outline", "LINE"));
        Assert.Equal(2, Count("LIN_1_Pit outline", "3DFACE"));   // the closed outline's solid fill
        Assert.Equal(1, Count("SUP_1_Topo", "LINE"));
        Assert.Equal(2, Count("PTS_1_Samples", "POINT"));
        Assert.Equal(2, Count("T3_1_Surface", "3DFACE"));
        Assert.Equal(6, Count("BLK_1_Blocks", "3DFACE"));
        Assert.Equal(1, Count("SON_1_Holes", "LINE"));
        Assert.Equal(48, Count("SON_1_Holes", "3DFACE"));        // lithology tube: 16 sides, 2 caps each
        var axis = found.Single(e => e.Layer == "SON_1_Holes" && e.Entity == "LINE").Geometry;
        // The hole axis runs from the collar at (30, 30, 100) down to the last path point at z 60.
        Assert.Equal((30d, 30d, 100d, 60d), (axis.GetX(0), axis.GetY(0), axis.GetZ(0), axis.GetZ(1)));
        var text = File.ReadAllText(path);
        // In DXF, group code 1 precedes an entity's text, so each label must appear on the line
        // after a lone "1".
        foreach (var label in new[] { "crest", "S1", "DH-001", "Ramp" }) Assert.Contains("\r\n1\r\n" + label + "\r\n", text);
        // Splitting on the MTEXT marker and subtracting one counts its occurrences, here four.
        Assert.Equal(4, text.Split(new[] { "\r\nMTEXT\r\n" }, StringSplitOptions.None).Length - 1);
        // The report counts four more entities than the features OGR returned.
        Assert.Equal(found.Count + 4, report.Entities);
        Assert.Equal(0, report.Count);
    }

    [Fact]
    public void HiddenGroupsStayOutAndAnEmptyExportLeavesTheFileAlone()
    {
        using var project = new ProyectoGeom();
        int g = project.Puntos.AddGroup("hidden");
        project.Puntos.AddPointToGroup(g, new PointEntity { Position = new Point3D(1, 2, 3) });
        project.Puntos.Groups[g].Visible = false;
        var path = Path.Combine(_folder, "old.dxf");
        File.WriteAllText(path, "old");

        // The only group is invisible, so there is nothing to write.
        var error = Assert.Throws<InvalidOperationException>(() => DxfExporter.Export(project, path));

        Assert.Equal("DXF_EMPTY", error.Message);
        // The old content survives and no other file is left in the folder, so the failure occurs
        // before anything is written.
        Assert.Equal("old", File.ReadAllText(path));
        Assert.Single(Directory.GetFiles(_folder));
    }
}
