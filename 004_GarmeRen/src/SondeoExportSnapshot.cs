namespace GarmeRen;

/// <summary>Selected group settings and selected holes used to export a drillhole file.</summary>
public sealed class SondeoExportSnapshot
{
    /// <summary>Gets the individually selected drillhole group.</summary>
    public SondeoGroup Group { get; set; } = new();
    /// <summary>Gets selected holes.</summary>
    public List<Sondeo> Holes { get; set; } = new();
}
