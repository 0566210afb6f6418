/*
 * A display triangle with the index of its unit, a side-wall flag and one normal per corner.
 */
using GarmeRen;

namespace GalvaRo.Capas;

public readonly record struct CapaDisplayFace(CapaFace Face, int UnitIndex, bool IsSide, Point3D NormalA, Point3D NormalB, Point3D NormalC)
{
}
