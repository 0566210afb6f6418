/*
 * Pairs a block key with the field values expected for that block, indexed by field name.
 */
namespace RMFreeCore.Data.Blocks;

public sealed record BlockDatabaseExpectedRow(
    BlockDatabaseKey Key,
    IReadOnlyDictionary<string, object> Values);
