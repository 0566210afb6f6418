using GarmeRen;

namespace GalvaRo.Lines;

/// <summary>
/// Cara triangular que define la altura verticalizada de las líneas.
/// </summary>
public readonly record struct ProjectionFace(
    Point3D A,
    Point3D B,
    Point3D C);
