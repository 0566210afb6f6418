/*
 * Immutable records describing a grade control query with filter and ordering options, the rows it
 * returns, and deposit provisioning results and entries; each row can yield one of its coordinates
 * picked by an axis letter.
 */
using System;

namespace RMFreeCore.Data.Factory;

public sealed record GradeControlQuery
{
    public bool Grouped { get; init; }
    public GradeControlOrder Order { get; init; } = GradeControlOrder.ZN;
    public int? LastCount { get; init; }
    public int Category { get; init; }
    public bool? Planned { get; init; }
    public int? SectorId { get; init; }
    public int? GroupId { get; init; }
    public int? ZoneId { get; init; }
    public string Section { get; init; }
    public bool Selection { get; init; }
    public string Search { get; init; } = "";
}

public sealed record GradeControlRow(int Id, string Name, double? East, double? North, double? Elevation)
{
    /// <summary>
    /// Only uppercase 'E', 'N' and 'Z' map to East, North and Elevation; any other character,
    /// including lowercase, throws, while an unset coordinate comes back as null.
    /// </summary>
    public double? Coordinate(char axis) => axis switch
    {
        'E' => East,
        'N' => North,
        'Z' => Elevation,
        _ => throw new ArgumentOutOfRangeException(nameof(axis))
    };
}

public sealed record DepositProvisionResult(string Name, bool Created, bool CopiedFree);

public sealed record FreeDepositEntry(string Name, string FilePath);
