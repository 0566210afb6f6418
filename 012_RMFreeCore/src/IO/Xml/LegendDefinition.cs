namespace RMFreeCore.IO.Xml;

/// <summary>A colour legend: numeric (items by lower bound) or alphanumeric (items by exact value).</summary>
public sealed class LegendDefinition
{
    public string? Name { get; set; } = "";
    public bool IsNumeric { get; set; }
    public bool IsInterval { get; set; }
    public int NullColor { get; set; } = System.Drawing.Color.Gray.ToArgb();
    /// <summary>Same value as NullColor.</summary>
    public int NullColorArgb { get => NullColor; set => NullColor = value; }
    public List<LegendItem> Items { get; set; } = [];
}

public sealed class LegendItem
{
    /// <summary>Lower bound of a numeric legend's item.</summary>
    public double? MinValue { get; set; }
    /// <summary>Key of an alphanumeric legend's item.</summary>
    public string? ExactValue { get; set; }
    public int ColorArgb { get; set; }
}

/// <summary>Name and kind of a legend, for lists.</summary>
public sealed class ColourLegendInfo
{
    public string? Name { get; set; } = "";
    /// <summary>"Numeric" or "Alphanumeric".</summary>
    public string Type { get; set; } = "";
    public bool IsInterval { get; set; }
}
