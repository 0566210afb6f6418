/*
 * Describes the inputs to a block import: an enum of roles a source column can be given, a
 * per-column mapping, and the opener settings. Each mapping pairs a source index and original name
 * with the chosen name, inclusion flag, unit, description, example value, field type and role.
 */
using GarmeRen;

namespace GalvaRo.Blocks;

/// <summary>
/// Column role selected by the user.
/// </summary>
public enum BlockImportRole
{
    Ignore,
    Position,
    X,
    Y,
    Z,
    DX,
    DY,
    DZ,
    Sizes,
    IndexX,
    IndexY,
    IndexZ,
    BlockIndexes,
    Weight,
    Lithology,
    Density,
    ExplicitAttribute
}

/// <summary>
/// A source column after format parsing and user mapping.
/// </summary>
public sealed class BlockImportColumn
{
    public int Source { get; set; }
    public string Original { get; set; } = "";
    public string Name { get; set; } = "";
    public bool Include { get; set; } = true;
    public string Unit { get; set; } = "";
    public string Description { get; set; } = "";
    public string Example { get; set; } = "";
    public BlockFieldType Type { get; set; }
    public BlockImportRole Role { get; set; }
}

/// <summary>
/// Explicit opener settings.
/// </summary>
public sealed class BlockImportSettings
{
    public string Name { get; set; } = "";
    public string Description { get; set; } = "";
    public BlockImportPosition Position { get; set; }
    /// <summary>
    /// Origin and Size each start as three NaN components, so an axis left unset stays NaN instead
    /// of reading as zero.
    /// </summary>
    public double[] Origin { get; set; } =
        [double.NaN, double.NaN, double.NaN];
    public double[] Size { get; set; } =
        [double.NaN, double.NaN, double.NaN];
    public bool PositiveIndices { get; set; } = true;
    public string WeightField { get; set; } = "";
    public string LithologyField { get; set; } = "";
    public string DensityField { get; set; } = "";
    public bool AllowIrregular { get; set; }
    public bool SkipInvalid { get; set; }
    public bool RequireModelFields { get; set; }
}
