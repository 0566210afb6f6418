// Stand-in for OGR's "ESRI Shapefile" driver (part of the OGR stand-in in Ogr.cs): reading and writing hand
// on to the served NetTopologySuite.IO.Esri.Shapefile. Points, lines and polygons keep their Z; the fields
// are DBF numbers and strings. The package writes no MULTIPATCH, so a layer created with SHPT=MULTIPATCH
// is written as POLYGONZ, one polygon per face. A layer is written when it is synced or its data source closed.
using System.Globalization;
using System.Text;
using NetTopologySuite.Features;
using NetTopologySuite.IO.Esri;
using NetTopologySuite.IO.Esri.Dbf;
using NetTopologySuite.IO.Esri.Dbf.Fields;
using NetTopologySuite.IO.Esri.Shapefiles.Readers;
using NetTopologySuite.IO.Esri.Shapefiles.Writers;
using Nts = NetTopologySuite.Geometries;

namespace OSGeo.OGR
{
    static class Shapefile
    {
        internal const string DriverName = "ESRI Shapefile";

        static readonly Nts.GeometryFactory Factory = new Nts.GeometryFactory();

        /// <summary>Opens a .shp file as a data source of one layer named after the file.</summary>
        internal static DataSource Read(string path)
        {
            var source = new DataSource(DriverName);
            // The layer's type stays wkbUnknown for every file read here, whereas OGR takes a
            // shapefile layer's geometry type from the shape type in the file header.
            var layer = source.CreateLayer(Path.GetFileNameWithoutExtension(path), null, wkbGeometryType.wkbUnknown, null);
            // Shapes are read as they stand, unchecked as OGR reads them: a vertical face has no area in plan.
            using var reader = NetTopologySuite.IO.Esri.Shapefile.OpenRead(path, new ShapefileReaderOptions { GeometryBuilderMode = GeometryBuilderMode.IgnoreInvalidShapes });
            foreach (var field in reader.Fields)
                layer.CreateField(new FieldDefn(field.Name, Kind(field)), 1);
            while (reader.Read(out var deleted))
            {
                if (deleted) continue;
                var feature = new Feature(layer.GetLayerDefn());
                for (var i = 0; i < reader.Fields.Count; i++)
                    feature.SetValue(i, reader.Fields[i].Value);
                feature.SetGeometry(reader.Geometry == null || reader.Geometry.IsEmpty ? null : FromNts(reader.Geometry));
                layer.CreateFeature(feature);
            }
            return source;
        }

        static FieldType Kind(DbfField field) => field.FieldType switch
        {
            DbfType.Numeric when field.NumericScale == 0 => field.Length < 10 ? FieldType.OFTInteger : FieldType.OFTInteger64,
            DbfType.Numeric or DbfType.Float => FieldType.OFTReal,
            _ => FieldType.OFTString,
        };

        /// <summary>Writes a layer's features to its .shp, .shx and .dbf files (with a .cpg naming the encoding).</summary>
        internal static void Write(Layer layer)
        {
            var option = (string key) => layer.Options.Where(o => o.StartsWith(key + "=", StringComparison.OrdinalIgnoreCase))
                .Select(o => o.Substring(key.Length + 1)).FirstOrDefault();
            // Masking with 0xFF gives a 2D layer type the same low byte as its 25D form, so a
            // wkbPoint or wkbPolygon layer is written with a Z shape type here, where OGR writes a
            // 2D shape type for a 2D layer.
            var type = (option("SHPT")?.ToUpperInvariant(), (int)layer.Type & 0xFF) switch
            {
                ("POINTZ", _) or (null, 1) => ShapeType.PointZM,
                ("ARCZ", _) or (null, 2) or (null, 5) => ShapeType.PolyLineZM,
                ("POLYGONZ", _) or ("MULTIPATCH", _) or (null, 3) or (null, 6) => ShapeType.PolygonZM,
                ("MULTIPOINTZ", _) or (null, 4) => ShapeType.MultiPointZM,
                (var other, _) => throw new ArgumentException("Shape type not written here: " + (other ?? layer.Type.ToString())),
            };
            // Without ENCODING, OGR writes ISO-8859-1.
            var encoding = Encoding.GetEncoding(option("ENCODING") is string name && name.Length > 0 ? name : "ISO-8859-1");
            var options = new ShapefileWriterOptions(type) { Encoding = encoding };
            var definition = layer.GetLayerDefn();
            for (var i = 0; i < definition.GetFieldCount(); i++)
            {
                var field = definition.GetFieldDefn(i);
                var width = field.GetWidth();
                switch (field.GetFieldType())
                {
                    case FieldType.OFTInteger: options.AddNumericInt32Field(field.GetName()); break;
                    case FieldType.OFTInteger64: options.AddNumericInt64Field(field.GetName()); break;
                    case FieldType.OFTReal: options.AddNumericDoubleField(field.GetName()); break;
                    default: options.AddCharacterField(field.GetName(), width > 0 ? Math.Min(width, 254) : 80); break;
                }
            }
            using var writer = NetTopologySuite.IO.Esri.Shapefile.OpenWrite(layer.File!, options);
            foreach (var feature in layer.Features)
            {
                var attributes = new AttributesTable();
                for (var i = 0; i < definition.GetFieldCount(); i++)
                {
                    var field = definition.GetFieldDefn(i);
                    attributes.Add(field.GetName(), Value(feature.GetValue(i), field.GetFieldType()));
                }
                var geometry = feature.GetGeometryRef();
                writer.Write(new NetTopologySuite.Features.Feature(geometry == null ? null : ToNts(geometry, type), attributes));
            }
        }

