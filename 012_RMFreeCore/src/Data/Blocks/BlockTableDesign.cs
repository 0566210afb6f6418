/*
 * Describes a block table for design work: index definitions, and a snapshot of a source table
 * holding metadata, columns, indexes, row count, fingerprint and native column text. It also holds
 * an editable field with an OriginalName beside its Name, defaulting to type "Keep", length 255,
 * precision 18 and scale 4.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

public sealed record BlockTableIndex(string Name, string[] Columns, bool Unique, bool Primary,
    bool Simple, string NativeDefinition = "", string Method = "BTREE");
public sealed record BlockTableSnapshot(DbBlkInfo Source, BlockInfo Metadata, DbColumnInfo[] Columns,
    BlockTableIndex[] Indexes, long Rows, string Fingerprint, Dictionary<string,string> NativeColumns);

public sealed class BlockTableField
{
    public string Name { get; set; } = "";
    public string Type { get; set; } = "Keep";
    public int Length { get; set; } = 255;
    public int Precision { get; set; } = 18;
    public int Scale { get; set; } = 4;
    public bool Indexed { get; set; }
    public bool Delete { get; set; }
    public string? OriginalName { get; set; }
}
