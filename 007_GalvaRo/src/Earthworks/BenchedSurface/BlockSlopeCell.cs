using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>Resultado de búsqueda con su pendiente local.</summary>
public readonly record struct BlockSlopeCell(BlockEntity Geometry, double? Angle);
