using System.Globalization;

namespace GarmeRen;

/// <summary>
/// Writer for the VB6 .T3 triangle format.
/// </summary>
public static class T3RecMinWriter
{
    /// <summary>
    /// Swaps the red and blue bytes and drops alpha; for example 0xFF112233 becomes 0x332211.
    /// </summary>
    private static int VbColor(int argb) => ((argb >> 16) & 0xFF) | (argb & 0xFF00) | ((argb & 0xFF) << 16);

    // Writes a double-quoted field, doubling any embedded quotation marks.
    private static void Quoted(StreamWriter writer, string value)
    {
        writer.Write('"');
        var rest = value.AsSpan();
        int quote;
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
        if (!value.TryFormat(row[position..], out var written, "R", CultureInfo.InvariantCulture)) throw new InvalidOperationException();
        position += written;
        row[position++] = ',';
    }

    /// <summary>
    /// Appends the integer in invariant culture followed by a comma; throws if the row buffer is
    /// too small.
    /// </summary>
    private static void Integer(Span<char> row, ref int position, int value)
    {
        if (!value.TryFormat(row[position..], out var written, provider: CultureInfo.InvariantCulture)) throw new InvalidOperationException();
        position += written;
        row[position++] = ',';
    }
}
