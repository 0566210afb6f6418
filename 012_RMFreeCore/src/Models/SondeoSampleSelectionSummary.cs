/*
 * Calculate keeps distinct rows whose DepthFrom and DepthTo are finite numbers with To greater
 * than From. For each column flagged IsNumeric, it averages values weighted by interval thickness
 * over the whole span. It returns null when no row qualifies.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;

namespace RMFreeCore.Models;

/// <summary>
/// Thickness-weighted means for a selection of sample intervals.
/// </summary>
public sealed record SondeoSampleSelectionSummary(
    double From,
    double To,
    int SampleCount,
    IReadOnlyList<SondeoSampleSelectionSummary.Mean> Means)
{
    /// <summary>Gets the thickness of the covered interval.</summary>
    public double Thickness => To - From;

    /// <summary>Calculates thickness-weighted means from source table rows.</summary>
    public static SondeoSampleSelectionSummary? Calculate(IEnumerable<DataRow> selectedRows)
    {
        (DataRow Row, double From, double To, bool Valid)[] intervals = selectedRows
            .Distinct().Select(row =>
            {
                // Valid needs both depths to parse; an unparseable DepthTo leaves to at 0, so the
                // row fails.
                bool hasFrom = Number(row["DepthFrom"], out double from) && Number(row["DepthTo"], out _);
                Number(row["DepthTo"], out double to);
                return (Row: row, From: from, To: to, Valid: hasFrom && to > from);
            }).Where(r => r.Valid).ToArray();
        if (intervals.Length == 0) return null;
        // The weight divisor is the span, not the summed thickness, so gaps weigh zero. For 0–2 at
        // 10 and 4–6 at 20, total is 6 and the mean is 10.
        double from1 = intervals.Min(r => r.From), to = intervals.Max(r => r.To),
            total = to - from1;
        if (!double.IsFinite(total) || total <= 0) return null;

        List<Mean> means = new();
        foreach (DataColumn column in intervals[0].Row.Table!.Columns)
        {
            if (column.ColumnName is "DepthFrom" or "DepthTo" ||
                !Equals(column.ExtendedProperties["IsNumeric"], true)) continue;
            double sum = 0, compensation = 0;
            foreach (var interval in intervals)
            {
                // Unparseable or missing values count as 0 with full weight.
                double value, sample =
                    (Number(interval.Row[column], out value) ? value : 0) *
                    ((interval.To - interval.From) / total);
                // Kahan compensated summation limits rounding loss across many rows.
                double adjusted = sample - compensation, next = sum + adjusted;
                compensation = (next - sum) - adjusted;
                sum = next;
            }
            // Decimals is -1 when the column has no integer NumDecimals.
            int decimals = column.ExtendedProperties["NumDecimals"] is int n ? n : -1;
            means.Add(new Mean(column.ColumnName, column.Caption, sum, decimals));
        }
        return new SondeoSampleSelectionSummary(from1, to, intervals.Length, means);
    }

    private static bool Number(object? value, out double number)
    {
        number = 0;
        // Converts through invariant text and rejects null, DBNull, NaN and infinities.
        return value is not null and not DBNull && double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture),
            NumberStyles.Float, CultureInfo.InvariantCulture, out number) && double.IsFinite(number);
    }

    /// <summary>One formatted weighted mean.</summary>
    public sealed record Mean(string ColumnName, string Caption, double Value, int Decimals);
}
