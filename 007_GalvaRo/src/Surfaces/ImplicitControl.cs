using GarmeRen;

namespace GalvaRo.Surfaces;

/// <summary>A point that the implicit field must honour. Controls from boreholes scale by their
/// distance to the nearest contact; manual ones do not.</summary>
public sealed record ImplicitControl(Point3D Position, ImplicitControlKind Kind, string Source,
    bool ScaleByContactDistance = true, double Confidence = 1);
