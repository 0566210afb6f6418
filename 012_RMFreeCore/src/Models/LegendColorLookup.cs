using System.Globalization;
using RMFreeCore.IO.Xml;

namespace RMFreeCore.Models;

/// <summary>
/// Colours values by a legend: a number takes the item with the highest MinValue at or below it,
/// a text the item whose ExactValue equals it (ignoring case); anything else the legend's NullColor.
/// </summary>
public sealed class LegendColorLookup
{
    private readonly LegendDefinition _legend;
    private readonly LegendItem[] _byLimit;
    private readonly Dictionary<string, int> _byText = new(StringComparer.OrdinalIgnoreCase);

    public LegendColorLookup(LegendDefinition legend)
    {
        _legend = legend ?? throw new ArgumentNullException(nameof(legend));
        _byLimit = [.. legend.Items.Where(i => i?.MinValue is { } v && !double.IsNaN(v)).OrderByDescending(i => i.MinValue!.Value)];
        foreach (var item in legend.Items)
            if (item?.ExactValue is { } key && !_byText.ContainsKey(key)) _byText.Add(key, item.ColorArgb);
    }

    /// <summary>A text legend looks the number up by its invariant text.</summary>
    public int Numeric(double value)
    {
        if (double.IsNaN(value)) return _legend.NullColor;
        if (!_legend.IsNumeric) return Text(value.ToString(CultureInfo.InvariantCulture));
        foreach (var item in _byLimit)
            if (value >= item.MinValue!.Value) return item.ColorArgb;
        return _legend.NullColor;
    }

    public int Text(string? value) =>
        value is not null && _byText.TryGetValue(value, out int color) ? color : _legend.NullColor;
}
