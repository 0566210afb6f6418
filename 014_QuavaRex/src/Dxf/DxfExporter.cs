namespace QuavaRex.Dxf;

using System.Globalization;
using System.Text;
using MelviLor;
using GarmeRen;

/// <summary>Writes visible project geometry as a vector DXF.</summary>
public static class DxfExporter
{
    /// <summary>Runs the geometry snapshot on a background thread.</summary>
    public static Task<DxfExportReport> ExportAsync(ProyectoGeom project, string destination,
        CancellationToken cancellation = default) => Task.Run(() => Export(project, destination, cancellation), cancellation);

    /// <summary>Exports project geometry to <paramref name="destination"/>.</summary>
    public static DxfExportReport Export(ProyectoGeom project, string destination,
        CancellationToken cancellation = default)
    {
        ArgumentNullException.ThrowIfNull(project);
        destination = Path.GetFullPath(destination);
        string partial = Path.Combine(Path.GetDirectoryName(destination)!,
            "." + Path.GetFileName(destination) + "." + Guid.NewGuid().ToString("N") + ".tmp");
        try
        {
            DxfExportReport report;
            // Geometry is read and the file written under the project lock so groups cannot change
            // between the layer table and the entities.
            lock (project.SyncGeom)
            {
                cancellation.ThrowIfCancellationRequested();
                if (project.IsDisposed)
                    throw new ObjectDisposedException(nameof(project));
                var layerNames = ProjectGeometryExport.Groups(project, true).Select(g => ProjectGeometryExport.LayerName(g.Group, g.Type, g.Index));
                using var writer = new DxfWriter(partial, layerNames, cancellation);
                ProjectGeometryExport.Write(project, writer, cancellation, null);
                // An empty file is refused before Finish, so the finally block deletes the partial
                // file and nothing replaces the destination.
                if (writer.Count == 0)
                    throw new InvalidOperationException("DXF_EMPTY");
                writer.Finish();
                report = new DxfExportReport(writer.Count, writer.Invalid,
                    project.Rasters.Groups.Count(Visible),
                    project.Triangulos.Groups.Count(g => Visible(g) &&
                        (g.TextureLayers.Any(t => t.Visible) || !string.IsNullOrWhiteSpace(g.TextureRasterPath))));
            }
            // A cancellation after writing still stops the move; the finally block then removes
            // the partial file.
            cancellation.ThrowIfCancellationRequested();
            // Overwrites an existing destination; when the move succeeds the partial path no
            // longer exists and the finally block does nothing.
            File.Move(partial, destination, true);
            return report;
        }
        finally { if (File.Exists(partial)) File.Delete(partial); }
    }

    private static bool Visible(IEntityGroup g) => g.Visible && !g.Deleted;
}

internal sealed class DxfWriter : IDisposable, IProjectGeometryWriter
{
    private readonly StreamWriter output;
    private readonly CancellationToken cancellation;
    /// <summary>
    /// Handles start at 0x100 so generated ones stay clear of the fixed hex handles 10, 11, 20 and
    /// 21 written below.
    /// </summary>
    private long handle = 0x100;

    public long Count { get; private set; }
    public long Invalid { get; private set; }
    /// <summary>Layer for subsequent writer calls.</summary>
    public string Layer { get; set; } = "0";
    public int Color { get; set; }

    public void BeginGroup(IEntityGroup group, string type, int index) => Layer = ProjectGeometryExport.LayerName(group, type, index);

