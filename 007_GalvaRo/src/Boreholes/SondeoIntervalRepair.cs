/*
 * Read accepts only non-warning OverlappingIntervals issues on the matching lithology or assay
 * file. It finds both rows, reads their From and To cells, and returns the pair only when the two
 * intervals partly overlap. Apply calls Read again, so it throws unless Read would succeed. It
 * then writes one shared boundary into the earlier row's To and the later row's From, and logs the
 * old values as a correction.
 */
using System.Globalization;
using GalvaRo.Blocks;
using GarmeRen;
using static GalvaRo.Blocks.BlockTableImport;

namespace GalvaRo.Boreholes;

/// <summary>Common boundary of a reported borehole interval overlap.</summary>
public sealed record SondeoOverlapPair(double PreviousFrom, double PreviousTo,
    double NextFrom, double NextTo, int FromColumn, int ToColumn);

/// <summary>Resolves one interval overlap within one borehole.</summary>
public static class SondeoIntervalRepair
{
    /// <summary>Returns the complete overlap or null when repair is not valid.</summary>
    public static SondeoOverlapPair? Read(SondeoImportFile file, SondeoImportIssue issue)
    {
        if (issue.Warning || issue.Code != "OverlappingIntervals" ||
            file.Kind != issue.File || file.Kind is not
            (SondeoImportKind.Lithology or SondeoImportKind.Assays)) return null;
        // Issue rows count from the file's start, so FirstDataRow is subtracted to get table
        // indexes.
        int previous = issue.RelatedRow - file.FirstDataRow, current = issue.Row - file.FirstDataRow;
        if (previous < 0 || previous >= file.Table.Rows.Count ||
            current < 0 || current >= file.Table.Rows.Count || previous == current) return null;
        // The first column mapped to the role is used, or -1 when none is mapped.
        int from = file.Columns.FirstOrDefault(c => c.Role == SondeoImportRole.From)?.Source ?? -1;
        int to = file.Columns.FirstOrDefault(c => c.Role == SondeoImportRole.To)?.Source ?? -1;
        if (from < 0 || to < 0 || !Number(Cell(file.Table.Rows[previous], from), out double a0) ||
            !Number(Cell(file.Table.Rows[previous], to), out double a1) ||
            !Number(Cell(file.Table.Rows[current], from), out double b0) ||
            !Number(Cell(file.Table.Rows[current], to), out double b1)) return null;
        // The check requires a partial overlap such as 0–10 followed by 8–15. A contained interval
        // like 2–5 inside 0–10 returns null.
        return a0 >= 0 && a0 < b0 && b0 < a1 && a1 < b1 ?
            new SondeoOverlapPair(a0, a1, b0, b1, from, to) : null;
    }

    /// <summary>Applies one boundary and records a reversible audit correction.</summary>
    public static void Apply(SondeoImportFile file, SondeoImportIssue issue, double boundary)
    {
        SondeoOverlapPair pair = Read(file, issue) ??
            throw new ArgumentException("OverlapNotRepairable");
        // In the 0–10 / 8–15 example, the boundary must lie within 8–10.
        if (!double.IsFinite(boundary) || boundary < pair.NextFrom || boundary > pair.PreviousTo)
            throw new ArgumentException("InvalidBoundary");
        int row = issue.RelatedRow - file.FirstDataRow, next = issue.Row - file.FirstDataRow;
        // Each row is copied, edited and assigned back, leaving the previous arrays untouched.
        string[] UPPER = (string[])file.Table.Rows[row].Clone(), lower = (string[])file.Table.Rows[next].Clone();
        string value = boundary.ToString("R", CultureInfo.InvariantCulture);
        UPPER[pair.ToColumn] = value; lower[pair.FromColumn] = value;
        file.Table.Rows[row] = UPPER; file.Table.Rows[next] = lower;
        // The original To and From values are stored, so the change can be reverted.
        file.Corrections.Add(new SondeoIntervalCorrection(issue.RelatedRow, issue.Row,
            issue.Hole, pair.PreviousTo, pair.NextFrom, boundary));
    }
}
