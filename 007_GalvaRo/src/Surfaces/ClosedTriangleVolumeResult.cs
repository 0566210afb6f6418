/*
 * Holds a closed triangle mesh's volume, area, face and component counts, and repair counts.
 */
using GarmeRen;

namespace GalvaRo.Surfaces;

public sealed record ClosedTriangleVolumeResult(double Volume, double Area, int Faces,
	int Components, int ReorientedFaces, int DuplicatesRemoved)
{
	public int ContactEdges { get; init; }
}
