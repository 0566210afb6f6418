namespace QuavaRex.Dxf;

/// <summary>
/// Entities and Invalid count written and skipped items; the other two only count visible groups.
/// </summary>
public sealed record DxfExportReport(long Entities, long Invalid, long RasterGroups, long TexturedGroups)
{
    /// <summary>What the file lacks of the drawing: skipped items, and raster and textured groups whose
    /// images DXF does not carry. 015 shows the report when it is not 0.</summary>
    public long Count => Invalid + RasterGroups + TexturedGroups;
}
