/*
 * Copies a samples table and adds cell-valued columns showing which lithology and zone intervals
 * overlap each sample's depth range. Read turns lithology and zone rows into intervals, skipping
 * rows that Depth rejects. For each sample, MakeCell turns the overlapping intervals into bands
 * expressed as fractions of the sample's length, with a tooltip listing each interval's range. The
 * combined lithology column goes first, followed by one column per zone.
 */
using System.Data;
using System.Drawing;
using System.Globalization;

namespace RMFreeCore.Models;

public static class SondeoCombinedSamples
{
    public static DataTable Build(DataTable samples, DataTable lithology, DataTable zones)
    {
        var result = samples.Copy();
        var lith = Read(lithology, "Lithology", true).OrderBy(i => i.From).ToArray();
        // Running maximum of To over the From-sorted lithology, so the search below stays correct
        // even when intervals overlap or nest. For example, To values 5, 3, 8 give an envelope of
        // 5, 5, 8.
        var envelope = new double[lith.Length];
        for (int i = 0; i < envelope.Length; i++) envelope[i] = Math.Max(i == 0 ? double.NegativeInfinity : envelope[i - 1], lith[i].To);
        var zoneIntervals = Read(zones, "Zone", false).OrderBy(i => i.From).ToArray();
        var combined = MakeColumn("CombinedLithology", "Lithology", 0, "");
        var zoneColumns = zoneIntervals.Select((z, i) => MakeColumn("CombinedZone" + i, z.Name, i + 1, Describe(z))).ToArray();
        foreach (DataRow row in result.Rows)
        {
            // Every row gets empty cells first, so rows with invalid depths still hold a Cell
            // instead of DBNull.
            row[combined] = new Cell([], "");
            foreach (var c in zoneColumns) row[c] = new Cell([], "");
            if (!Depth(row, out var from, out var to)) continue;
            var matches = new List<Interval>();
            int idx = 0, step = envelope.Length;
            // Binary search for the first index whose envelope exceeds the sample's top, since
            // every earlier interval ends at or above it. With envelope 5, 5, 8 and from = 5, idx
            // is 2.
            while (idx < step) { int half = idx + (step - idx) / 2; if (envelope[half] <= from) idx = half + 1; else step = half; }
            // Because the list is sorted by From, the scan stops at the first interval starting at
            // or below the sample's base.
            for (int i = idx; i < lith.Length && lith[i].From < to; i++) if (lith[i].To > from) matches.Add(lith[i]);
            row[combined] = MakeCell(matches, from, to, false);
            for (int i = 0; i < zoneIntervals.Length; i++)
            {
                var z = zoneIntervals[i];
                // A zone produces a single full-width band when it overlaps the sample at all,
                // otherwise an empty cell.
                row[zoneColumns[i]] = MakeCell(z.From < to && z.To > from ? [z] : [], from, to, true);
            }
        }
        return result;

        DataColumn MakeColumn(string name, string caption, int ordinal, string tooltip)
        {
            // Appends underscores until the name is unused, so "CombinedZone0" becomes
            // "CombinedZone0_" if the former already exists.
            for (; result.Columns.Contains(name); name += "_") { }
            var c = result.Columns.Add(name, typeof(Cell));
            c.Caption = caption;
            c.ExtendedProperties["IntervalColor"] = true;
            c.ExtendedProperties["Tooltip"] = tooltip;
            c.SetOrdinal(ordinal);
            return c;
        }
    }

    public sealed record Band(double Start, double End, string Label, int ColorArgb);
    public sealed record Cell(IReadOnlyList<Band> Bands, string Tooltip)
    {
        /// <summary>
        /// Zone bands carry empty labels, so a zone cell prints as an empty string.
        /// </summary>
        public override string ToString() => string.Join(" / ", Bands.Select(b => b.Label).Distinct());
    }

    private static Cell MakeCell(IEnumerable<Interval> matches, double from, double to, bool zone)
    {
        var items = matches.ToArray();
        // Lithology bands are clipped to the sample and scaled to 0–1. A sample from 10 to 20 with
        // an interval from 15 to 30 gives a band from 0.5 to 1.0. Depth guarantees that to > from,
        // so the division is never by zero.
        return new Cell(items.Select(i => new Band(zone ? 0 : (Math.Max(from, i.From) - from) / (to - from), zone ? 1 : (Math.Min(to, i.To) - from) / (to - from), zone ? "" : i.Name, i.Color)).ToArray(), string.Join(Environment.NewLine, items.Select(Describe)));
    }

    private static string Describe(Interval i) => $"{i.Name}: {i.From.ToString("0.###", CultureInfo.CurrentCulture)} – {i.To.ToString("0.###", CultureInfo.CurrentCulture)} m";

    private sealed record Interval(double From, double To, string Name, int Color);

    private static IEnumerable<Interval> Read(DataTable table, string name, bool color)
    {
        foreach (DataRow row in table.Rows)
            if (Depth(row, out var from, out var to))
                yield return new Interval(from, to, Convert.ToString(row[name]) ?? "", color ? row.IsNull("ColorArgb") ? -1 : LithologyColor(Convert.ToInt32(row["ColorArgb"])) : -4596501);
    }

    private static bool Depth(DataRow row, out double from, out double to)
    {
        from = to = 0;
        if (row.IsNull("DepthFrom") || row.IsNull("DepthTo")) return false;
        from = Convert.ToDouble(row["DepthFrom"]); to = Convert.ToDouble(row["DepthTo"]);
        // Rejects NaN, infinite, zero-length and reversed ranges.
        return double.IsFinite(from) && double.IsFinite(to) && to > from;
    }

    private static int LithologyColor(int value)
    {
        // Tabla legacy Geology de Recmin: en Access el COLOUR es OLE_COLOR
        // (B+G+R ≤ 0x00FFFFFF). Cualquier bit en 24-31 descarta un OLE_COLOR,
        // así que ese valor se toma como ARGB tal cual.
        return (value & ~0xFFFFFF) != 0 ? value : ColorTranslator.FromOle(value).ToArgb();
    }
}
