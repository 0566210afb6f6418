namespace GarmeRen;

using System.Linq;
using System.Text.Json.Serialization;
using System.Xml.Serialization;

/// <summary>
/// Defines a group of blocks that share total data and visual attributes.
/// </summary>
public class BlockGroup : IEntityGroup
{
    /// <summary>
    /// Internal display slice; never serialized.
    /// </summary>
    [XmlIgnore]
    [JsonIgnore]
    public BlockDisplaySlice? DisplaySlice { get; set; }

    /// <summary>
    /// Determines whether a block is within the group's display slice.
    /// Without a slice every block is displayed.
    /// </summary>
    public bool IsBlockDisplayed(BlockEntity block) =>
        DisplaySlice == null || DisplaySlice.Contains(block);

    // Identification and state attributes
    /// <summary>Indicates whether the group is active for processing and display.</summary>
    public bool Active { get; set; } = true;
    /// <summary>Indicates whether the group is visible in the viewport.</summary>
    public bool Visible { get; set; } = true;

    /// <summary>The short internal identifier of the block group.</summary>
    public string Name { get; set; } = string.Empty;
    /// <summary>A human-readable description of the block group's purpose.</summary>
    public string Description { get; set; } = string.Empty;
    /// <summary>Informational string detailing the group's source or import history.</summary>
    public string ImportInformation { get; set; } = string.Empty;

    /// <summary>The overall opacity factor for blocks in this group, between 0.0 (transparent) and 1.0 (opaque).</summary>
    public double Opacity { get; set; } = 1.0;
    
    /// <summary>Scales the effective displayed size of all blocks in this group.</summary>
    public double DrawSizePercent { get; set; } = 100.0;

    // Storage range in the master array
    /// <summary>The starting index of this group's blocks within the master block collection.</summary>
    public int StartIndex { get; set; }
    /// <summary>The number of blocks physically stored for this group.</summary>
    public int Count { get; set; }
    /// <summary>Logical flag indicating that this group has been deleted.</summary>
    public bool Deleted { get; set; }

    /// <summary>The default native solid color of the group's blocks as an encoded ARGB values.</summary>
    public int ColorArgb { get; set; }
    /// <summary>Global reference coordinate X for mapping the block group within data coordinates.</summary>
    public float OriginX { get; set; }
    /// <summary>Global reference coordinate Y for mapping the block group within data coordinates.</summary>
    public float OriginY { get; set; }
    /// <summary>Global reference coordinate Z for mapping the block group within data coordinates.</summary>
    public float OriginZ { get; set; }

    /// <summary>Geometric type definition for block representation (e.g., Cube=1).</summary>
    public int BlockType { get; set; }

    /// <summary>The data field schema definitions.</summary>
    public List<BlockFieldDef> Fields { get; set; } = [];

    /// <summary>Reference to the source context or study tables containing block property fields.</summary>
    [XmlIgnore]
    [JsonIgnore]
    public object? DataSourceContext { get; set; }

    // Coloring field settings
    /// <summary>Key name of the compiled database or table column used to evaluate colors.</summary>
    public string ColorFieldName { get; set; } = string.Empty;
    /// <summary>Name of the associated color legend generator palette.</summary>
    public string ColorLegendName { get; set; } = string.Empty;
    /// <summary>Determines whether minimum and maximum statistics for the coloring field have been computed.</summary>
    [XmlIgnore]
    [JsonIgnore]
    public bool ColorFieldHasStatistics { get; set; }
    /// <summary>Calculated minimum data boundary for the active coloring field variable.</summary>
    [XmlIgnore]
    [JsonIgnore]
    public double ColorFieldMinimum { get; set; }
    /// <summary>Calculated maximum data boundary for the active coloring field variable.</summary>
    [XmlIgnore]
    [JsonIgnore]
    public double ColorFieldMaximum { get; set; }

    /// <summary>
    /// Resolves the zero-based index of a property field definition by matching its identifier name.
    /// </summary>
    /// <param name="fieldName">The name of the field to find.</param>
    /// <returns>The integer index of the field, or -1 if not found.</returns>
    public int GetFieldIndex(string fieldName)
    {
        // The match ignores case, so two fields whose names differ only in case resolve to the
        // first one in list order.
        var field = Fields.FirstOrDefault(f => string.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase));
        // The stored Index of the definition is returned, not its position in Fields, so the two
        // can differ if the list is reordered or has gaps.
        return field?.Index ?? -1;
    }
}
