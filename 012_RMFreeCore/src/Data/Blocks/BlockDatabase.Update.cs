namespace RMFreeCore.Data.Blocks;

/// <summary>Result of a formula calculation together with the field updates for each row.</summary>
public sealed record BlockDatabaseFormulaResult(
    BlockDatabaseUpdateResult Result,
    IReadOnlyDictionary<BlockDatabaseKey, IReadOnlyList<BlockDatabaseFieldUpdate>> Rows);
