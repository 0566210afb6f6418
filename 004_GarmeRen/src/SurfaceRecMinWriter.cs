using System.Globalization;

namespace GarmeRen
{
    /// <summary>Streaming writer for the VB6 REC MIN surface format.</summary>
    public static class SurfaceRecMinWriter
    {
        private static void Point(Span<char> row, ref int position, Point3D point)
        {
            Number(row, ref position, point.X);
            Number(row, ref position, point.Y);
            Number(row, ref position, point.Z);
        }

        /// <summary>
        /// Appends the value in round-trip ("R") invariant format followed by a comma; NaN or
        /// infinity throws. The buffer must be large enough or an InvalidOperationException is
        /// thrown.
        /// </summary>
        private static void Number(Span<char> row, ref int position, double value)
        {
            if (!double.IsFinite(value)) throw new ArgumentException("InvalidGeometry");
            if (!value.TryFormat(row[position..], out var written, "R", CultureInfo.InvariantCulture)) throw new InvalidOperationException();
            position += written;
            row[position++] = ',';
        }

        /// <summary>
        /// Writes the value in double quotes and doubles any embedded quotes, so a"b becomes
        /// "a""b".
        /// </summary>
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
    }
}
