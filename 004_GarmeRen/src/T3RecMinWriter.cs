/*
 * Writes the chosen triangle groups to a text file, replacing it, with CRLF line ends and UTF-8
 * without a byte-order mark. Write checks every group index first, then collects each group's
 * triangles so the total is known for progress reports. Each triangle row is built in a stack
 * buffer by Number and Integer, which append a value and a comma and advance a shared position.
 * Quoted writes text fields straight to the writer.
 */
using System.Globalization;

namespace GarmeRen;

/// <summary>
/// Writer for the VB6 .T3 triangle format.
/// </summary>
public static class T3RecMinWriter
{
    /// <summary>
    /// Writes one "T3" block per group: header, mesh type and colour, name and visibility, then one row per
    /// triangle with its three corners (in V0, V2, V1 order, as the reader swaps the last two back), its colour,
    /// its render colour and its texture (layer link, or texture name when it has one). The file at path is
    /// replaced.
    /// </summary>
    public static void Write(TriangleManager manager, IReadOnlyList<int> groups, string path,
                             CancellationToken cancellation = default, IProgress<T3ExportProgress>? progress = null)
    {
        // The indexes are checked before the file is opened, so a bad index leaves an existing
        // file untouched.
        foreach (int index in groups)
            if (index < 0 || index >= manager.Groups.Count) throw new ArgumentException("InvalidGroup");
        var triangles = groups.Select(g => manager.GetTrianglesOfGroup(g).ToArray()).ToArray();
        long total = triangles.Sum(t => (long)t.Length), written = 0;
        using var writer = new StreamWriter(path, false, new System.Text.UTF8Encoding(false), 65536) { NewLine = "\r\n" };
        // Number and Integer throw InvalidOperationException when a value no longer fits in these
        // 512 chars.
        Span<char> row = stackalloc char[512];
        for (int i = 0; i < triangles.Length; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            var group = manager.Groups[groups[i]];
            writer.WriteLine("\"RecMin\",\"T3\",2,4," + triangles[i].Length.ToString(CultureInfo.InvariantCulture) + ",12");
            writer.WriteLine(string.Join(",", group.MeshType, VbColor(group.ColorArgb), 0, 0));
            Quoted(writer, group.Name ?? string.Empty);
            writer.WriteLine(group.Visible ? ",0,0,#TRUE#" : ",0,0,#FALSE#");
            foreach (var triangle in triangles[i])
            {
                cancellation.ThrowIfCancellationRequested();
                int position = 0;
                Point(row, ref position, manager.Vertices[triangle.V0].Position);
                Point(row, ref position, manager.Vertices[triangle.V2].Position);
                Point(row, ref position, manager.Vertices[triangle.V1].Position);
                Integer(row, ref position, VbColor(triangle.ColorArgb));
                Integer(row, ref position, VbColor(triangle.RenderColorArgb));
                // Without a name, LayerLink ends the row with no trailing comma. With a name, the
                // comma after the render colour is kept and the quoted name follows, e.g.
                // ...,255,255,"Rock".
                if (string.IsNullOrEmpty(triangle.Marca))
                {
                    if (!triangle.LayerLink.TryFormat(row[position..], out var length, provider: CultureInfo.InvariantCulture)) throw new InvalidOperationException();
                    writer.Write(row[..(position + length)]);
                }
                else
                {
                    writer.Write(row[..position]);
                    Quoted(writer, triangle.Marca!);
                }
                writer.WriteLine();
                // The counter runs across groups and reports every 10000 rows: 25000 triangles
                // report at 10000 and 20000, then at 25000 below.
                if (++written % 10000 == 0) progress?.Report(new T3ExportProgress(written, total));
            }
        }
        // The final report is always sent, as (0, 0) when there are no triangles.
        progress?.Report(new T3ExportProgress(written, total));
    }

    /// <summary>
    /// Keeps the low 24 bits with red and blue swapped: 0xFF112233 becomes 0x332211.
    /// </summary>
    private static int VbColor(int argb) => ((argb >> 16) & 0xFF) | (argb & 0xFF00) | ((argb & 0xFF) << 16);

    // Writes a double-quoted field, doubling any embedded quotation marks.
    private static void Quoted(StreamWriter writer, string value)
    {
        writer.Write('"');
        var rest = value.AsSpan();
        int quote;
        // For example, a"b is written as "a""b".
        while ((quote = rest.IndexOf('"')) >= 0)
        {
            writer.Write(rest[..(quote + 1)]);
            writer.Write('"');
            rest = rest[(quote + 1)..];
        }
        writer.Write(rest);
        writer.Write('"');
    }

    private static void Point(Span<char> row, ref int position, Point3D point)
    {
        Number(row, ref position, point.X);
        Number(row, ref position, point.Y);
        Number(row, ref position, point.Z);
    }

    private static void Number(Span<char> row, ref int position, double value)
    {
        if (!double.IsFinite(value)) throw new ArgumentException("InvalidGeometry");
        // "R" with the invariant culture writes a round-trip value with a '.' decimal point; the
        // comma after it is always appended.
        if (!value.TryFormat(row[position..], out var written, "R", CultureInfo.InvariantCulture)) throw new InvalidOperationException();
        position += written;
        row[position++] = ',';
    }

    private static void Integer(Span<char> row, ref int position, int value)
    {
        if (!value.TryFormat(row[position..], out var written, provider: CultureInfo.InvariantCulture)) throw new InvalidOperationException();
        position += written;
        row[position++] = ',';
    }
}
