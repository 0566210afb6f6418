using GarmeRen;

namespace GalvaRo.Boreholes;

/// <summary>
/// Parameters of a generated borehole grid.
///
/// The grid is described in its own local plane: E along the positive U axis, N along the perpendicular
/// V axis, both measured from <see cref="Origin"/>. The origin is normally set afterwards, with
/// <see cref="AtOrigin(Point3D)"/>.
/// </summary>
public sealed record DrillGridOptions
{
    /// <summary>How the rectangle is defined.</summary>
    public DrillGridMode Mode { get; init; }

    /// <summary>Grid (0, 0): the origin of the two axes.</summary>
    public Point3D Origin { get; init; }

    /// <summary>A second point on the grid's E axis, used to derive the grid's direction.</summary>
    public Point3D LastCollar { get; init; }

    /// <summary>Spacing between holes along E, in metres.</summary>
    public double StepE { get; init; } = 25.0;

    /// <summary>Spacing between holes along N. See <see cref="StepE"/>.</summary>
    public double StepN { get; init; } = 25.0;

    /// <summary>Elevation step between successive grid levels; zero (the default) keeps the grid flat.</summary>
    public double StepZ { get; init; }

    /// <summary>First step index along E.</summary>
    public int FromE { get; init; }

    /// <summary>First step index along N.</summary>
    public int FromN { get; init; }

    /// <summary>First step index along Z.</summary>
    public int FromZ { get; init; }

    /// <summary>Hole count in <see cref="DrillGridMode.Count"/>; the highest step index in E in Range.</summary>
    public int ToE { get; init; } = 4;

    /// <summary>Hole count in <see cref="DrillGridMode.Count"/>; the highest step index in N in Range.</summary>
    public int ToN { get; init; } = 4;

    /// <summary>Extent of the grid along Z; zero (the default) keeps the grid flat.</summary>
    public int ToZ { get; init; }

    /// <summary>Planar rotation of the grid about the origin's vertical, in degrees.</summary>
    public double Rotation { get; init; }

    /// <summary>How holes of alternate sections are offset.</summary>
    public DrillGridStagger Stagger { get; init; }

    /// <summary>True drills each section along E before stepping along N; false the reverse.</summary>
    public bool EastFirst { get; init; } = true;

    /// <summary>Number of sections.</summary>
    public int Sections { get; init; } = 2;

    /// <summary>Holes drilled per stop, each turned by <see cref="AngleIncrement"/> from the last.</summary>
    public int HolesPerSection { get; init; } = 1;

    /// <summary>The axis about which the holes of a stop are turned.</summary>
    public DrillGridAngle AngleAxis { get; init; }

    /// <summary>The angle step between holes of a stop, in degrees.</summary>
    public double AngleIncrement { get; init; }

    /// <summary>Azimuth of the holes, clockwise from grid north, in degrees.</summary>
    public double Azimuth { get; init; }

    /// <summary>Inclination of the holes, in degrees.</summary>
    public double Inclination { get; init; } = -90.0;

    /// <summary>Drilled length of each hole, in metres.</summary>
    public double Length { get; init; } = 100.0;

    /// <summary>The elevation a hole's drilled section is brought to, if any.</summary>
    public double? EndElevation { get; init; }

    /// <summary>Hole-name prefix.</summary>
    public string Prefix { get; init; } = "PLAN";

    /// <summary>How a hole is named.</summary>
    public DrillGridNaming Naming { get; init; }

    /// <summary>First number given by <see cref="DrillGridNaming.Sequential"/>.</summary>
    public int FirstNumber { get; init; } = 1;

    /// <summary>Digits the hole's sequential number is zero-padded to.</summary>
    public int NumberDigits { get; init; } = 4;

    /// <summary>Digits the hole's E is zero-padded to in coordinate names.</summary>
    public int EastDigits { get; init; } = 3;

    /// <summary>Digits the hole's N is zero-padded to in coordinate names. See <see cref="EastDigits"/>.</summary>
    public int NorthDigits { get; init; } = 3;

    /// <summary>Digits the collar elevation is zero-padded to in coordinate names.</summary>
    public int ElevationDigits { get; init; }

    /// <summary>
    /// Order of the coordinates in a coordinate-named hole – E, N and elevation ("ENZ", the default)
    /// or N, E and elevation ("NEZ").
    /// </summary>
    public string CoordinateOrder { get; init; } = "ENZ";

    /// <summary>The sector the hole belongs to, carried as metadata.</summary>
    public int Sector { get; init; }

    /// <summary>The priority of the holes, carried as metadata.</summary>
    public int Priority { get; init; } = 1;

    /// <summary>The category of the holes, carried as metadata.</summary>
    public int Category { get; init; }

    /// <summary>Whether grade control is applied.</summary>
    public bool GradeControl { get; init; }

    /// <summary>Returns a copy of these options with the origin set and the last collar 100 m east of it.</summary>
    public DrillGridOptions AtOrigin(Point3D point) =>
        this with { Origin = point, LastCollar = new Point3D(point.X + 100.0, point.Y, point.Z) };
}
