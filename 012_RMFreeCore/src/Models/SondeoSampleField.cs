/*
 * Describes one sample field: its display order, its source element or column, its unit and its
 * decimals (default 2), plus calculation and visibility flags that both default to true, and its
 * default and project legend names.
 */
namespace RMFreeCore.Models;

public sealed class SondeoSampleField
{
    public int Order { get; set; }

    public int? SourceElementId { get; set; }

    public string SourceColumnName { get; set; } = string.Empty;

    public string Name { get; set; } = string.Empty;

    public string Unit { get; set; } = string.Empty;

    public int NumDecimals { get; set; } = 2;

    public bool UseInCalculations { get; set; } = true;

    public bool IsVisible { get; set; } = true;

    public string DefaultLegendName { get; set; } = string.Empty;

    public string ProjectLegendName { get; set; } = string.Empty;
}
