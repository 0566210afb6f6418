/*
 * Reads Access block tables by building one SELECT per call on an engine created from the table
 * info and disposed when the call ends. Both ReadBlocks overloads go through Read, which streams
 * each row to the callback. CountBlocks runs a COUNT(*) with the same optional where clause.
 */
using System.Data;
using RMFreeCore.Data.Abstractions;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks.Access;

/// <summary>
/// Reads block rows from an Access blocks file (MDB and MDBFREE); Access takes TOP n where the
/// servers take LIMIT.
/// </summary>
public sealed class AccessBlockDataSource : IBlockDataSource
{
    public void ReadBlocks(DbBlkInfo tableInfo, Action<IDataRecord> onRow, string? whereClause = null, int? limit = null) =>
        Read(tableInfo, null, onRow, whereClause, limit);

    public void ReadBlocks(DbBlkInfo tableInfo, IEnumerable<string> fieldNames, Action<IDataRecord> onRow,
        string? whereClause = null, int? limit = null)
    {
        ArgumentNullException.ThrowIfNull(fieldNames, nameof(fieldNames));
        Read(tableInfo, fieldNames, onRow, whereClause, limit);
    }

    private static void Read(DbBlkInfo tableInfo, IEnumerable<string>? fieldNames, Action<IDataRecord> onRow,
        string? whereClause, int? limit)
    {
        ArgumentNullException.ThrowIfNull(tableInfo, nameof(tableInfo));
        ArgumentNullException.ThrowIfNull(onRow, nameof(onRow));
        // A limit of zero or less returns before any engine is created, so the callback never
        // runs; a null limit reads every row.
        if (limit is <= 0) return;
        using IDatabaseEngine engine = DatabaseEngineFactory.Create(tableInfo);
        string fields = "*";
        if (fieldNames is not null)
        {
            // Blank names are dropped and duplicates that differ only in case are merged; if none
            // remain, the call throws rather than falling back to *.
            var names = fieldNames.Where(n => !string.IsNullOrWhiteSpace(n)).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
            if (names.Count == 0) throw new ArgumentException("At least one field must be specified.", nameof(fieldNames));
            fields = string.Join(", ", names.Select(engine.EscapeIdentifier));
        }
        // For example, limit 10 with fields X and Y gives SELECT TOP 10 X, Y FROM the escaped
        // table name.
        string query = "SELECT " + (limit.HasValue ? $"TOP {limit.Value} " : "") + fields +
            " FROM " + engine.EscapeIdentifier(tableInfo.NombreTablaBlks);
        if (!string.IsNullOrWhiteSpace(whereClause)) query += " WHERE " + whereClause;
        using IDataReader reader = engine.ExecuteReader(query);
        while (reader.Read()) onRow(reader);
    }

    public int CountBlocks(DbBlkInfo tableInfo, string? whereClause = null)
    {
        ArgumentNullException.ThrowIfNull(tableInfo, nameof(tableInfo));
        using IDatabaseEngine engine = DatabaseEngineFactory.Create(tableInfo);
        string query = "SELECT COUNT(*) FROM " + engine.EscapeIdentifier(tableInfo.NombreTablaBlks);
        if (!string.IsNullOrWhiteSpace(whereClause)) query += " WHERE " + whereClause;
        object? result = engine.ExecuteScalar(query);
        // A null or DBNull scalar counts as zero.
        return result is null or DBNull ? 0 : Convert.ToInt32(result);
    }
}
