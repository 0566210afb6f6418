using System.Data.OleDb;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

/// <summary>
/// Progress reported by the block-database converters.
/// </summary>
public sealed record BlockDatabaseConversionProgress(string Stage, long Copied, long Total);

/// <summary>
/// Result of a block-database conversion: the destination database, the number of copied rows and
/// the number of source rows that were omitted.
/// </summary>
public sealed record BlockDatabaseConversionResult(DbBlkInfo Destination, long Copied, long Omitted = 0);

/// <summary>
/// Result of truncating a block database to a fixed number of records.  <see cref="Total"/> is the
/// record count before the truncation and <see cref="Kept"/> is what remained.
/// </summary>
public sealed record BlockDatabaseTruncation(long Total, long Kept);
