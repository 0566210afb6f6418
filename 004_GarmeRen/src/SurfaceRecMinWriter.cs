using System.Globalization;

namespace GarmeRen
{
    /// <summary>Streaming writer for the VB6 REC MIN surface format.</summary>
    public static class SurfaceRecMinWriter
    {
        /// <summary>
        /// Writes one "SUP" block per group: header, style, name and visibility, then one row of six
        /// coordinates (start, end) per segment. The file at path is replaced.
        /// </summary>
        public static void Write(SurfaceManager manager, IReadOnlyList<int> groups, string path,
                                 CancellationToken cancellation = default, IProgress<SurfaceExportProgress>? progress = null)
        {
            foreach (int index in groups)
                if (index < 0 || index >= manager.Groups.Count) throw new ArgumentException("InvalidGroup");
            var segments = groups.Select(g => manager.GetSegmentsOfGroup(g).ToArray()).ToArray();
            long total = segments.Sum(s => (long)s.Length), written = 0;
            using var writer = new StreamWriter(path, false, new System.Text.UTF8Encoding(false), 65536) { NewLine = "\r\n" };
            Span<char> row = stackalloc char[256];
            for (int i = 0; i < segments.Length; i++)
            {
                cancellation.ThrowIfCancellationRequested();
                var group = manager.Groups[groups[i]];
                writer.WriteLine("\"RecMin\",\"SUP\",2,4," + segments[i].Length.ToString(CultureInfo.InvariantCulture) + ",6");
                writer.WriteLine(string.Join(",", VbColor(group.ColorArgb), group.LineWidth, group.LineType, 0));
                Quoted(writer, group.Name ?? string.Empty);
                // The reader takes the visibility as text (TRUE/1/S/SI or FALSE/0/N/NO), so it is written as 1 or 0.
                writer.WriteLine(group.Visible ? ",0,0,1" : ",0,0,0");
                foreach (var segment in segments[i])
                {
                    cancellation.ThrowIfCancellationRequested();
                    int position = 0;
                    Point(row, ref position, segment.StartPoint);
                    Point(row, ref position, segment.EndPoint);
                    writer.Write(row[..(position - 1)]);
                    writer.WriteLine();
                    if (++written % 10000 == 0) progress?.Report(new SurfaceExportProgress(written, total));
                }
            }
            progress?.Report(new SurfaceExportProgress(written, total));
        }

        /// <summary>Swaps the red and blue bytes and drops alpha, as VB6 colours are stored.</summary>
        private static int VbColor(int argb) => ((argb >> 16) & 0xFF) | (argb & 0xFF00) | ((argb & 0xFF) << 16);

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
