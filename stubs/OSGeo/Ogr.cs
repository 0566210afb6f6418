// Stand-in for the OGR vector bindings (OSGeo.OGR): the native GDAL library is not served here, so this
// is a small working replacement of the members the program calls. Its DXF driver reads ASCII DXF for
// real: the POINT, LINE, LWPOLYLINE, POLYLINE (3D polylines and polyface meshes) and 3DFACE entities of
// the ENTITIES section, each a feature of the single layer "entities" with the fields Layer, Entity (the
// DXF entity name) and Color (its colour number). Blocks, inserts, texts and binary DXF are not read.
// The "Memory" driver keeps layers and features in memory. The "ESRI Shapefile" driver hands on to the
// served NetTopologySuite.IO.Esri.Shapefile (see Shapefile.cs).
using System.Globalization;
using System.Text;
using OSGeo.OSR;

namespace OSGeo.OGR
{
    public enum wkbGeometryType
    {
        wkbUnknown = 0,
        wkbPoint = 1,
        wkbLineString = 2,
        wkbPolygon = 3,
        wkbMultiPoint = 4,
        wkbMultiLineString = 5,
        wkbMultiPolygon = 6,
        wkbGeometryCollection = 7,
        wkbTriangle = 17,
        wkbLinearRing = 101,
        // The 2.5D kinds carry the high bit.
        wkbPoint25D = unchecked((int)0x80000001),
        wkbLineString25D = unchecked((int)0x80000002),
        wkbPolygon25D = unchecked((int)0x80000003),
        wkbMultiPoint25D = unchecked((int)0x80000004),
        wkbMultiLineString25D = unchecked((int)0x80000005),
        wkbMultiPolygon25D = unchecked((int)0x80000006),
    }

    public enum FieldType { OFTInteger, OFTReal, OFTString, OFTInteger64 }

    public static class Ogr
    {
        /// <summary>
        /// An empty body. The real call registers the native drivers, but here the known drivers
        /// are available without it.
        /// </summary>
        public static void RegisterAll() { }

        /// <summary>
        /// Only DXF, Memory and the shapefile driver are known to this stub. Any other name gives
        /// null, including drivers that real GDAL provides.
        /// </summary>
        public static Driver? GetDriverByName(string name) =>
            new[] { "DXF", "Memory", Shapefile.DriverName }.FirstOrDefault(n => n.Equals(name, StringComparison.OrdinalIgnoreCase)) is string found
                ? new Driver(found) : null;

        /// <summary>Opens a DXF file or a shapefile; anything else, or a file that can't be read, gives Nothing.</summary>
        public static DataSource? Open(string path, int update)
        {
            // The update flag is ignored, and the driver is chosen by file extension alone,
            // whereas OGR probes the file content. A file with another extension gives null even
            // where OGR could read it.
            if (!File.Exists(path)) return null;
            var extension = Path.GetExtension(path);
            try
            {
                if (extension.Equals(".dxf", StringComparison.OrdinalIgnoreCase)) return DxfReader.Read(path);
                if (extension.Equals(".shp", StringComparison.OrdinalIgnoreCase)) return Shapefile.Read(path);
                return null;
            }
            catch (Exception e) when (e is InvalidDataException or FormatException or IOException or NetTopologySuite.IO.Esri.ShapefileException) { return null; }
        }
    }

    public sealed class Driver : IDisposable
    {
        readonly string name;

        internal Driver(string name) => this.name = name;

        /// <summary>
        /// The options argument is ignored and nothing is created on disk here. A shapefile is
        /// written only when its layers are synced or the data source is disposed.
        /// </summary>
        public DataSource CreateDataSource(string name, string[]? options) => new DataSource(this.name, name);

        public string GetName() => name;

        public void Dispose() { }
    }

    public sealed class DataSource : IDisposable
    {
        internal readonly List<Layer> Layers = new List<Layer>();
        readonly string driver;
        // The file or folder a shapefile data source writes to.
        readonly string? path;

        internal DataSource(string driver = "Memory", string? path = null)
        {
            this.driver = driver;
            this.path = path;
        }

        public Driver GetDriver() => new Driver(driver);

        public int GetLayerCount() => Layers.Count;

        public Layer? GetLayerByIndex(int index) => index >= 0 && index < Layers.Count ? Layers[index] : null;

        public Layer CreateLayer(string name, SpatialReference? reference, wkbGeometryType type, string[]? options)
        {
            string? file = null;
            if (driver == Shapefile.DriverName && path != null)
                file = Path.GetExtension(path).Equals(".shp", StringComparison.OrdinalIgnoreCase) ? path : Path.Combine(path, name + ".shp");
            var layer = new Layer(name, file, type, options);
            Layers.Add(layer);
            return layer;
        }

