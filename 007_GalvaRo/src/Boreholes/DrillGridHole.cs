using GarmeRen;

namespace GalvaRo.Boreholes;

/// <summary>
/// One hole of a drilled grid.
/// </summary>
/// <param name="Name">The hole's name.</param>
/// <param name="Collar">Where the hole is collared.</param>
/// <param name="Azimuth">Azimuth of the drilled hole, clockwise from grid north, in degrees.</param>
/// <param name="Inclination">Inclination of the drilled hole in degrees.</param>
/// <param name="Length">How far the hole is drilled, in metres.</param>
/// <param name="Section">The index of the section the hole belongs to.</param>
/// <param name="Issue">A problem noted against the hole, if any.</param>
public sealed record DrillGridHole(string Name, Point3D Collar, double Azimuth, double Inclination,
    double Length, int Section, string Issue = "");
