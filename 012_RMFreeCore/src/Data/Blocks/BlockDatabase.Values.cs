namespace RMFreeCore.Data.Blocks;

/// <summary>One grid record after table-name resolution, ready for the insert adapter.</summary>
public sealed record BlockDatabaseInsertRow(BlockDatabaseKey Key, IReadOnlyDictionary<string, object?> Values);

/// <summary>
/// Accounting for an insertion: requested, inserted, updated and skipped records, records outside the
/// filter, records that were already equal and repeated records.
/// </summary>
public sealed record BlockDatabaseInsertResult(int Requested, int Inserted, int Updated, int Skipped, int OutsideFilter,
    int AlreadyEqual, int Repeated);

/// <summary>Progress for long block-grid insert jobs.</summary>
public readonly record struct BlockDatabaseInsertProgress(
    string Stage,
    int Processed,
    int Total,
    int Inserted = 0,
    int Updated = 0);

/// <summary>Raised when a field value cannot be interpreted for insertion.</summary>
public sealed class BlockDatabaseInsertValueException(
    string field,
    BlockDatabaseKey key,
    string reason,
    Exception? inner = null) : ArgumentException(reason, inner)
{
    /// <summary>
    /// The field name lives here only, because the base is built from the reason and inner
    /// exception alone, so ParamName stays null and Message carries just the reason text.
    /// </summary>
    public string Field { get; } = field;
    /// <summary>
    /// Key names the grid record whose value failed, letting a caller report or skip that record.
    /// </summary>
    public BlockDatabaseKey Key { get; } = key;
}
