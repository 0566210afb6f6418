using GarmeRen;

namespace GalvaRo.Points;

/// <summary>
/// A read point table with its field definitions and points, together with the number of
/// ignored text fields and of invalid coordinates.
/// </summary>
public sealed record PointTable(List<PointFieldDef> Fields, List<PointEntity> Points,
    int IgnoredTextFields, int InvalidCoordinates);
