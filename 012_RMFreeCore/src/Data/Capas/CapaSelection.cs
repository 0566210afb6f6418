using System.Data.Common;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Capas;

/// <summary>
/// Name is "table.column"; Expression is the quoted column under the R or C alias used in the
/// query.
/// </summary>
public sealed record CapaSelectionField(string Name, string Expression, DbColumnInfo Column);

public static class CapaSelection
{
    /// <summary>
    /// The last two operators take no right-hand value.
    /// </summary>
    public static IReadOnlyList<string> Operations { get; } = ["=", "<>", ">", ">=", "<", "<=", "LIKE", "NOT LIKE", "IS NULL", "IS NOT NULL"];
}
