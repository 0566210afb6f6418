/*
 * Holds the rows a legend's key is drawn from, and the order in which alphanumeric keys are
 * listed.
 */
using System.Globalization;

namespace RMFreeCore.Models;

/// <summary>Rows ready to draw a legend's key.</summary>
public sealed class LegendPreviewData
{
    public string Name { get; set; } = "";
    public bool IsNumeric { get; set; }
    public bool IsInterval { get; set; }
    public List<LegendPreviewRow> Rows { get; } = [];
}

public sealed class LegendPreviewRow
{
    public string Text { get; set; } = "";
    public int ColorArgb { get; set; }
    public bool IsNullValue { get; set; }
}

/// <summary>Orders alphanumeric legend keys: numbers by value first, then text ignoring case.</summary>
public sealed class LegendValueComparer : IComparer<string?>
{
    public static readonly LegendValueComparer Instance = new();

    /// <summary>
    /// Keys that parse as invariant numbers sort by value, ahead of all other keys, so "2" precedes
    /// "10" and both precede "A"; "1e3" counts as 1000. The remaining keys compare ordinally
    /// ignoring case, with null treated as "".
    /// </summary>
    public int Compare(string? x, string? y)
    {
        bool xn = double.TryParse(x, NumberStyles.Float, CultureInfo.InvariantCulture, out double a);
        bool yn = double.TryParse(y, NumberStyles.Float, CultureInfo.InvariantCulture, out double b);
        if (xn && yn) return a.CompareTo(b);
        if (xn != yn) return xn ? -1 : 1;
        return StringComparer.OrdinalIgnoreCase.Compare(x ?? "", y ?? "");
    }
}
