/*
 * Tests the GarmeRen exporters and codecs. The block CSV exporter writes a data file and a
 * _metadatos file, and the SUP and T3 writers emit RecMin text blocks. The writers refuse
 * non-finite coordinates and unknown group indices. The Sondeo and entity-node snapshot codecs
 * must read back what they write. Each test writes into its own temp folder, deleted in Dispose.
 */
using System.Xml;
using GarmeRen;

namespace RecMin.Tests;

public class GarmeRenExportTests : IDisposable
{
    readonly string _folder = Path.Combine(Path.GetTempPath(), "garmeren-" + Guid.NewGuid().ToString("N"));

    public GarmeRenExportTests() => Directory.CreateDirectory(_folder);
    public void Dispose() => Directory.Delete(_folder, true);

    [Fact]
    public void BlockCsvExporterWritesDataAndMetadata()
    {
        var manager = new BlockManager();
        int g = manager.AddGroup("model", new Point3D(100, 200, 300));
        manager.Groups[g].Fields.Add(new BlockFieldDef { Name = "ley", Index = 0, DataType = BlockFieldType.Double, Unit = "%" });
        // Values has two entries but only one field is defined, so the second column is named
        // field_2 after its position and typed String. "a,b" is quoted because it contains the
        // separator.
        manager.AddBlockToGroup(g, new BlockEntity { Idx = 1, Idy = 2, Idz = 3, Center = new Point3D(1.5, 2.5, 3.5), SizeX = 1, SizeY = 1, SizeZ = 1, Values = new object?[] { 0.25, "a,b" } });
        // A null value writes empty cells, so the row ends in two commas for ley and field_2.
        manager.AddBlockToGroup(g, new BlockEntity { Idx = 2, Idy = 2, Idz = 3, Center = new Point3D(2.5, 2.5, 3.5), SizeX = 1, SizeY = 1, SizeZ = 1, Values = new object?[] { null } });
        var path = Path.Combine(_folder, "model.csv");
        // An existing file at the path is overwritten.
        File.WriteAllText(path, "old");

        var result = BlockCsvExporter.Export(manager, g, path);

        Assert.Equal(2, result.BlockCount);
        Assert.Equal(new[] { "id,id_x,id_y,id_z,pos_x,pos_y,pos_z,ley,field_2", "1,1,2,3,1.5,2.5,3.5,0.25,\"a,b\"", "2,2,2,3,2.5,2.5,3.5,," },
                     File.ReadAllLines(path));
        var metadata = File.ReadAllLines(Path.Combine(_folder, "model_metadatos.csv"));
        // Row 1 of the metadata holds the group origin 100, 200, 300 followed by the block size 1,
        // 1, 1.
        Assert.Equal("100,200,300,1,1,1", metadata[1]);
        // Each field row carries its name, type, unit, an empty column, a sample value and its
        // name again.
        Assert.Contains("ley,Double,%,,0.25,ley", metadata);
        Assert.Contains("field_2,String,,,\"a,b\",field_2", metadata);
        // Exactly two files: the data CSV and its metadata.
        Assert.Equal(2, Directory.GetFiles(_folder).Length);
    }

    [Fact]
    public void BlockCsvExporterRejectsADeletedGroup()
    {
        var manager = new BlockManager();
        manager.Groups.Add(new BlockGroup { Deleted = true });
        // A group marked Deleted is refused and nothing is written to the folder.
        Assert.Throws<ArgumentException>(() => BlockCsvExporter.Export(manager, 0, Path.Combine(_folder, "x.csv")));
        Assert.Empty(Directory.GetFiles(_folder));
    }

    [Fact]
    public void SurfaceRecMinWriterWritesSupBlocks()
    {
        var manager = new SurfaceManager();
        int g = manager.AddGroup("pit \"A\"");
        // Colour 0xFF112233 is written as R + G·256 + B·65536 = 0x11 + 0x22·256 + 0x33·65536 =
        // 3351057.
        manager.Groups[g].ColorArgb = unchecked((int)0xFF112233);
        manager.AddSegmentToGroup(g, new SurfaceSegment { StartPoint = new Point3D(1, 2, 3), EndPoint = new Point3D(4.5, 5, 6) });
        var path = Path.Combine(_folder, "s.sup");

        SurfaceRecMinWriter.Write(manager, new[] { g }, path);

        // Double quotes inside the group name are doubled in the CSV output.
        Assert.Equal(new[] { "\"RecMin\",\"SUP\",2,4,1,6", "3351057,1,0,0", "\"pit \"\"A\"\"\",0,0,1", "1,2,3,4.5,5,6" }, File.ReadAllLines(path));
    }

