using System.Collections.Generic;
using GarmeRen;

namespace GalvaRo.Blocks;

/// <summary>Result of the economic block grouping.</summary>
/// <param name="Blocks">The ore blocks (initial ore and added waste), in input order.</param>
/// <param name="InitialOre">Number of input blocks with a grade above the cut-off.</param>
/// <param name="AddedWaste">Number of waste blocks absorbed by the grouping.</param>
/// <param name="Cycles">Number of passes over the three axes.</param>
/// <param name="Volume">Combined volume.</param>
/// <param name="Tonnes">Combined dry tonnes.</param>
/// <param name="MeanGrade">Tonnage-weighted mean grade, when applicable.</param>
public sealed record EconomicBlockResult(
    List<BlockEntity> Blocks, int InitialOre, int AddedWaste, int Cycles,
    double Volume, double Tonnes, double MeanGrade)
{
    /// <summary>
    /// Per-block details of waste produced by the minimum-thickness handling; left empty when that
    /// step does not run.
    /// </summary>
    public List<EconomicBlockInput> CreatedWaste { get; init; } = new();

    /// <summary>
    /// Count of ore blocks removed by the minimum-thickness handling; zero when that step does not
    /// run.
    /// </summary>
    public int ExcludedOre { get; init; }

    public bool MissingWasteReference { get; init; }
}