        // OGR turns a field value given as text into the field's kind.
        static object? Value(object? value, FieldType type)
        {
            if (value == null) return null;
            var text = Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
            return type switch
            {
                FieldType.OFTInteger => int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var i) ? i : 0,
                FieldType.OFTInteger64 => long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var l) ? l : 0L,
                FieldType.OFTReal => double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : 0d,
                _ => text,
            };
        }

        static Nts.Coordinate[] Coordinates(Geometry geometry) =>
            Enumerable.Range(0, geometry.GetPointCount())
                .Select(i => (Nts.Coordinate)new Nts.CoordinateZ(geometry.GetX(i), geometry.GetY(i), geometry.GetZ(i))).ToArray();

        static IEnumerable<Geometry> Parts(Geometry geometry) =>
            Enumerable.Range(0, geometry.GetGeometryCount()).Select(i => geometry.GetGeometryRef(i)!);

        static Nts.Polygon Polygon(Geometry polygon)
        {
            var rings = Parts(polygon).Select(r => Factory.CreateLinearRing(Coordinates(r))).ToArray();
            return Factory.CreatePolygon(rings[0], rings.Skip(1).ToArray());
        }

        static Nts.Geometry ToNts(Geometry geometry, ShapeType type)
        {
            switch (geometry.GetGeometryName())
            {
                case "POINT": return Factory.CreatePoint(Coordinates(geometry)[0]);
                case "LINESTRING": return Factory.CreateMultiLineString(new[] { Factory.CreateLineString(Coordinates(geometry)) });
                case "MULTILINESTRING": return Factory.CreateMultiLineString(Parts(geometry).Select(l => Factory.CreateLineString(Coordinates(l))).ToArray());
                case "POLYGON" or "TRIANGLE": return Factory.CreateMultiPolygon(new[] { Polygon(geometry) });
                case "MULTIPOLYGON": return Factory.CreateMultiPolygon(Parts(geometry).Select(Polygon).ToArray());
                case "MULTIPOINT": return Factory.CreateMultiPoint(Parts(geometry).Select(p => Factory.CreatePoint(Coordinates(p)[0])).ToArray());
                default: throw new ArgumentException($"A {geometry.GetGeometryName()} can't be written to a {type} shapefile.");
            }
        }

        // A shape that holds one part reads as that part, as OGR gives it; a 2D shape reads with Z 0.
        static Geometry FromNts(Nts.Geometry geometry)
        {
            Geometry Make(wkbGeometryType type, Nts.Coordinate[] coordinates)
            {
                var made = new Geometry(type);
                foreach (var c in coordinates) made.AddPoint(c.X, c.Y, double.IsNaN(c.Z) ? 0 : c.Z);
                return made;
            }
            switch (geometry)
            {
                case Nts.Point point:
                    return Make(wkbGeometryType.wkbPoint25D, point.Coordinates);
                case Nts.LineString line:
                    return Make(wkbGeometryType.wkbLineString25D, line.Coordinates);
                case Nts.Polygon polygon:
                    var made = new Geometry(wkbGeometryType.wkbPolygon25D);
                    foreach (var ring in new[] { polygon.ExteriorRing }.Concat(polygon.InteriorRings))
                        made.AddGeometry(Make(wkbGeometryType.wkbLinearRing, ring.Coordinates));
                    return made;
                case Nts.GeometryCollection collection when collection.NumGeometries == 1:
                    return FromNts(collection.GetGeometryN(0));
                case Nts.GeometryCollection collection:
                    var multi = new Geometry(collection switch
                    {
                        Nts.MultiPoint => wkbGeometryType.wkbMultiPoint25D,
                        Nts.MultiLineString => wkbGeometryType.wkbMultiLineString25D,
                        Nts.MultiPolygon => wkbGeometryType.wkbMultiPolygon25D,
                        _ => wkbGeometryType.wkbGeometryCollection,
                    });
                    foreach (var part in collection.Geometries) multi.AddGeometry(FromNts(part));
                    return multi;
                default:
                    throw new InvalidDataException("Shape not read here: " + geometry.GeometryType);
            }
        }
    }
}
