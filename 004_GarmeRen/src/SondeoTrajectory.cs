using System.Linq;

namespace GarmeRen;

/// <summary>Calculates drillhole polylines from survey deviations.</summary>
public static class SondeoTrajectory
{
    /// <summary>
    /// Calculates the coordinates of each station: if the first explicit station starts at surface it
    /// is the first straight-leg origin; otherwise a surface origin is inserted and its point is
    /// left out of the result.
    /// </summary>
    public static List<Point3D> CalculateStationCoordinates(
        double x0, double y0, double z0,
        IReadOnlyList<SondeoDesviacion> stations)
    {
        if (stations.Count == 0)
            return new List<Point3D>();

        // When the first station is at depth 0 or less, it already marks the collar and is used as
        // given.
        if (stations[0].Distancia <= 0.0)
            return Calculate(x0, y0, z0, stations, includeDuplicateStations: true);

        // The inserted surface station copies the first station's direction, so the first leg goes
        // straight from the collar to that station.
        var withOriginStation = new List<SondeoDesviacion>
        {
            new SondeoDesviacion
            {
                Distancia = 0.0,
                Azimut = stations[0].Azimut,
                Inclinacion = stations[0].Inclinacion
            }
        };
        withOriginStation.AddRange(stations);

        // The collar point added by Calculate is skipped, so the result has one point per input
        // station.
        return Calculate(x0, y0, z0, withOriginStation, includeDuplicateStations: true)
            .Skip(1)
            .ToList();
    }

    /// <summary>
    /// Calculates hole path coordinates from deviation sampling stations.
    /// Each deviation sample is treated as a straight survey leg between two adjacent
    /// stations, using the mean azimuth and inclination of both stations.
    /// </summary>
    public static List<Point3D> Calculate(
        double x0,
        double y0,
        double z0,
        IReadOnlyList<SondeoDesviacion> deviations,
        bool includeDuplicateStations = false)
    {
        var coords = new List<Point3D>
        {
            new Point3D(x0, y0, z0)
        };

        // Fewer than two stations cannot form a leg, so only the collar is returned.
        if (deviations == null || deviations.Count < 2)
            return coords;

        for (int i = 1; i < deviations.Count; i++)
        {
            var startStation = deviations[i - 1];
            var endStation = deviations[i];

            double measuredInterval = endStation.Distancia - startStation.Distancia;
            var currentPoint = coords[coords.Count - 1];

            // When includeDuplicateStations is set, repeated or decreasing depths add a copy of
            // the current point, keeping the output aligned one-to-one with the stations.
            if (measuredInterval <= 0.0)
            {
                if (!includeDuplicateStations)
                    continue;

                // Zero-length leg: repeat the current position
                coords.Add(new Point3D(
                    currentPoint.X,
                    currentPoint.Y,
                    currentPoint.Z
                ));

                continue;
            }

            // The circular mean handles wrap-around: the mean of 350 and 10 is 0, not 180.
            double azimuthRad =
                CircularMean(startStation.Azimut, endStation.Azimut)
                * Math.PI / 180.0;

            // Inclination is averaged in a straight line; positive values raise Z, so downward
            // holes use negative angles.
            double inclinationRad =
                ((startStation.Inclinacion + endStation.Inclinacion) * 0.5)
                * Math.PI / 180.0;

            // For example, a 10 m leg at azimuth 90 and inclination 0 moves the point +10 in X
            // only.
            var nextPoint = new Point3D(
                currentPoint.X + measuredInterval * Math.Cos(inclinationRad) * Math.Sin(azimuthRad),
                currentPoint.Y + measuredInterval * Math.Cos(inclinationRad) * Math.Cos(azimuthRad),
                currentPoint.Z + measuredInterval * Math.Sin(inclinationRad));

            coords.Add(nextPoint);
        }

        return coords;
    }

    private static double Normalize360(double degrees)
    {
        degrees %= 360.0;
        return degrees < 0.0 ? degrees + 360.0 : degrees;
    }

    private static double CircularMean(double aDegrees, double bDegrees)
    {
        aDegrees = Normalize360(aDegrees);
        bDegrees = Normalize360(bDegrees);

        double aRad = aDegrees * Math.PI / 180.0;
        double bRad = bDegrees * Math.PI / 180.0;

        double x = Math.Cos(aRad) + Math.Cos(bRad);
        double y = Math.Sin(aRad) + Math.Sin(bRad);

        // Opposite bearings such as 0 and 180 cancel out and have no mean, so the first bearing is
        // used.
        if (Math.Abs(x) < 1e-12 && Math.Abs(y) < 1e-12)
            return aDegrees;

        return Normalize360(Math.Atan2(y, x) * 180.0 / Math.PI);
    }
}
