namespace QuavaRex.Dxf;

/// <summary>
/// Entities and Invalid count written and skipped items; the other two only count visible groups.
/// </summary>
public sealed record DxfExportReport(long Entities, long Invalid, long RasterGroups, long TexturedGroups);