    public DxfWriter(string path, IEnumerable<string> layers, CancellationToken token)
    {
        cancellation = token;
        output = new(path, false, new UTF8Encoding(false), 65536) { NewLine = "\r\n" };
        Pair(0, "SECTION"); Pair(2, "HEADER");
        Pair(9, "$ACADVER"); Pair(1, "AC1021");
        Pair(9, "$DWGCODEPAGE"); Pair(3, "ANSI_1252");
        Pair(0, "ENDSEC");
        Pair(0, "SECTION"); Pair(2, "TABLES");
        Table("LTYPE", 1); Pair(0, "LTYPE"); Pair(5, "10"); Pair(100, "AcDbSymbolTableRecord");
        Pair(100, "AcDbLinetypeTableRecord"); Pair(2, "CONTINUOUS"); Pair(70, 0); Pair(3, "Solid line");
        Pair(72, 65); Pair(73, 0); Pair(40, 0); Pair(0, "ENDTAB");
        Table("STYLE", 1); Pair(0, "STYLE"); Pair(5, "11"); Pair(100, "AcDbSymbolTableRecord");
        Pair(100, "AcDbTextStyleTableRecord"); Pair(2, "STANDARD"); Pair(70, 0); Pair(40, 0.0);
        Pair(41, 1.0); Pair(50, 0.0); Pair(71, 0); Pair(42, 1.0); Pair(3, "Arial.ttf"); Pair(4, ""); Pair(0, "ENDTAB");
        // Layer "0" is always first, so the table count is the group layer count plus one.
        string[] layerTable = layers.Prepend("0").ToArray();
        Table("LAYER", layerTable.Length);
        foreach (string name in layerTable)
        {
            Pair(0, "LAYER"); Handle(); Pair(100, "AcDbSymbolTableRecord");
            Pair(100, "AcDbLayerTableRecord"); Pair(2, name); Pair(70, 0); Pair(62, 7); Pair(6, "CONTINUOUS");
        }
        Pair(0, "ENDTAB"); Table("BLOCK_RECORD", 2);
        foreach ((string id, string name) in new (string, string)[] { ("20", "*Model_Space"), ("21", "*Paper_Space") })
        {
            Pair(0, "BLOCK_RECORD"); Pair(5, id); Pair(100, "AcDbSymbolTableRecord");
            Pair(100, "AcDbBlockTableRecord"); Pair(2, name); Pair(70, 0);
        }
        Pair(0, "ENDTAB"); Pair(0, "ENDSEC");
        Pair(0, "SECTION"); Pair(2, "BLOCKS");
        foreach ((string id, string name) in new (string, string)[] { ("20", "*Model_Space"), ("21", "*Paper_Space") })
        {
            Pair(0, "BLOCK"); Handle(); Pair(330, id); Pair(100, "AcDbEntity");
            Pair(8, "0"); Pair(100, "AcDbBlockBegin"); Pair(2, name); Pair(70, 0);
            // The block name is repeated under code 3 with an empty code 1 path.
            Position(0, new Point3D(0, 0, 0)); Pair(3, name); Pair(1, "");
            Pair(0, "ENDBLK"); Handle(); Pair(330, id); Pair(100, "AcDbEntity");
            Pair(8, "0"); Pair(100, "AcDbBlockEnd");
        }
        Pair(0, "ENDSEC");
        Pair(0, "SECTION"); Pair(2, "ENTITIES");
    }

    private void Table(string name, int count) { Pair(0, "TABLE"); Pair(2, name); Handle(); Pair(100, "AcDbSymbolTable"); Pair(70, count); }
    /// <summary>
    /// Handles are uppercase hex with no padding, e.g. 0x100 gives "100".
    /// </summary>
    private void Handle() { Pair(5, (handle++).ToString("X", CultureInfo.InvariantCulture)); }
    /// <summary>
    /// Every value, including numbers, passes through invariant formatting and the non-ASCII
    /// escape.
    /// </summary>
    private void Pair(int code, object value) { string s = Convert.ToString(value, CultureInfo.InvariantCulture) ?? ""; output.WriteLine(code.ToString(CultureInfo.InvariantCulture)); output.WriteLine(Unicode(s)); }

