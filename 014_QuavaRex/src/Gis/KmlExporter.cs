/*
 * Writes the chosen groups of a QuavaRex project to a KML file, or to a KMZ zip holding one
 * doc.kml entry, with every coordinate transformed from the source EPSG system to EPSG:4326
 * longitude/latitude. Export checks the path and the reference systems, keeps only refs whose type
 * Supports accepts and whose group exists and is not deleted, and passes that set to
 * ProjectGeometryExport.Write. That call drives KmlWriter through Start, BeginGroup and the
 * Point/Text/Line/Face callbacks, then Finish. Output goes to a temporary file, which replaces the
 * target only after it is closed and no cancellation was requested.
 */
using OSGeo.OGR;
using OSGeo.OSR;
using QuavaRex.Dxf;
using MelviLor;
using GarmeRen;
using System.Globalization;
using System.IO.Compression;
using System.Text;
using System.Xml;

namespace QuavaRex.Gis;

/// <summary>
/// Features counts placemarks written, Invalid counts primitives dropped for bad coordinates, and
/// SkippedGroups counts distinct selection refs that were rejected before writing.
/// </summary>
public sealed record KmlExportReport(long Features, long Invalid, int SkippedGroups);

public static class KmlExporter
{
    public static bool Supports(TipoEntidad type) =>
        type is TipoEntidad.Linea or TipoEntidad.Triangulo or TipoEntidad.Superficie or
            TipoEntidad.Nota or TipoEntidad.Punto or TipoEntidad.Imagen;

    /// <summary>
    /// Builds a SpatialReference with traditional GIS axis order, so X is easing or longitude and Y
    /// is northing or latitude, matching KML's lon,lat order; a non-positive code or a non-zero OGR
    /// import result throws, and the catch disposes the half-built reference before rethrowing.
    /// </summary>
    static SpatialReference Reference(int epsg)
    {
        var r = new SpatialReference("");
        try
        {
            if (epsg <= 0 || r.ImportFromEPSG(epsg) != 0) throw new ArgumentException("KML_CRS");
            r.SetAxisMappingStrategy(AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER);
            return r;
        }
        catch { r.Dispose(); throw; }
    }

    /// <summary>Export a QuavaRex selection to Google Earth KML/KMZ.</summary>
    public static KmlExportReport Export(ProyectoGeom project,
        IEnumerable<EntityRef> selection, string path, int sourceEpsg,
        bool useElevation = false, CancellationToken cancellation = default)
    {
        ArgumentNullException.ThrowIfNull(project);
        // Duplicate refs collapse here, so a repeated ref is neither exported twice nor counted
        // twice in SkippedGroups.
        var refs = selection.Distinct().ToArray();
        path = Path.GetFullPath(path);
        string extension = Path.GetExtension(path);
        if (!extension.Equals(".kml", StringComparison.OrdinalIgnoreCase) &&
            !extension.Equals(".kmz", StringComparison.OrdinalIgnoreCase))
            throw new ArgumentException("KML_EXTENSION");
        // The temporary file sits beside the target, so the final File.Move stays in one
        // directory; the finally block removes it whenever the move did not happen.
        string temporary = Path.Combine(Path.GetDirectoryName(path)!,
            ".quavarex-kml-" + Guid.NewGuid().ToString("N"));
        try
        {
            cancellation.ThrowIfCancellationRequested();
            using (var source = Reference(sourceEpsg))
            {
                // Only projected or geographic systems are accepted as the source; other kinds of
                // EPSG definition throw before any file is created.
                if (source.IsProjected() == 0 && source.IsGeographic() == 0)
                    throw new ArgumentException("KML_CRS");
                using (var target = Reference(4326))
                using (var transform = new CoordinateTransformation(source, target))
                {
                    KmlExportReport report;
                    // The writers are disposed in reverse order before File.Move, which flushes
                    // the XML, closes the zip entry and writes the archive's directory; the
                    // archive uses leaveOpen so the FileStream is closed by its own using.
                    using (var stream = new FileStream(temporary, FileMode.CreateNew,
                        FileAccess.Write))
                    using (var archive = extension.Equals(".kmz", StringComparison.OrdinalIgnoreCase)
                        ? new ZipArchive(stream, ZipArchiveMode.Create, leaveOpen: true) : null)
                    using (var document = archive?.CreateEntry("doc.kml",
                        CompressionLevel.Optimal).Open())
                    using (var xml = XmlWriter.Create(document ?? stream,
                        new XmlWriterSettings { Encoding = new UTF8Encoding(false),
                            CloseOutput = false }))
                    {
                        // Holding SyncGeom keeps the group lookups and the geometry write
                        // consistent with each other while another thread might change the
                        // project.
                        lock (project.SyncGeom)
                        {
                            if (project.IsDisposed) throw new ObjectDisposedException(nameof(project));
                            var exported = new HashSet<IEntityGroup>();
                            var skipped = 0;
                            foreach (var item in refs)
                            {
                                cancellation.ThrowIfCancellationRequested();
                                var group = project.GetGroup(item.Tipo, item.GroupIndex);
                                if (!Supports(item.Tipo) || group is null || group.Deleted) skipped++;
                                else exported.Add(group);
                            }
                            var writer = new KmlWriter(xml, transform, useElevation, cancellation);
                            writer.Start(project.Nombre ?? "QuavaRex");
                            ProjectGeometryExport.Write(project, writer, cancellation, exported);
                            writer.Finish();
                            // An export that produced no placemark throws, so the finally block
                            // deletes the temporary file and an existing target stays untouched.
                            if (writer.Features == 0) throw new InvalidOperationException("KML_EMPTY");
                            report = new KmlExportReport(writer.Features, writer.Invalid, skipped);
                        }
                    }
                    // A late cancellation is checked after the file is closed but before the move,
                    // so it cannot replace the target.
                    cancellation.ThrowIfCancellationRequested();
                    File.Move(temporary, path, overwrite: true);
                    return report;
                }
            }
        }
        finally { if (File.Exists(temporary)) File.Delete(temporary); }
    }
}

