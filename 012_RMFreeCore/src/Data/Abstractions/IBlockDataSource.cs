/*
 * Defines how a block model table is read: rows are streamed to a callback, optionally filtered
 * and limited, or just counted.
 */
using System.Data;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Abstractions;

/// <summary>Reads the rows of a block model table.</summary>
public interface IBlockDataSource
{
    void ReadBlocks(DbBlkInfo tableInfo, Action<IDataRecord> onRow, string? whereClause = null, int? limit = null);

    void ReadBlocks(DbBlkInfo tableInfo, IEnumerable<string> fieldNames, Action<IDataRecord> onRow,
        string? whereClause = null, int? limit = null);

    int CountBlocks(DbBlkInfo tableInfo, string? whereClause = null);
}