        public int SyncToDisk() => Layers.Sum(l => l.SyncToDisk()) == 0 ? 0 : 1;

        public void Dispose() => SyncToDisk();
    }

    public sealed class Layer : IDisposable
    {
        readonly string name;
        readonly FeatureDefn definition = new FeatureDefn();
        internal readonly List<Feature> Features = new List<Feature>();
        int next;
        // A shapefile layer: the file it is written to, its geometry type and creation options.
        internal readonly string? File;
        internal readonly wkbGeometryType Type;
        internal readonly string[] Options;
        bool written;

        internal Layer(string name, string? file = null, wkbGeometryType type = wkbGeometryType.wkbUnknown, string[]? options = null)
        {
            this.name = name;
            File = file;
            Type = type;
            Options = options ?? new string[0];
        }

        public string GetName() => name;

        public FeatureDefn GetLayerDefn() => definition;

        /// <summary>
        /// The approxOk argument is ignored, and the field is always appended with result 0.
        /// </summary>
        public int CreateField(FieldDefn field, int approxOk)
        {
            definition.Fields.Add(field);
            return 0;
        }

        public int CreateFeature(Feature feature)
        {
            Features.Add(feature.Clone());
            written = false;
            return 0;
        }

        /// <summary>Writes a shapefile layer's features to its file; other layers have nothing to write.</summary>
        public int SyncToDisk()
        {
            if (File == null || written) return 0;
            try { Shapefile.Write(this); }
            catch (Exception e) when (e is IOException or ArgumentException or InvalidOperationException or FormatException or NetTopologySuite.IO.Esri.ShapefileException)
            {
                OSGeo.GDAL.Gdal.Fail(e.Message);
                return 1;
            }
            written = true;
            return 0;
        }

        public void ResetReading() => next = 0;

        /// <summary>
        /// This returns the layer's stored feature itself, not a new copy owned by the caller as
        /// OGR does, so changes made to it alter the layer's own feature.
        /// </summary>
        public Feature? GetNextFeature() => next < Features.Count ? Features[next++] : null;

        public long GetFeatureCount(int force) => Features.Count;

        public int GetExtent(Envelope extent, int force)
        {
            var points = Features.Select(f => f.GetGeometryRef()).Where(g => g != null).SelectMany(g => g!.AllPoints()).ToList();
            if (points.Count == 0) return 1;
            extent.MinX = points.Min(p => p[0]);
            extent.MaxX = points.Max(p => p[0]);
            extent.MinY = points.Min(p => p[1]);
            extent.MaxY = points.Max(p => p[1]);
            return 0;
        }

        public void Dispose() { }
    }

    public sealed class FieldDefn(string name, FieldType type) : IDisposable
    {
        int width;

        public string GetName() => name;

        public FieldType GetFieldType() => type;

        public void SetWidth(int value) => width = value;

        public int GetWidth() => width;

        public void Dispose() { }
    }

    public sealed class FeatureDefn : IDisposable
    {
        internal readonly List<FieldDefn> Fields = new List<FieldDefn>();

        public int GetFieldCount() => Fields.Count;

        public FieldDefn GetFieldDefn(int index) => Fields[index];

        public int GetFieldIndex(string name) => Fields.FindIndex(f => f.GetName().Equals(name, StringComparison.OrdinalIgnoreCase));

        public void Dispose() { }
    }

    public sealed class Feature : IDisposable
    {
        readonly FeatureDefn definition;
        readonly Dictionary<int, object> values = new Dictionary<int, object>();
        Geometry? geometry;

        public Feature(FeatureDefn definition) => this.definition = definition;

        public Geometry? GetGeometryRef() => geometry;

        public int SetGeometry(Geometry? value)
        {
            geometry = value;
            return 0;
        }

        public int GetFieldIndex(string name) => definition.GetFieldIndex(name);

        public bool IsFieldSet(int index) => values.ContainsKey(index);

        public bool IsFieldSetAndNotNull(int index) => values.TryGetValue(index, out var value) && value != null;

        public string GetFieldAsString(string name) => GetFieldAsString(GetFieldIndex(name));

        public double GetFieldAsDouble(string name) => GetFieldAsDouble(GetFieldIndex(name));

        internal object? GetValue(int index) => values.TryGetValue(index, out var value) ? value : null;

        internal void SetValue(int index, object? value) { if (value != null) values[index] = value; }

