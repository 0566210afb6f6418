using GarmeRen;

namespace GalvaRo.Blocks;

/// <summary>A block together with the grade and recoverable dry tonnes used by
/// the economic block grouping.</summary>
/// <param name="Block">Geometry of the block.</param>
/// <param name="Grade">Grade of the block (same unit as the cut-off).</param>
/// <param name="Tonnes">Recoverable dry tonnes of the block.</param>
public sealed record EconomicBlockInput(BlockEntity Block, double Grade, double Tonnes);
