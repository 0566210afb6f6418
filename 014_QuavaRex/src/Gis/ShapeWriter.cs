/*
 * Writes project geometry as 3D ESRI shapefiles through an OGR driver supplied by the caller.
 * BeginGroup sets the current group, and later Point, Text, Line or Face calls lazily open one
 * layer per geometry class, named from group type, index and class. Every feature carries ID,
 * NODO, TIPO, COLOR and TEXTO, the attribute names the importer reads back. Texts over the
 * 254-byte attribute limit are cut in the attribute and kept whole in a JSON Lines side file.
 * Finish syncs to disk; Dispose closes without syncing.
 */
using OSGeo.OGR;
using QuavaRex.Dxf;
using GarmeRen;
using System.Buffers;
using System.Globalization;
using System.Text;
using System.Text.Json;

namespace QuavaRex.Gis;

/// <summary>Writes 3D shapefiles, one per entity group and geometry kind.</summary>
internal sealed class ShapeWriter(string directory, Driver driver, CancellationToken cancellation) : IProjectGeometryWriter, IDisposable
{
    /// <summary>
    /// One entry per created file, recording the group name, the group type and the shapefile
    /// geometry type.
    /// </summary>
    internal sealed record LayerInfo(string File, string Node, string Type, string Geometry);
    private sealed class LayerState : IDisposable
    {
        public required DataSource Data;
        public required Layer Layer;
        public required string File;
        /// <summary>
        /// Features written to this layer; the next ID is Count + 1, so IDs start at 1 in each
        /// file.
        /// </summary>
        public long Count;
        public void Dispose() { Layer.Dispose(); Data.Dispose(); }
    }
    /// <summary>
    /// Layers of the current group keyed by class (puntos, lineas, caras); emptied on every group
    /// change.
    /// </summary>
    private readonly Dictionary<string, LayerState> open = new();
    private IEntityGroup? group;
    private string type = "", prefix = "";
    private StreamWriter? longText;
    /// <summary>
    /// ARGB color applied to every later feature; only its low 24 bits are written.
    /// </summary>
    public int Color { get; set; }
    public long Features { get; private set; }
    public long Invalid { get; private set; }
    public long Truncated { get; private set; }
    public List<LayerInfo> Files { get; } = [];
    public void BeginGroup(IEntityGroup group, string type, int index)
    {
        // Repeated calls for the same group keep its layers open. A new group syncs and closes the
        // previous layers first.
        if (this.group == group) return;
        CloseLayers(true);
        this.group = group; this.type = type; prefix = $"{type}_{index}";
    }
    /// <summary>Reutiliza una capa por clase dentro del grupo actual.</summary>
    private LayerState GetLayer(string kind, wkbGeometryType geometry, string shapeType)
    {
        if (open.TryGetValue(kind, out var existing)) return existing;
        // Type LIN with index 2 gives LIN_2_lineas.shp, for example.
        var name = prefix + "_" + kind; var path = name + ".shp";
        var data = driver.CreateDataSource(Path.Combine(directory, path), null) ?? throw Error(); Layer? layer = null;
        // If layer or field creation fails, both layer and data source are disposed before
        // rethrowing, so no half-built layer stays registered.
        try
        {
            layer = data.CreateLayer(name, null, geometry, ["SHPT=" + shapeType, "ENCODING=UTF-8", "2GB_LIMIT=YES"]) ?? throw Error();
            AddField(layer, "ID", FieldType.OFTInteger64, 18); AddField(layer, "NODO", FieldType.OFTString, 254);
            AddField(layer, "TIPO", FieldType.OFTString, 16); AddField(layer, "COLOR", FieldType.OFTString, 7);
            AddField(layer, "TEXTO", FieldType.OFTString, 254);
            var state = new LayerState { Data = data, Layer = layer, File = path }; open.Add(kind, state);
            Files.Add(new(path, group!.Name, type, shapeType)); return state;
        }
        catch { layer?.Dispose(); data.Dispose(); throw; }
    }
    private static void AddField(Layer layer, string name, FieldType type, int width)
    {
        var field = new FieldDefn(name, type); field.SetWidth(width);
        if (layer.CreateField(field, 0) != 0) { field.Dispose(); throw Error(); }
        field.Dispose();
    }
    private static IOException Error() => new("Shapefile: " + OSGeo.GDAL.Gdal.GetLastErrorMsg());
    private bool Valid(params Point3D[] points)
    {
        cancellation.ThrowIfCancellationRequested();
        if (points.All(p => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z))) return true;
        // Invalid geometry is counted and dropped, not thrown.
        Invalid++; return false;
    }
    private string Attribute(string value)
    {
        value = value.Replace('\0', ' ');
        // Cuts at rune boundaries so no UTF-8 sequence is split: a 3-byte rune starting at byte
        // 252 is dropped, leaving 252 bytes.
        if (Encoding.UTF8.GetByteCount(value) <= 254) return value;
        Truncated++;
        var used = 0;
        var result = new StringBuilder();
        foreach (var rune in value.EnumerateRunes())
        {
            if (used + rune.Utf8SequenceLength > 254) break;
            used += rune.Utf8SequenceLength;
            result.Append(rune.ToString());
        }
        return result.ToString();
    }
    private void Write(LayerState target, Geometry geometry, string text = "")
    {
        cancellation.ThrowIfCancellationRequested();
        using var def = target.Layer.GetLayerDefn();
        using var feature = new Feature(def);
        var id = target.Count + 1;
        feature.SetField("ID", id.ToString(CultureInfo.InvariantCulture));
        feature.SetField("NODO", Attribute(group!.Name ?? ""));
        feature.SetField("TIPO", type);
        // Alpha is dropped: 0xFF4682B4 becomes #4682B4, the form the importer parses.
        feature.SetField("COLOR", "#" + (Color & 0xffffff).ToString("X6", CultureInfo.InvariantCulture));
        feature.SetField("TEXTO", Attribute(text));
        if (feature.SetGeometry(geometry) != 0 || target.Layer.CreateFeature(feature) != 0) throw Error();
        target.Count++; Features++;
        // Measured on the original text, so the side file keeps the full value under the file name
        // and FID.
        if (Encoding.UTF8.GetByteCount(text) > 254)
        {
            // Opened on first need, overwriting any earlier file of that name.
            longText ??= new(Path.Combine(directory, "full-text.jsonl"), false, new UTF8Encoding(false));
            longText.WriteLine(JsonSerializer.Serialize(new { file = target.File, FID = id, text }));
        }
    }
    public void Point(Point3D p) => WritePoint(p, "");
    /// <summary>
    /// Empty text writes nothing, and height is not used.
    /// </summary>
    public void Text(Point3D p, string text, double height = 1) { if (!string.IsNullOrEmpty(text)) WritePoint(p, text); }
    private void WritePoint(Point3D p, string text)
    {
        if (!Valid(p)) return;
        using var geometry = new Geometry(wkbGeometryType.wkbPoint25D);
        geometry.AddPoint(p.X, p.Y, p.Z);
        Write(GetLayer("puntos", wkbGeometryType.wkbPoint25D, "POINTZ"), geometry, text ?? "");
    }
    public void Line(Point3D a, Point3D b)
    {
        if (!Valid(a, b)) return;
        using var geometry = new Geometry(wkbGeometryType.wkbLineString25D);
        geometry.AddPoint(a.X, a.Y, a.Z); geometry.AddPoint(b.X, b.Y, b.Z);
        Write(GetLayer("lineas", wkbGeometryType.wkbLineString25D, "ARCZ"), geometry);
    }
    public void Face(Point3D a, Point3D b, Point3D c, Point3D d)
    {
        if (!Valid(a, b, c, d)) return;
        using var ring = new Geometry(wkbGeometryType.wkbLinearRing);
        foreach (var p in new[] { a, b, c }) ring.AddPoint(p.X, p.Y, p.Z);
        // A triangle passed with d equal to c gets the ring a,b,c,a; otherwise the ring is
        // a,b,c,d,a.
        if (!d.Equals(c)) ring.AddPoint(d.X, d.Y, d.Z);
        ring.AddPoint(a.X, a.Y, a.Z);
        using var geometry = new Geometry(wkbGeometryType.wkbPolygon25D);
        if (geometry.AddGeometry(ring) != 0) throw Error();
        // The layer type is left unknown, and the SHPT=MULTIPATCH option sets the stored shape
        // type.
        Write(GetLayer("caras", wkbGeometryType.wkbUnknown, "MULTIPATCH"), geometry);
    }
    private void CloseLayers(bool flush)
    {
        try
        {
            // The finally block disposes and clears the layers even when syncing throws.
            if (flush) foreach (var item in open.Values) if (item.Layer.SyncToDisk() != 0 || item.Data.SyncToDisk() != 0) throw Error();
        }
        finally { foreach (var item in open.Values) item.Dispose(); open.Clear(); }
    }
    public void Finish() { CloseLayers(true); longText?.Flush(); }
    /// <summary>
    /// Dispose skips syncing, so only Finish guarantees that layers reach disk.
    /// </summary>
    public void Dispose() { try { CloseLayers(false); } finally { longText?.Dispose(); } }
}
