/*
 * Summary figures for a drawn linear geometry: lengths and elevation.
 */
namespace GalvaRo.Lines;

public sealed record LinearGeometryDrawingInformation(double TotalLength, double LastSegmentLength, double Elevation);
