using System.Text.Json.Serialization;
using System.Xml.Serialization;

namespace GarmeRen;

/// <summary>Represents a named group of logical drillholes and the persisted settings used to draw them.</summary>
public class SondeoGroup : IEntityGroup
{
    /// <summary>Gets or sets the name of the represented item.</summary>
    public string Name { get; set; } = string.Empty;
    /// <summary>Gets or sets a value indicating whether the item is deleted.</summary>
    public bool Deleted { get; set; }
    /// <summary>Gets or sets the description.</summary>
    public string Description { get; set; } = string.Empty;
    /// <summary>Gets or sets the import information.</summary>
    public string ImportInformation { get; set; } = string.Empty;
    /// <summary>Gets or sets the color argb.</summary>
    public int ColorArgb { get; set; }
    /// <summary>Gets or sets the start index.</summary>
    public int StartIndex { get; set; }
    /// <summary>Gets or sets the number of items.</summary>
    public int Count { get; set; }
    /// <summary>Gets the persisted lithology catalog imported from the project database.</summary>
    public List<SondeoLithologyDefinition> LithologyCatalog { get; set; } = new();

    /// <summary>Gets or sets the data source profile used when reopening a project.</summary>
    [XmlIgnore, JsonIgnore]
    public object? DataSourceContext { get; set; }

    /// <summary>Gets or sets a value indicating whether active.</summary>
    public bool Active { get; set; } = true;
    /// <summary>Gets or sets a value indicating whether visible.</summary>
    public bool Visible { get; set; } = true;
    /// <summary>Gets the selected table select configuration.</summary>
    public SondeoTableSelection TableSelection { get; set; } = new();
    /// <summary>Gets or sets the collar radius.</summary>
    public double CollarRadius { get; set; } = 1.5;
    /// <summary>Gets or sets the color argb inicio.</summary>
    public int ColorArgbInicio { get; set; }
    /// <summary>Gets or sets a value indicating whether draw axis.</summary>
    public bool DrawAxis { get; set; } = true;
    /// <summary>Gets or sets a value indicating whether draw names.</summary>
    public bool DrawNames { get; set; } = true;
    /// <summary>Gets or sets a value indicating whether names at start.</summary>
    public bool NamesAtStart { get; set; }
    /// <summary>Gets or sets a value indicating whether names at both ends.</summary>
    public bool NamesAtBothEnds { get; set; }
    /// <summary>Returns the points where a hole name should be drawn.</summary>
    public System.Collections.Generic.IEnumerable<(Point3D Position, bool IsStart)> GetNameAnchors(Sondeo hole)
    {
        // Null or empty paths yield nothing, so callers never index into a missing polyline.
        var points = hole.Puntos3D;
        if (points == null || points.Count == 0) yield break;

        if (NamesAtBothEnds)
        {
            yield return (points[0], true);
            // A hole whose first and last points are equal gets only one label, so a single-point
            // path is never named twice.
            if (!points[0].Equals(points[^1])) yield return (points[^1], false);
            yield break;
        }

        // With neither both-ends nor start set, the single label goes at the last point and is
        // reported as not the start.
        yield return (NamesAtStart ? points[0] : points[^1], NamesAtStart);
    }
    /// <summary>Gets or sets a value indicating whether draw lithology.</summary>
    public bool DrawLithology { get; set; }
    /// <summary>Gets or sets a value indicating whether draw assays.</summary>
    public bool DrawAssays { get; set; }
    /// <summary>Gets or sets the zone select.</summary>
    public SondeoZoneSelection ZoneSelection { get; set; }
    /// <summary>Gets or sets a value indicating whether draw zone names.</summary>
    public bool DrawZoneNames { get; set; }
    /// <summary>Gets or sets the selected zones.</summary>
    public List<string> SelectedZones { get; set; } = new();
    /// <summary>Gets or sets the zone catalog.</summary>
    public List<SondeoZoneDefinition> ZoneCatalog { get; set; } = new();
    /// <summary>Gets or sets the lithology width.</summary>
    public double LithologyWidth { get; set; } = 5.0;

