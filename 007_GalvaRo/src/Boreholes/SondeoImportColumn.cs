using GarmeRen;

namespace GalvaRo.Boreholes;

/// <summary>Connects one source field with an assigned borehole semantic role.</summary>
public sealed class SondeoImportColumn
{
    /// <summary>Zero-based source column.</summary>
    public int Source { get; set; }
    /// <summary>Original source header.</summary>
    public string Original { get; set; } = "";
    /// <summary>Role assigned by automatic or user-confirmed mapping.</summary>
    public SondeoImportRole Role { get; set; }
    /// <summary>Panel variable name or audit name of an unknown column.</summary>
    public string Name { get; set; } = "";
    /// <summary>Data type used by the panel export.</summary>
    public BlockFieldType Type { get; set; }
    /// <summary>Whether an unknown column should be preserved.</summary>
    public bool Include { get; set; } = true;
    /// <summary>User-supplied unit for an unknown column.</summary>
    public string Unit { get; set; } = "";
    /// <summary>User-supplied description for an unknown column.</summary>
    public string Description { get; set; } = "";
    /// <summary>First non-empty value shown in preview.</summary>
    public string Example { get; set; } = "";
}
