namespace GarmeRen;

public sealed record BlockDisplaySlice(BlockSliceAxis Axis, double Coordinate, double Tolerance)
{
    /// <summary>
    /// Inclusive bound: a center exactly Tolerance away from Coordinate counts as inside the slice.
    /// </summary>
    public bool Contains(BlockEntity block) => Math.Abs(Position(block.Center, Axis) - Coordinate) <= Tolerance;
    /// <summary>
    /// Any axis other than X or Y reads Z.
    /// </summary>
    public static double Position(Point3D point, BlockSliceAxis axis) => axis switch { BlockSliceAxis.X => point.X, BlockSliceAxis.Y => point.Y, _ => point.Z };
}
/// <summary>
/// A mutable struct: changing a copy taken from a collection leaves the stored block unchanged.
/// </summary>
public struct BlockEntity
{
    public Point3D Center;
    public BlockPose? Pose;
    public float SizeX;
    public float SizeY;
    public float SizeZ;
    public int Idx;
    public int Idy;
    public int Idz;
    /// <summary>
    /// Zero-based index of the owning block group.
    /// </summary>
    public int GroupIndex;
    public int ColorArgb;
    public int Style;
    /// <summary>
    /// Default false makes a zero-initialised block active, with no constructor needed.
    /// </summary>
    private bool _inactive;
/// <summary>
/// Complete dynamic fields in declaration order; null entries mean empty values.
/// </summary>
public object?[] Values;
/// <summary>
/// Read only when HasColorValue is set; ColorTextValue takes precedence on export.
/// </summary>
public double ColorNumericValue;
public string? ColorTextValue;
public bool HasColorValue;
    public float LadoZUp;
    public float LadoZDown;
    /// <summary>
    /// Indicates that this block acts as a control used to define grade.
    /// </summary>
    public bool IsControlLey;
    /// <summary>
    /// Stored inverted so that a default block is active.
    /// </summary>
    public bool Active
    {
        readonly get => !_inactive;
        set => _inactive = !value;
    }
}
/// <summary>
/// Represents an individual metadata field inside a block group.
/// </summary>
public class BlockFieldDef
{
    /// <summary>
    /// Name of the field. Must be unique inside the group.
    /// </summary>
    public string Name { get; set; } = string.Empty;

    /// <summary>
    /// 0-based index mapping this field to the BlockEntity.Values array.
    /// </summary>
    public int Index { get; set; }

    /// <summary>
    /// Type of data stored in this field.
    /// </summary>
    public BlockFieldType DataType { get; set; }

    /// <summary>
    /// Whether this field should be visible in the UI properties panel.
    /// </summary>
    public bool IsVisible { get; set; } = true;

    /// <summary>
    /// Unit of measure (e.g., "g/cc", "%", "kg").
    /// </summary>
    public string Unit { get; set; } = string.Empty;

    /// <summary>
    /// Descriptor shown in the attribute dialog.
    /// </summary>
    public string Description { get; set; } = string.Empty;

    /// <summary>
    /// Identifies this attribute as the group's grade variable.
    /// </summary>
    public bool IsLey { get; set; }

    /// <summary>
    /// Identifies this attribute as the density variable.
    /// </summary>
    public bool IsPeso { get; set; }

    /// <summary>
    /// Identifies this attribute as the numerical representation of lithology codes.
    /// </summary>
    public bool IsLito { get; set; }

    /// <summary>
    /// Name of the source attribute used after point-to-block grade estimation and type 
    /// of calculation. Empty when the field is input or already calculated.
    /// </summary>
    public string CalculationSource { get; set; } = string.Empty;

    /// <summary>
    /// Name of the point attribute used as drilling-region key after point-to-block 
    /// grade estimation. Empty for attributes not obtained from points.
    /// </summary>
    public string CalculationRegion { get; set; } = string.Empty;

    /// <summary>
    /// Name of the utilized expression.
    /// </summary>
    public string CalculationMethod { get; set; } = string.Empty;

    /// <summary>
    /// Indicates if the values in the field must be treated as a percentage.
    /// </summary>
    public bool DisplayAsPercentage { get; set; }

    /// <summary>
    /// Date and time in ISO 8601 "O" format of the calculation. Empty for 
    /// attributes not created by a calculation.
    /// </summary>
    public string CalculationUtc { get; set; } = string.Empty;

    /// <summary>
    /// Number of elevations (Z) used to estimate the grade in a block.
    /// </summary>
    public int CalculationSubdivisions { get; set; }

    /// <summary>
    /// Shallow copy; every member is a string or value type, so the clone shares no mutable state.
    /// </summary>
    public BlockFieldDef Clone() => (BlockFieldDef)MemberwiseClone();
}
