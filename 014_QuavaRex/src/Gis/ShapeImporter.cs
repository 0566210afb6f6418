/*
 * Imports an ESRI Shapefile through OGR into a new ProyectoGeom in two passes. The first pass
 * walks every feature of every layer and flattens nested geometries recursively. It sorts points,
 * line segments, polygon outline edges and triangle faces into buckets keyed by node name, bucket
 * kind and ARGB color, where the name and color come from the NODO and COLOR attributes. The
 * second pass turns each bucket into one group of the matching project collection and registers a
 * draw item for it. If anything throws once the project exists, including cancellation, the
 * project is disposed, and a file yielding no draw items is rejected.
 */
using OSGeo.OGR;
using MelviLor;
using GarmeRen;
using System.Buffers;
using System.Globalization;
using System.Text.Json;

namespace QuavaRex.Gis;

public static class ShapeImporter
{
    /// <summary>
    /// Holds the geometry of one (name, kind, color) key until the second pass. Only the list
    /// matching Kind is filled, and Fields is the numeric field list of the layer whose feature
    /// created the bucket.
    /// </summary>
    private sealed class Bucket(string name, int color, string kind, string[] fields)
    {
        public string Name = name;
        public string Kind = kind;
        public int Color = color;
        public string[] Fields = fields;
        public List<PointEntity> Points = [];
        public List<LineSegment> Lines = [];
        public List<SurfaceSegment> Surfaces = [];
        public List<(Point3D A, Point3D B, Point3D C)> Faces = [];
    }
    /// <summary>
    /// Failures are reported as FileNotFoundException, IOException or InvalidDataException with
    /// short codes as messages; cancellation is checked per feature, per geometry and per bucket.
    /// </summary>
    public static ProyectoGeom Read(string path, CancellationToken cancellation = default)
    {
        if (!File.Exists(path)) throw new FileNotFoundException(path);
        cancellation.ThrowIfCancellationRequested();
        // Drivers must be registered before Open can recognise the file; the second argument 0
        // opens it read-only.
        Ogr.RegisterAll();
        using var data = Ogr.Open(path, 0) ?? throw new IOException("SHP_OPEN");
        // Files that OGR opens with any driver other than the shapefile driver are refused.
        using (var driver = data.GetDriver()) if (driver.GetName() != "ESRI Shapefile") throw new InvalidDataException("SHP_FORMAT");
        // Shared across all layers, so features from different layers with equal name, kind and
        // color land in the same bucket.
        var buckets = new Dictionary<(string Name, string Kind, int Color), Bucket>();
        for (var l = 0; l < data.GetLayerCount(); l++)
        {
            using var layer = data.GetLayerByIndex(l); using var def = layer.GetLayerDefn();
            var fields = new List<string>();
            // Only integer, 64-bit integer and real fields become per-point values; their order
            // here fixes the order of each point's Values array and of the group's field
            // definitions.
            for (var i = 0; i < def.GetFieldCount(); i++) using (var fd = def.GetFieldDefn(i))
            {
                var t = fd.GetFieldType(); if (t is FieldType.OFTInteger or FieldType.OFTInteger64 or FieldType.OFTReal) fields.Add(fd.GetName());
            }
            for (var feature = layer.GetNextFeature(); feature != null; feature = layer.GetNextFeature())
            {
                using (feature)
                {
                    cancellation.ThrowIfCancellationRequested();
                    using (var geometry = feature.GetGeometryRef())
                    {
                        // Features without geometry or with an empty one are skipped without any
                        // error or count.
                        if (geometry == null || geometry.IsEmpty()) continue;
                        // Missing attributes read as an empty string, so the fallbacks below apply
                        // both to absent and to empty fields.
                        string Value(string name) => feature.GetFieldIndex(name) < 0 ? "" : feature.GetFieldAsString(name);
                        // Falls back to the file name without extension, so features of roads.shp
                        // without NODO go to group roads.
                        var name = Value("NODO"); if (string.IsNullOrWhiteSpace(name)) name = Path.GetFileNameWithoutExtension(path);
                        var color = System.Drawing.Color.SteelBlue.ToArgb(); var hex = Value("COLOR");
                        // Only the exact form #RRGGBB is accepted, and it gets full alpha: #FF0000
                        // gives 0xFFFF0000. Any other value keeps SteelBlue.
                        if (hex.Length == 7 && hex[0] == '#' && int.TryParse(hex.AsSpan(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var rgb)) color = unchecked((int)0xff000000 | rgb);
                        var text = Value("TEXTO");
                        // Returns null for unset or null fields, so a missing number stays
                        // distinct from zero.
                        double? Get(string n) { return feature.IsFieldSetAndNotNull(feature.GetFieldIndex(n)) ? feature.GetFieldAsDouble(n) : null; }
                        // Every field, numeric or not, is kept as text and serialized to JSON into
                        // Text2 of points and lines.
                        var details = new Dictionary<string, string>();
                        for (var i = 0; i < def.GetFieldCount(); i++)
                            using (var f = def.GetFieldDefn(i)) details[f.GetName()] = feature.GetFieldAsString(i);
                        var detailsJson = JsonSerializer.Serialize(details);
                        var values = fields.Select(Get).ToArray();
                        // Buckets are created on first use, so a feature joins an existing group
                        // whenever its name, kind and color repeat.
                        Bucket BucketOf(string kind)
                        {
                            var key = (name, kind, color);
                            if (!buckets.TryGetValue(key, out var bucket)) buckets.Add(key, bucket = new(name, color, kind, fields.ToArray()));
                            return bucket;
                        }
                        // Dispatches on the upper-cased OGR geometry name. MULTI kinds,
                        // collections, TIN and polyhedral surfaces recurse into their children,
                        // and any other kind throws SHP_GEOMETRY with its name. patch is set below
                        // TIN, polyhedral surface and multisurface, and it lets their polygons
                        // become triangles.
                        void Add(Geometry g, bool patch = false)
                        {
                            cancellation.ThrowIfCancellationRequested();
                            var kind = g.GetGeometryName().ToUpperInvariant();
                            Point3D P(int i)
                            {
                                var p = new Point3D(g.GetX(i), g.GetY(i), g.GetZ(i));
                                // Non-finite coordinates abort the whole import rather than
                                // skipping the feature.
                                if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z)) throw new InvalidDataException("SHP_COORDINATES");
                                return p;
                            }
                            if (kind == "POINT") BucketOf("PTS").Points.Add(new() { Position = P(0), ColorArgb = color, PointSize = 4, Text = text, HasText = text.Length > 0, Text2 = detailsJson, Values = values, HasData = values.Length != 0 });
                            else if (kind is "LINESTRING" or "LINEARRING")
                            {
                                // Each consecutive pair becomes one segment, so n points give at
                                // most n-1 segments. Repeated points are skipped so that no
                                // zero-length segment is stored.
                                for (var i = 1; i < g.GetPointCount(); i++)
                                {
                                    var a = P(i - 1);
                                    var b = P(i);
                                    if (a.Equals(b)) continue;
                                    BucketOf("LIN").Lines.Add(new() { StartPoint = a, EndPoint = b, ColorArgb = color, LineWidth = 1, Text = text, HasText = text.Length > 0, Text2 = detailsJson });
                                }
                            }
                            else if (kind == "POLYGON" || kind == "TRIANGLE")
                            {
                                // Every ring, outer or inner, is handled on its own.
                                for (var ringIndex = 0; ringIndex < g.GetGeometryCount(); ringIndex++)
                                {
                                    using var ring = g.GetGeometryRef(ringIndex);
                                    var vertices = new List<Point3D>();
                                    for (var i = 0; i < ring.GetPointCount(); i++)
                                    {
                                        var x = ring.GetX(i); var y = ring.GetY(i); var z = ring.GetZ(i);
                                        if (!double.IsFinite(x) || !double.IsFinite(y) || !double.IsFinite(z)) throw new InvalidDataException("SHP_COORDINATES");
                                        vertices.Add(new(x, y, z));
                                    }
                                    // A closed ring repeats its first vertex at the end. Dropping
                                    // it lets the split and the modulo below see each corner once,
                                    // so a closed square of 5 points becomes 4 vertices.
                                    if (vertices.Count > 1 && vertices[0].Equals(vertices[^1])) vertices.RemoveAt(vertices.Count - 1);
                                    if (vertices.Count < 3) continue;
                                    // Only a single-ring triangle or patch with 3 or 4 corners is
                                    // split into faces: corners 0,1,2 and, for a quad, also 0,2,3.
                                    // A patch with holes or five corners falls through to outline
                                    // edges.
                                    if ((patch || kind == "TRIANGLE") && g.GetGeometryCount() == 1 && vertices.Count <= 4)
                                    {
                                        BucketOf("T3").Faces.Add((vertices[0], vertices[1], vertices[2]));
                                        if (vertices.Count == 4) BucketOf("T3").Faces.Add((vertices[0], vertices[2], vertices[3]));
                                        continue;
                                    }
                                    // Emits the ring outline, and the modulo closes it: 4 vertices
                                    // give edges 0-1, 1-2, 2-3 and 3-0.
                                    for (var i = 0; i < vertices.Count; i++)
                                    {
                                        var a = vertices[i];
                                        var b = vertices[(i + 1) % vertices.Count];
                                        if (!a.Equals(b)) BucketOf("SUP").Surfaces.Add(new() { StartPoint = a, EndPoint = b, ColorArgb = color, LineWidth = 1 });
                                    }
                                }
                            }
                            else if (kind.StartsWith("MULTI", StringComparison.Ordinal) || kind == "GEOMETRYCOLLECTION" || kind == "TIN" || kind == "POLYHEDRALSURFACE")
                                for (var i = 0; i < g.GetGeometryCount(); i++)
                                    using (var child = g.GetGeometryRef(i)) Add(child, patch || kind == "TIN" || kind == "POLYHEDRALSURFACE" || kind == "MULTISURFACE");
                            else throw new InvalidDataException("SHP_GEOMETRY: " + kind);
                        }
                        // Starts with patch false, so plain polygons and multipolygons stay
                        // outlines.
                        Add(geometry);
                    }
                }
            }
        }
        // Created only after reading, so a failure while reading leaves nothing to dispose.
        var project = new ProyectoGeom();
        try
        {
            foreach (var bucket in buckets.Values)
            {
                cancellation.ThrowIfCancellationRequested();
                // Each bucket becomes its own group, so one name and color can yield up to four
                // groups, one per kind.
                switch (bucket.Kind)
                {
                    case "PTS":
                    {
                        int i = project.Puntos.AddGroup(bucket.Name);
                        PointGroup g = project.Puntos.Groups[i];
                        g.ColorArgb = bucket.Color;
                        g.UseGroupColor = false;
                        g.PointSize = 4;
                        // Each field's Index is its position in every point's Values array,
                        // matching the layer's numeric field order.
                        g.Fields = bucket.Fields.Select((f, i) => new PointFieldDef { Name = f, Index = i }).ToList();
                        g.HasData = g.Fields.Count > 0;
                        foreach (PointEntity point in bucket.Points)
                        {
                            project.Puntos.AddPointToGroup(i, point);
                        }
                        // The emptiness check at the end looks only at the draw items registered
                        // by these calls.
                        project.EnsureDrawItem(TipoEntidad.Punto, i);
                        break;
                    }
                    case "LIN":
                    {
                        int i = project.Lineas.AddGroup(bucket.Name);
                        project.Lineas.Groups[i].ColorArgb = bucket.Color;
                        foreach (LineSegment segment in bucket.Lines)
                        {
                            project.Lineas.AddSegmentToGroup(i, segment);
                        }
                        project.EnsureDrawItem(TipoEntidad.Linea, i);
                        break;
                    }
                    case "SUP":
                    {
                        int i = project.Superficies.AddGroup(bucket.Name);
                        project.Superficies.Groups[i].ColorArgb = bucket.Color;
                        foreach (SurfaceSegment segment in bucket.Surfaces)
                        {
                            project.Superficies.AddSegmentToGroup(i, segment);
                        }
                        project.EnsureDrawItem(TipoEntidad.Superficie, i);
                        break;
                    }
                    case "T3":
                    {
                        int i = project.Triangulos.AddGroup(bucket.Name);
                        project.Triangulos.Groups[i].ColorArgb = bucket.Color;
                        foreach ((Point3D A, Point3D B, Point3D C) in bucket.Faces)
                        {
                            // Each corner goes through AddVertex, and the values it returns form
                            // the triangle.
                            project.Triangulos.AddTriangleToGroup(i, project.Triangulos.AddVertex(A), project.Triangulos.AddVertex(B), project.Triangulos.AddVertex(C), bucket.Color);
                        }
                        project.EnsureDrawItem(TipoEntidad.Triangulo, i);
                        break;
                    }
                }
            }
            // A file whose features were all empty or skipped produces no groups and is rejected
            // with SHP_EMPTY.
            if (!project.GetDrawItemsOrdered().Any()) throw new InvalidDataException("SHP_EMPTY");
            return project;
        }
        catch { project.Dispose(); throw; }
    }
}