        // The layer keeps its own copy, as OGR's CreateFeature does.
        internal Feature Clone()
        {
            var copy = new Feature(definition) { geometry = geometry };
            foreach (var item in values) copy.values[item.Key] = item.Value;
            return copy;
        }

        public string GetFieldAsString(int index) =>
            values.TryGetValue(index, out var value) ? Convert.ToString(value, CultureInfo.InvariantCulture) ?? "" : "";

        public double GetFieldAsDouble(int index) =>
            values.TryGetValue(index, out var value) && double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture),
                NumberStyles.Float, CultureInfo.InvariantCulture, out var number) ? number : 0;

        public void SetField(string name, double value) => Set(name, value);

        public void SetField(string name, int value) => Set(name, value);

        public void SetField(string name, string value) => Set(name, value);

        void Set(string name, object value)
        {
            var index = GetFieldIndex(name);
            if (index >= 0) values[index] = value;
        }

        public void Dispose() { }
    }

    public sealed class Envelope : IDisposable
    {
        public double MinX, MaxX, MinY, MaxY;

        public void Dispose() { }
    }

    public sealed class Geometry : IDisposable
    {
        readonly wkbGeometryType type;
        readonly List<double[]> points = new List<double[]>();
        readonly List<Geometry> parts = new List<Geometry>();

        public Geometry(wkbGeometryType type) => this.type = type;

        public wkbGeometryType GetGeometryType() => type;

        public bool IsEmpty() => !AllPoints().Any();

        /// <summary>The OGC name of the kind, without a Z suffix, as OGR gives it.</summary>
        public string GetGeometryName() => (int)type switch
        {
            101 => "LINEARRING",
            var kind => (kind & 0xFF) switch
            {
                1 => "POINT", 2 => "LINESTRING", 3 => "POLYGON", 4 => "MULTIPOINT", 5 => "MULTILINESTRING",
                6 => "MULTIPOLYGON", 7 => "GEOMETRYCOLLECTION", 17 => "TRIANGLE", _ => "UNKNOWN",
            },
        };

        public int GetGeometryCount() => parts.Count;

        public Geometry? GetGeometryRef(int index) => index >= 0 && index < parts.Count ? parts[index] : null;

        public int GetPointCount() => points.Count;

        public double GetX(int index) => points[index][0];

        public double GetY(int index) => points[index][1];

        public double GetZ(int index) => points[index][2];

        public void AddPoint(double x, double y, double z) => points.Add(new[] { x, y, z });

        public int AddGeometry(Geometry part)
        {
            parts.Add(part);
            return 0;
        }

        internal IEnumerable<double[]> AllPoints() => points.Concat(parts.SelectMany(p => p.AllPoints()));

        public void Dispose() { }
    }

    /// <summary>Reads the entities of an ASCII DXF file into one layer.</summary>
    static class DxfReader
    {
        sealed class Entity(string name)
        {
            public readonly string Name = name;
            public readonly List<(int Code, string Value)> Codes = new List<(int, string)>();
            public readonly List<Entity> Vertices = new List<Entity>();

            public string Text(int code, string fallback = "") => Codes.Where(c => c.Code == code).Select(c => c.Value).DefaultIfEmpty(fallback).First();

            public double Number(int code) => double.Parse(Text(code, "0"), NumberStyles.Float, CultureInfo.InvariantCulture);

            public int Integer(int code) => (int)Number(code);

            public double[] Point(int code) => new[] { Number(code), Number(code + 10), Number(code + 20) };
        }

        internal static DataSource Read(string path)
        {
            var lines = File.ReadAllLines(path, Encoding.UTF8);
            if (lines.Length > 0 && lines[0].StartsWith("AutoCAD Binary DXF", StringComparison.Ordinal))
                throw new InvalidDataException("Binary DXF is not read here.");
            var source = new DataSource("DXF");
            var layer = source.CreateLayer("entities", null, wkbGeometryType.wkbUnknown, null);
            foreach (var field in new[] { "Layer", "Entity", "Color" }) layer.CreateField(new FieldDefn(field, FieldType.OFTString), 1);
            foreach (var entity in Entities(lines))
            {
                var geometry = GeometryOf(entity);
                if (geometry == null) continue;
                var feature = new Feature(layer.GetLayerDefn());
                feature.SetGeometry(geometry);
                feature.SetField("Layer", entity.Text(8, "0"));
                feature.SetField("Entity", entity.Name);
                feature.SetField("Color", entity.Text(62, "256"));
                layer.CreateFeature(feature);
            }
            return source;
        }

        // The entities of the ENTITIES section; the VERTEX entities of a POLYLINE go into it, up to SEQEND.
        static IEnumerable<Entity> Entities(string[] lines)
        {
            var inEntities = false;
            Entity? current = null, polyline = null;
            for (var i = 0; i + 1 < lines.Length; i += 2)
            {
                var code = int.Parse(lines[i].Trim(), CultureInfo.InvariantCulture);
                var value = lines[i + 1].Trim();
                if (code == 2 && current?.Name == "SECTION") inEntities = value == "ENTITIES";
                if (code != 0)
                {
                    current?.Codes.Add((code, value));
                    continue;
                }
                if (current != null && inEntities && current != polyline && current.Name is not ("SECTION" or "VERTEX" or "SEQEND"))
                    yield return current;
                if (value == "ENDSEC") inEntities = false;
                if (value == "SEQEND" && polyline != null)
                {
                    yield return polyline;
                    polyline = null;
                }
                current = new Entity(value);
                if (value == "POLYLINE") polyline = current;
                else if (value == "VERTEX") polyline?.Vertices.Add(current);
            }
        }

        static Geometry? GeometryOf(Entity entity)
        {
            switch (entity.Name)
            {
                case "POINT":
                    return Make(wkbGeometryType.wkbPoint, new[] { entity.Point(10) });
                case "LINE":
                    return Make(wkbGeometryType.wkbLineString, new[] { entity.Point(10), entity.Point(11) });
                case "3DFACE":
                    var corners = new List<double[]> { entity.Point(10), entity.Point(11), entity.Point(12), entity.Point(13) };
                    if (corners[3].SequenceEqual(corners[2])) corners.RemoveAt(3);
                    return Polygon(corners);
                case "LWPOLYLINE":
                    var elevation = entity.Number(38);
                    var vertices = new List<double[]>();
                    foreach (var (code, value) in entity.Codes.Where(c => c.Code is 10 or 20))
                    {
                        var number = double.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture);
                        if (code == 10) vertices.Add(new[] { number, 0, elevation });
                        else if (vertices.Count > 0) vertices[vertices.Count - 1][1] = number;
                    }
                    return Line(vertices, (entity.Integer(70) & 1) != 0);
                case "POLYLINE":
                    return Polyline(entity);
                default:
                    return null;
            }
        }

        static Geometry? Polyline(Entity polyline)
        {
            var flags = polyline.Integer(70);
            if ((flags & 64) != 0)
            {
                // Polyface mesh: position vertices, then face records indexing them from 1 (negative
                // for a hidden edge).
                var positions = polyline.Vertices.Where(v => (v.Integer(70) & 64) != 0).Select(v => v.Point(10)).ToList();
                var faces = new Geometry(wkbGeometryType.wkbMultiPolygon);
                foreach (var face in polyline.Vertices.Where(v => (v.Integer(70) & 64) == 0 && (v.Integer(70) & 128) != 0))
                {
                    var ring = new[] { 71, 72, 73, 74 }.Select(c => Math.Abs(face.Integer(c))).Where(k => k > 0 && k <= positions.Count)
                        .Select(k => positions[k - 1]).ToList();
                    if (ring.Count >= 3) faces.AddGeometry(Polygon(ring));
                }
                return faces.GetGeometryCount() > 0 ? faces : null;
            }
            if ((flags & 16) != 0) return null;
            // A 2D polyline keeps its vertices at the polyline's elevation.
            var elevation = (flags & 8) != 0 ? 0 : polyline.Number(30);
            var points = polyline.Vertices.Select(v => v.Point(10)).Select(p => (flags & 8) != 0 ? p : new[] { p[0], p[1], elevation }).ToList();
            return Line(points, (flags & 1) != 0);
        }

        static Geometry? Line(List<double[]> points, bool closed)
        {
            if (points.Count < 2) return null;
            if (closed && !points[0].SequenceEqual(points[points.Count - 1])) points.Add(points[0]);
            return Make(wkbGeometryType.wkbLineString, points);
        }

        static Geometry Polygon(IList<double[]> corners)
        {
            var ring = Make(wkbGeometryType.wkbLineString, corners.Concat(new[] { corners[0] }));
            var polygon = new Geometry(wkbGeometryType.wkbPolygon);
            polygon.AddGeometry(ring);
            return polygon;
        }

        static Geometry Make(wkbGeometryType type, IEnumerable<double[]> points)
        {
            var geometry = new Geometry(type);
            foreach (var p in points) geometry.AddPoint(p[0], p[1], p[2]);
            return geometry;
        }
    }
}