/// <summary>
/// Streams KML 2.2 elements through the XmlWriter as callbacks arrive, one Placemark per primitive
/// and one Folder per group; Start must come first and Finish last.
/// </summary>
sealed class KmlWriter(XmlWriter xml, CoordinateTransformation transform,
    bool elevation, CancellationToken cancellation) : IProjectGeometryWriter
{
    const string Ns = "http://www.opengis.net/kml/2.2";
    /// <summary>
    /// True while a Folder element is open; BeginGroup closes the previous one and Finish closes
    /// the last, so folders never nest.
    /// </summary>
    bool folder;
    public int Color { get; set; }
    public long Features { get; private set; }
    public long Invalid { get; private set; }
    void Begin(string name) => xml.WriteStartElement(name, Ns);
    void Value(string name, string value) => xml.WriteElementString(name, Ns, Clean(value));
    /// <summary>
    /// Drops characters that XML cannot hold, so names from the project cannot make XmlWriter
    /// throw.
    /// </summary>
    static string Clean(string value) =>
        new(value.Where(XmlConvert.IsXmlChar).ToArray());

    public void Start(string name)
    {
        xml.WriteStartDocument();
        Begin("kml"); Begin("Document"); Value("name", name);
    }

    public void BeginGroup(IEntityGroup group, string type, int index)
    {
        cancellation.ThrowIfCancellationRequested();
        if (folder) xml.WriteEndElement();
        Begin("Folder"); Value("name", group.Name ?? type); folder = true;
        Value("visibility", "1");
    }

    public void Finish()
    {
        if (folder) xml.WriteEndElement();
        xml.WriteEndElement(); xml.WriteEndElement(); xml.WriteEndDocument();
    }

    /// <summary>
    /// Returns null for the whole primitive, counting one Invalid, if any point is non-finite,
    /// fails to transform, or lands outside ±180 longitude or ±90 latitude; only X and Y are
    /// transformed and Z is copied through.
    /// </summary>
    string[]? Coordinates(params Point3D[] points)
    {
        cancellation.ThrowIfCancellationRequested();
        var values = new string[points.Length];
        var output = new double[4];
        for (int i = 0; i < points.Length; i++)
        {
            var p = points[i];
            if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z) ||
                transform.TransformPointWithErrorCode(output, p.X, p.Y, 0, 0) != 0 ||
                !double.IsFinite(output[0]) || !double.IsFinite(output[1]) ||
                Math.Abs(output[0]) > 180 || Math.Abs(output[1]) > 90)
            { Invalid++; return null; }
            // Formats as longitude,latitude,altitude with round-trip precision and a dot decimal
            // point; without elevation the altitude is always 0.
            values[i] = string.Create(CultureInfo.InvariantCulture,
                $"{output[0]:G17},{output[1]:G17},{(elevation ? p.Z : 0):G17}");
        }
        return values;
    }

    /// <summary>
    /// Leaves the Placemark element open; each caller writes its geometry, then closes the geometry
    /// and the Placemark.
    /// </summary>
    void Placemark(string? text = null)
    {
        Begin("Placemark");
        if (!string.IsNullOrEmpty(text)) Value("name", text);
        Begin("Style");
        uint c = (uint)Color;
        // Reorders Color, read as 0xAARRGGBB, into KML's aabbggrr: 0xFF102030 becomes "ff302010".
        var rgba = $"{c >> 24:x2}{c & 0xffu:x2}{(c >> 8) & 0xffu:x2}{(c >> 16) & 0xffu:x2}";
        foreach (var name in new[] { "IconStyle", "LabelStyle", "LineStyle", "PolyStyle" })
        { Begin(name); Value("color", rgba); if (name == "LineStyle") Value("width", "2"); xml.WriteEndElement(); }
        xml.WriteEndElement();
    }

    void Altitude() => Value("altitudeMode", elevation ? "absolute" : "clampToGround");

    public void Point(Point3D p) => Text(p, "");

    public void Text(Point3D p, string text, double height = 1)
    {
        var coordinates = Coordinates(p);
        if (coordinates is null) return;
        Placemark(text); Begin("Point"); Altitude();
        Value("coordinates", coordinates[0]);
        xml.WriteEndElement(); xml.WriteEndElement(); Features++;
    }

    public void Line(Point3D a, Point3D b)
    {
        var values = Coordinates(a, b);
        if (values is null) return;
        Placemark(); Begin("LineString");
        // Clamped lines are tessellated so they drape over terrain; with absolute altitudes they
        // are drawn straight.
        Value("tessellate", elevation ? "0" : "1");
        Altitude(); Value("coordinates", string.Join(" ", values));
        xml.WriteEndElement(); xml.WriteEndElement(); Features++;
    }

    public void Face(Point3D a, Point3D b, Point3D c, Point3D d)
    {
        // A fourth corner equal to the third marks a triangle; the ring is closed by repeating the
        // first point, as LinearRing requires.
        var values = d.Equals(c) ? Coordinates(a, b, c, a) : Coordinates(a, b, c, d, a);
        if (values is null) return;
        Placemark(); Begin("Polygon"); Altitude();
        Begin("outerBoundaryIs"); Begin("LinearRing");
        Value("coordinates", string.Join(" ", values));
        // Closes LinearRing, outerBoundaryIs, Polygon and Placemark, in that order.
        xml.WriteEndElement(); xml.WriteEndElement(); xml.WriteEndElement(); xml.WriteEndElement();
        Features++;
    }
}
