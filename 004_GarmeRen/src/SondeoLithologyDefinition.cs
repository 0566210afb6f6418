namespace GarmeRen;

/// <summary>Describes one lithology of the catalog used by a drillhole group.</summary>
public sealed class SondeoLithologyDefinition
{
    /// <summary>Gets or sets the identifier.</summary>
    public int Id { get; set; }
    /// <summary>Gets or sets the name.</summary>
    public string Name { get; set; } = "";
    /// <summary>Gets or sets the description.</summary>
    public string Description { get; set; } = "";
    /// <summary>Gets or sets the color argb.</summary>
    public int ColorArgb { get; set; }
}