    /// <summary>Escapes each non-ASCII UTF-16 code unit as \U+XXXX, leaving ASCII untouched.</summary>
    private static string Unicode(string text)
    {
        // Fast path: pure ASCII text is returned without allocating.
        if (text.AsSpan().IndexOfAnyInRange((char)0x80, char.MaxValue) < 0)
            return text;
        var b = new StringBuilder();
        foreach (char ch in text)
        {
            // Each UTF-16 unit is escaped alone, so a surrogate pair becomes two escapes; "é"
            // becomes \U+00E9.
            if (ch >= 0x80) b.Append("\\U+").Append(((int)ch).ToString("X4", CultureInfo.InvariantCulture));
            else b.Append(ch);
        }
        return b.ToString();
    }

    /// <summary>
    /// "R" formatting keeps doubles round-trippable; codes 10/20/30 shift by index, so index 2
    /// writes 12/22/32.
    /// </summary>
    private void Position(int index, Point3D p) { Pair(10 + index, p.X.ToString("R", CultureInfo.InvariantCulture)); Pair(20 + index, p.Y.ToString("R", CultureInfo.InvariantCulture)); Pair(30 + index, p.Z.ToString("R", CultureInfo.InvariantCulture)); }
    /// <summary>
    /// Any NaN or infinite coordinate drops the whole entity and counts one invalid item; this is
    /// also the per-entity cancellation point.
    /// </summary>
    private bool Valid(params Point3D[] points) { cancellation.ThrowIfCancellationRequested(); if (points.All(p => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z))) return true; Invalid++; return false; }
    /// <summary>
    /// Color 7 is set alongside a true color from the low 24 bits of Color; owner "20" is the model
    /// space record. Count rises only for entities actually written.
    /// </summary>
    private void Entity(string name, string subclass) { Pair(0, name); Handle(); Pair(330, "20"); Pair(100, "AcDbEntity"); Pair(8, Layer); Pair(62, 7); Pair(420, Color & 16777215); Pair(100, subclass); Count++; }

    public void Line(Point3D a, Point3D b)
    {
        if (!Valid(a, b))
            return;
        Entity("LINE", "AcDbLine"); Position(0, a); Position(1, b);
    }

    public void Point(Point3D p)
    {
        if (!Valid(p))
            return;
        Entity("POINT", "AcDbPoint"); Position(0, p);
    }

    public void Face(Point3D a, Point3D b, Point3D c, Point3D d)
    {
        if (!Valid(a, b, c, d))
            return;
        // The caller passes all four corners; a triangle needs a repeated corner.
        Entity("3DFACE", "AcDbFace"); Position(0, a); Position(1, b); Position(2, c); Position(3, d); Pair(70, 0);
    }

    /// <summary>MTEXT entity; <paramref name="text"/> is escaped for DXF here.</summary>
    public void Text(Point3D p, string text, double height = 1)
    {
        if (string.IsNullOrEmpty(text) || !Valid(p)) return;
        // Non-finite or non-positive heights fall back to 1.0.
        Entity("MTEXT", "AcDbMText"); Position(0, p); Pair(40, double.IsFinite(height) && height > 0 ? height : 1.0);
        // Backslash is doubled before braces are escaped, so the escapes added for braces are not
        // doubled again.
        Pair(71, 1); Pair(7, "STANDARD"); text = text.Replace("\\", "\\\\").Replace("{", "\\{").Replace("}", "\\}")
            .Replace("\r\n", "\n").Replace("\r", "\n").Replace("\n", "\\P").Replace("\0", "");
        text = Unicode(text);
        int offset = 0;
        // Text of 250 or more units goes out in 250-unit code 3 chunks, then the rest under code
        // 1; 600 units give 250, 250 and 100.
        while (text.Length - offset >= 250)
        {
            int take = 250;
            // Never split a surrogate pair across continuation groups.
            if (char.IsHighSurrogate(text[offset + take - 1])) take--;
            // Code 3 supports multiple continuation groups.
            Pair(3, text.Substring(offset, take));
            offset += take;
        }
        // The final code 1 group can be empty when the text length is an exact multiple of the
        // chunk size.
        Pair(1, text[offset..]);
    }

    public void Finish() { Pair(0, "ENDSEC"); Pair(0, "EOF"); output.Flush(); }
    public void Dispose() => output.Dispose();
}
