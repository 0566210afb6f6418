namespace GalvaRo.Blocks;

/// <summary>Minimum dimensions applied after merging ore blocks.</summary>
public sealed record EconomicBlockMinimums(int X = 1, int Y = 1, int Z = 1, bool CreateWaste = true);