    [Fact]
    public void T3RecMinWriterWritesTriangleBlocks()
    {
        var manager = new TriangleManager();
        int g = manager.AddGroup("mesh");
        int a = manager.AddVertex(new Point3D(0, 0, 0)), b = manager.AddVertex(new Point3D(1, 0, 0)), c = manager.AddVertex(new Point3D(0, 1, 0.5));
        manager.AddTriangleToGroup(g, a, b, c, unchecked((int)0xFF0000FF));
        manager.AddTriangleToGroup(g, a, c, b, unchecked((int)0xFF0000FF), 0, "rock.png");
        // A hidden group is written with #FALSE# in its group line.
        manager.Groups[g].Visible = false;
        var path = Path.Combine(_folder, "t.t3");

        T3RecMinWriter.Write(manager, new[] { g }, path);

        // Vertices are written in first, third, second order, so triangle a,b,c comes out as
        // (0,0,0),(0,1,0.5),(1,0,0). Colour 0xFF0000FF becomes 255·65536 = 16711680, and the last
        // field is -1 without a texture or the quoted file name with one.
        Assert.Equal(new[]
        {
            "\"RecMin\",\"T3\",2,4,2,12", "1,32768,0,0", "\"mesh\",0,0,#FALSE#",
            "0,0,0,0,1,0.5,1,0,0,16711680,16711680,-1",
            "0,0,0,1,0,0,0,1,0.5,16711680,16711680,\"rock.png\"",
        }, File.ReadAllLines(path));
    }

    [Fact]
    public void WritersRejectNonFiniteCoordinates()
    {
        var manager = new SurfaceManager();
        int g = manager.AddGroup("g");
        // The NaN start point must be refused.
        manager.AddSegmentToGroup(g, new SurfaceSegment { StartPoint = new Point3D(double.NaN, 0, 0) });
        Assert.Throws<ArgumentException>(() => SurfaceRecMinWriter.Write(manager, new[] { g }, Path.Combine(_folder, "s.sup")));
        // Group index 3 does not exist in the manager and is refused as well.
        Assert.Throws<ArgumentException>(() => SurfaceRecMinWriter.Write(manager, new[] { 3 }, Path.Combine(_folder, "s.sup")));
    }

    [Fact]
    public void SondeoSnapshotRoundTripsTypedAssayValues()
    {
        var hole = new Sondeo { Id = "S1", X0 = 10, Desviaciones = { new SondeoDesviacion { Distancia = 0, Azimut = 45, Inclinacion = -60 } } };
        var date = new DateTime(2024, 5, 6, 7, 8, 9, DateTimeKind.Utc);
        // These values cover double, int, DateTime, DBNull and string, so the codec must keep each
        // runtime type.
        hole.Assays.Add(new SondeoIntervaloMulti { Valores = { new() { Value = 1.5 }, new() { Value = 7 }, new() { Value = date }, new() { Value = DBNull.Value }, new() { Value = "x" } } });
        var group = new SondeoGroup { Name = "campaign", ZoneSelection = SondeoZoneSelection.Selected };
        group.SelectedZones.Add("ore");

        var text = SondeoSnapshotCodec.Write(group, new[] { hole });
        var read = SondeoSnapshotCodec.Read(text);

        Assert.Equal("campaign", read.Group.Name);
        Assert.Equal(SondeoZoneSelection.Selected, read.Group.ZoneSelection);
        Assert.Equal(new[] { "ore" }, read.Group.SelectedZones);
        Assert.Equal(("S1", 10.0, -60.0), (read.Holes[0].Id, read.Holes[0].X0, read.Holes[0].Desviaciones[0].Inclinacion));
        // Object equality compares boxed types, so 7 must come back as an int and not as the
        // double 7.0.
        Assert.Equal(new object[] { 1.5, 7, date, DBNull.Value, "x" }, read.Holes[0].Assays.Single().Valores.Select(v => v.Value));
    }

    [Fact]
    public void EntityNodeSnapshotRoundTripsGroupsAndItems()
    {
        var group = new LineGroup { Name = "road", Closed = true, ColorArgb = 123 };
        var items = new[] { new LineSegment { StartPoint = new Point3D(1, 2, 3), EndPoint = new Point3D(4, 5, 6), Text = "t" } };

        // The string form written by Write must be readable again by Read.
        var read = EntityNodeSnapshotCodec.Read<LineGroup, LineSegment>(EntityNodeSnapshotCodec.Write(group, items));

        Assert.Equal(("road", true, 123), (read.Group.Name, read.Group.Closed, read.Group.ColorArgb));
        Assert.Equal((4.0, "t"), (read.Items.Single().EndPoint.X, read.Items.Single().Text));

        var xml = new StringWriter();
        // A fragment writer accepts the codec's elements without a single document root.
        using (var writer = XmlWriter.Create(xml, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment }))
            EntityNodeSnapshotCodec.WriteXml(writer, group, items, "Items", CancellationToken.None);
        // Read also accepts the XML that WriteXml writes under the "Items" element name.
        var fromXml = EntityNodeSnapshotCodec.Read<LineGroup, LineSegment>(xml.ToString());
        Assert.Equal((4.0, "t"), (fromXml.Items.Single().EndPoint.X, fromXml.Items.Single().Text));
    }
}
