/*
 * Data types for extending a route, built from stations with planar direction and grade.
 */
using GarmeRen;
using DalleTo;
namespace GalvaRo.Lines;

public record struct AlignmentStation(Point3D Point, double DirectionX, double DirectionY, double Grade);
public sealed record LinearRouteExtension(List<AlignmentStation> Stations, Point3D? CircleCenter,
    double SweepAngle, double StraightLength, int LastLegStartIndex = 0);