    /// <summary>Gets the slot selection and draw options for the right / outer assay bands.</summary>
    public SondeoAssayDisplaySettings RightAssayDisplay { get; set; } = new();

    /// <summary>Gets the slot selection and draw options for the optional left assay bands.</summary>
    public SondeoAssayDisplaySettings LeftAssayDisplay { get; set; } = new();

    /// <summary>
    /// Ensures the assay display settings exist and that radii and widths are positive.
    /// </summary>
    public void EnsureAssayDisplaySettings()
    {
        // Settings read from older or partial files may leave these null; they are recreated
        // before the radii are checked.
        RightAssayDisplay ??= new SondeoAssayDisplaySettings();
        LeftAssayDisplay ??= new SondeoAssayDisplaySettings();

        // NaN, infinity, zero and negative values all fall back to the defaults, so drawing code
        // can rely on a positive finite size.
        if (!double.IsFinite(CollarRadius) || CollarRadius <= 0.0)
            CollarRadius = 1.5;
        if (!double.IsFinite(RightAssayDisplay.FixedRadius) || RightAssayDisplay.FixedRadius <= 0.0)
            RightAssayDisplay.FixedRadius = 1.0;
        if (!double.IsFinite(LeftAssayDisplay.FixedRadius) || LeftAssayDisplay.FixedRadius <= 0.0)
            LeftAssayDisplay.FixedRadius = 1.0;

        // This is the same finite-and-positive test as above, written out with IsNaN and
        // IsInfinity.
        if (double.IsNaN(LithologyWidth) || double.IsInfinity(LithologyWidth) || LithologyWidth <= 0.0)
            LithologyWidth = 5.0;
    }

    /// <summary>Gets the project assay fields (this list defines names/order; values are stored per sample in SondeoIntervaloMulti).</summary>
    public List<SondeoAssayFieldDef> AssayFields { get; set; } = new();


    /// <summary>Gets or sets the colour field name 1.</summary>
    public string ColorFieldName1 { get; set; } = string.Empty;
    /// <summary>Gets or sets the colour legend name 1.</summary>
    public string ColorLegendName1 { get; set; } = string.Empty;
    /// <summary>Gets or sets the colour field name 2.</summary>
    public string ColorFieldName2 { get; set; } = string.Empty;
    /// <summary>Gets or sets the colour legend name 2.</summary>
    public string ColorLegendName2 { get; set; } = string.Empty;

    /// <summary>Definition of an assay field/variable for samples along drillholes.</summary>
    public class SondeoAssayFieldDef
    {
        /// <summary>Gets or sets the order value.</summary>
        public int Order { get; set; }
        /// <summary>Gets or sets the name of the item.</summary>
        public string Name { get; set; } = string.Empty;
        /// <summary>Gets or sets the unit.</summary>
        public string Unit { get; set; } = string.Empty;
        /// <summary>Gets or sets the description.</summary>
        public string Description { get; set; } = string.Empty;

        /// <summary>Header is numeric (decimal). Otherwise treated as categoric/text.</summary>
        public bool IsNumeric { get; set; }

        /// <summary>For numeric fields: number of decimals.</summary>
        public int NumDecimals { get; set; }

        /// <summary>Gets or sets a value indicating whether the field contributes to calculations.</summary>
        public bool UseInCalculations { get; set; } = true;

        /// <summary>Applies to all holes in the group. If false, draw nothing.</summary>
        public bool IsVisible { get; set; } = true;

        /// <summary>Gets or sets the identity of the columns assigned to this field.</summary>
        public string SelectionId { get; set; } = string.Empty;

        /// <summary>Gets or sets the name of the source column.</summary>
        public string SourceColumnName { get; set; } = string.Empty;

        /// <summary>Gets or sets the default interval legend name.</summary>
        public string DefaultLegendName { get; set; } = string.Empty;

        /// <summary>Gets or sets the identifier of the source element, if any.</summary>
        public int? SourceElementId { get; set; }
    }
}
