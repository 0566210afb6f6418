using RMFreeCore.Models;

namespace RMFreeCore.Data.Capas;

/// <summary>A row of IDCALCULOS: a layer calculation and the result variants (RR1..RR3) that exist.</summary>
public sealed record CapaCalculation(int Id, int SurfaceId, string Name,
    IReadOnlyDictionary<string, object?> Values, int[] AvailableVariants);

/// <summary>The source of a loaded layer group: a calculation's result variant in a database.</summary>
public sealed class CapaDataSourceContext
{
    public DbBlkInfo DatabaseInfo { get; set; } = new();
    public int CalculationId { get; set; }
    public string CalculationName { get; set; } = "";
    public int Variant { get; set; } = 1;
    public string? WhereClause { get; set; }
    /// <summary>Resolved result table (set when read).</summary>
    public string ResultTable { get; set; } = "";
    /// <summary>Resolved attribute table, "" when there is none (set when read).</summary>
    public string AttributeTable { get; set; } = "";
}
