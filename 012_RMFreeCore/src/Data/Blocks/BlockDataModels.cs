using System.Data;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

/// <summary>A block's row as read from its table, by column name.</summary>
public sealed class BlockRow
{
    public Dictionary<string, object?> Values { get; } = new(StringComparer.OrdinalIgnoreCase);
}

/// <summary>A value to write to one block.</summary>
public sealed record BlockDatabaseFieldRow(BlockDatabaseKey Key, object? Value);

/// <summary>Rows matched by an SQL condition and rows changed.</summary>
public sealed record BlockDatabaseSqlResult(long Matched, int Affected)
{
    /// <summary>The rows written, as the SQL result messages show them.</summary>
    public string Message => Affected.ToString(System.Globalization.CultureInfo.CurrentCulture);
    /// <summary>A write that fails throws, so a result holds no errors.</summary>
    public string[] Errors { get; } = [];
    public int ErrorCount => Errors.Length;
    public bool Success => ErrorCount == 0;
}

/// <summary>Key range of blocks to read for mining.</summary>
public sealed record BlockMiningBounds(BlockDatabaseKey Minimum, BlockDatabaseKey Maximum);

/// <summary>The rows of a key range with every column, as read before mining.</summary>
public sealed record BlockMiningSnapshot(BlockDataSourceContext Context, DbColumnInfo[] Fields,
    Dictionary<BlockDatabaseKey, Dictionary<string, object?>> Rows);

/// <summary>Stope number, grade and tonnes to write to one block.</summary>
public sealed record BlockMiningAssignment(BlockDatabaseKey Key, int Stope, double Grade, double Tonnes)
{
    /// <summary>Values of a row to insert when the block has none yet.</summary>
    public Dictionary<string, object?>? InsertValues { get; init; }
}

/// <summary>Counts of a mining write and the rows as stored afterwards.</summary>
public sealed record BlockMiningWriteResult(int Inserted, int Updated, int AlreadyEqual,
    Dictionary<BlockDatabaseKey, Dictionary<string, object?>> Rows);

/// <summary>A block model held in memory, read as if it were a table.</summary>
public sealed class BlockDatabaseMemorySource(BlockInfo metadata, List<DbColumnInfo> columns, int count,
    Func<int, int, object?> value)
{
    public BlockInfo Metadata { get; } = metadata;
    public List<DbColumnInfo> Columns { get; } = columns;
    public int Count { get; } = count;

    /// <summary>A reader over every row with the given columns, in their order.</summary>
    public IDataReader OpenReader(IEnumerable<DbColumnInfo> selected)
    {
        int[] indexes = [.. selected.Select(c => Columns.FindIndex(x => x.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase)))];
        if (indexes.Contains(-1)) throw new ArgumentException("InvalidField");
        DataTable table = new();
        foreach (int i in indexes) table.Columns.Add(Columns[i].Name, Nullable.GetUnderlyingType(Columns[i].DataType) ?? Columns[i].DataType);
        for (int row = 0; row < Count; row++)
            table.Rows.Add([.. indexes.Select(i => value(row, i) ?? DBNull.Value)]);
        return table.CreateDataReader();
    }
}
