/*
 * Exports selected groups to KML or KMZ, projecting UTM coordinates given as an EPSG code into
 * longitude and latitude. UtmProject builds a point group, a road line group and an empty block
 * group at a known UTM position. The tests read the result back as XML, either directly or from
 * the doc.kml entry of a KMZ zip. They check folder names, coordinates, colours, feature counts
 * and the refusal cases.
 */
using System.IO.Compression;
using System.Xml.Linq;
using GarmeRen;
using MelviLor;
using QuavaRex.Gis;

namespace RecMin.Tests;

public class KmlExporterTests : IDisposable
{
    static readonly XNamespace Kml = "http://www.opengis.net/kml/2.2";
    readonly string _folder = Path.Combine(Path.GetTempPath(), "quavarex-kml-" + Guid.NewGuid().ToString("N"));

    public KmlExporterTests() => Directory.CreateDirectory(_folder);
    public void Dispose() => Directory.Delete(_folder, true);

    // UTM zone 30 north: easting 500000 lies on the central meridian, 6 * 30 - 183 = -3 degrees; the
    // northing of latitude 42 degrees is k0 (0.9996) times the WGS 84 meridian arc to 42 degrees,
    // 4651636.87 m, that is 4649776.22 m.
    static ProyectoGeom UtmProject()
    {
        var project = new ProyectoGeom { Nombre = "UTM" };
        int g = project.Puntos.AddGroup("Collars");
        project.Puntos.Groups[g].UseGroupColor = true;
        // ARGB 0xFF102030 is written as KML's aabbggrr form, ff302010, as the first test expects.
        project.Puntos.Groups[g].ColorArgb = unchecked((int)0xFF102030);
        project.Puntos.AddPointToGroup(g, new PointEntity { Position = new Point3D(500000, 4649776.22482, 1200), Text = "C1", HasText = true });
        int l = project.Lineas.AddGroup("Road");
        project.Lineas.AddSegmentToGroup(l, new LineSegment { StartPoint = new Point3D(500000, 4649776.22482, 1200), EndPoint = new Point3D(501000, 4649776.22482, 1210) });
        // The block group has no members, so selecting it counts as a skipped group and never
        // yields a feature.
        project.Bloques.AddGroup("Model");
        return project;
    }

    [Fact]
    public void KmlPlacesAUtmPointAtItsLongitudeAndLatitude()
    {
        using var project = UtmProject();
        var path = Path.Combine(_folder, "site.kml");
        // Entities are selected by kind and group index, not by name.
        var selection = new[] { new EntityRef { Tipo = TipoEntidad.Punto, GroupIndex = 0 }, new EntityRef { Tipo = TipoEntidad.Bloque, GroupIndex = 0 } };

        // EPSG 32630 is WGS 84 / UTM zone 30N, and useElevation keeps the z of 1200 in the output
        // coordinates.
        var report = KmlExporter.Export(project, selection, path, 32630, useElevation: true);

        // The empty block group accounts for the single skipped group, and no feature is counted
        // invalid.
        Assert.Equal((2L, 0L, 1), (report.Features, report.Invalid, report.SkippedGroups));
        var folder = Assert.Single(XDocument.Load(path).Descendants(Kml + "Folder"));
        Assert.Equal("Collars", folder.Element(Kml + "name")!.Value);
        var marks = folder.Elements(Kml + "Placemark").ToList();
        // KML coordinates are longitude,latitude,altitude, parsed with the invariant culture so
        // the dot is the decimal separator.
        var point = marks.Single(m => m.Element(Kml + "name")?.Value == "C1").Descendants(Kml + "coordinates").Single().Value.Split(',').Select(v => double.Parse(v, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
        Assert.Equal(-3, point[0], 6);
        Assert.Equal(42, point[1], 6);
        Assert.Equal(1200, point[2]);
        Assert.Equal("ff302010", marks[0].Descendants(Kml + "color").First().Value);
    }

    [Fact]
    public void ASelectedSurfaceIsWrittenAsItsSegments()
    {
        using var project = UtmProject();
        int s = project.Superficies.AddGroup("Pit floor");
        project.Superficies.AddSegmentToGroup(s, new SurfaceSegment { StartPoint = new Point3D(500000, 4649776.22482, 1150), EndPoint = new Point3D(500500, 4649776.22482, 1150) });
        var path = Path.Combine(_folder, "floor.kml");

        // The surface group is the only selection, and its one segment becomes the one feature.
        var report = KmlExporter.Export(project, new[] { new EntityRef { Tipo = TipoEntidad.Superficie, GroupIndex = s } }, path, 32630);

        Assert.Equal((1L, 0), (report.Features, report.SkippedGroups));
        var folder = Assert.Single(XDocument.Load(path).Descendants(Kml + "Folder"));
        Assert.Equal("Pit floor", folder.Element(Kml + "name")!.Value);
        Assert.Single(folder.Descendants(Kml + "LineString"));
    }

    [Fact]
    public void KmzHoldsTheDocumentAndAnEmptySelectionIsRefused()
    {
        using var project = UtmProject();
        var path = Path.Combine(_folder, "site.kmz");

        // A .kmz path produces a zip archive whose KML document is the doc.kml entry.
        KmlExporter.Export(project, new[] { new EntityRef { Tipo = TipoEntidad.Linea, GroupIndex = 0 } }, path, 32630);

        using (var zip = ZipFile.OpenRead(path))
        using (var stream = zip.GetEntry("doc.kml")!.Open())
        {
            // Coordinate tuples are separated by spaces, so the road's two endpoints give two
            // entries.
            var coordinates = XDocument.Load(stream).Descendants(Kml + "LineString").Single().Element(Kml + "coordinates")!.Value.Split(' ');
            Assert.Equal(2, coordinates.Length);
            Assert.EndsWith(",0", coordinates[1]);          // clamped to the ground without elevation
        }
        var empty = Path.Combine(_folder, "none.kml");
        // An empty group is refused with KML_EMPTY, and an unknown EPSG code with KML_CRS.
        Assert.Equal("KML_EMPTY", Assert.Throws<InvalidOperationException>(() =>
            KmlExporter.Export(project, new[] { new EntityRef { Tipo = TipoEntidad.Bloque, GroupIndex = 0 } }, empty, 32630)).Message);
        Assert.Equal("KML_CRS", Assert.Throws<ArgumentException>(() =>
            KmlExporter.Export(project, new[] { new EntityRef { Tipo = TipoEntidad.Linea, GroupIndex = 0 } }, empty, 999999)).Message);
        // Neither refused call creates its target, so only site.kmz remains in the folder.
        Assert.False(File.Exists(empty));
        Assert.Single(Directory.GetFiles(_folder));
    }
}
