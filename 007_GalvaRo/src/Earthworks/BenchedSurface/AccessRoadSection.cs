using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>
/// An optional horizontal access-road connection at one end of a bench-toe
/// section, given by its outer and inner anchor points together with the
/// generation side and the road side.
/// </summary>
public sealed record AccessRoadSection(
    Point3D Outer,
    Point3D Inner,
    GenerationSide GenerationSide,
    GenerationSide RoadSide);
