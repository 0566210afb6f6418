/*
 * Records that carry the box generator's settings and results: size limits in world units with a
 * fill density for empty cells, amounts given as block count, tonnes and metal, and per-box
 * amounts split into grouped blocks, existing dilution and fictitious dilution, which the result
 * then sums over all boxes.
 */
using GarmeRen;

namespace GalvaRo.Blocks;

public sealed record EconomicBoxOptions(double MinimumX, double MaximumX, double MinimumY, double MaximumY, double Height, double FictitiousDensity)
{
    /// <summary>
    /// Defaults to true, so the final boxes are grown unless a caller turns this off.
    /// </summary>
    public bool OptimizeFinalSizes { get; init; } = true;
}

public sealed record EconomicBoxAmounts(long Blocks, double Tonnes, double Metal)
{
    /// <summary>
    /// Returns zero when there are no tonnes, so empty amounts never divide by zero.
    /// </summary>
    public double Grade => Tonnes > 0 ? Metal / Tonnes : 0;

    public static EconomicBoxAmounts operator +(EconomicBoxAmounts a, EconomicBoxAmounts b) =>
        new(a.Blocks + b.Blocks, a.Tonnes + b.Tonnes, a.Metal + b.Metal);
}

public sealed record EconomicMiningBox(int Number, Point3D Minimum, Point3D Maximum,
    long CoveredGroupedBlocks,
    EconomicBoxAmounts Grouped, EconomicBoxAmounts ExistingDilution, EconomicBoxAmounts FictitiousDilution)
{
    public double? InitialLevelZ { get; init; }

    public EconomicBoxAmounts Total => Grouped + ExistingDilution + FictitiousDilution;
}

public sealed record EconomicMiningBoxResult(List<EconomicMiningBox> Boxes,
    long GroupedBlocks, long CoveredGroupedBlocks, EconomicBoxAmounts UncoveredGrouped,
    double LevelOriginZ, double LevelHeight, bool SearchLimited)
{
    public double[] LevelOriginsZ { get; init; } = [];

    public int OptimizationSteps { get; init; }

    public bool FinalSizesOptimized { get; init; }

    public EconomicBoxAmounts Grouped => Sum(Boxes.Select(b => b.Grouped));

    public EconomicBoxAmounts ExistingDilution => Sum(Boxes.Select(b => b.ExistingDilution));

    public EconomicBoxAmounts FictitiousDilution => Sum(Boxes.Select(b => b.FictitiousDilution));

    public EconomicBoxAmounts Total => Grouped + ExistingDilution + FictitiousDilution;

    /// <summary>
    /// Starts from zero amounts, so a result without boxes sums to all zeros.
    /// </summary>
    private static EconomicBoxAmounts Sum(IEnumerable<EconomicBoxAmounts> values) =>
        values.Aggregate(new EconomicBoxAmounts(0, 0, 0), (a, b) => a + b);
}
