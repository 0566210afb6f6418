/*
 * Converts a polyline of 3D points into survey stations (depth, azimuth, inclination) so that each
 * segment's direction is the midpoint of its two end stations. It drops adjacent duplicates and
 * measures each segment. It then searches for a starting azimuth and inclination that keep every
 * derived station in range. Finally it replays the stations through SondeoTrajectory.Calculate and
 * rejects the survey if the replay misses any source point.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarmeRen;

public static class SondeoSurveyFromPoints
{
    public static List<SondeoDesviacion> Build(IReadOnlyList<Point3D> source)
    {
        var points = new List<Point3D>();
        foreach (Point3D p in source)
        {
            // Only adjacent repeats are dropped; a point revisited later still yields a segment.
            if (points.Count == 0 || !points[^1].Equals(p)) points.Add(p);
        }

        // Fewer than two distinct points give an empty survey, not an error.
        if (points.Count < 2) return new List<SondeoDesviacion>();
        var segments = new List<(double Len, double Az, double Inc, bool Horizontal)>();
        foreach ((Point3D a, Point3D b) in points.Zip(points.Skip(1)))
        {
            // dy holds the X difference and dx the Y difference, so azimuth runs from +Y toward
            // +X: a step of (0,10,0) gives length 10, azimuth 0, inclination 0.
            double dy = b.X - a.X, dx = b.Y - a.Y, dz = b.Z - a.Z;
            double len = Math.Sqrt(dy * dy + dx * dx + dz * dz);
            if (!double.IsFinite(len) || len <= 0) throw new ArgumentException("InvalidCoordinates");
            // True for practically vertical segments, whose azimuth adds no constraint below.
            bool horizontal = Math.Sqrt(dy * dy + dx * dx) <= len * 1e-12;
            segments.Add((len,
                Normalize(Math.Atan2(dy, dx) * 180 / Math.PI),
                Math.Asin(Math.Clamp(dz / len, -1, 1)) * 180 / Math.PI,
                horizontal));
        }

        // Station k's inclination is phi + sign * (first inclination); aLo..aHi gathers the first
        // inclinations that keep every station within ±90.
        double aLo = -90, aHi = 90, phi = 0;
        double gamma = 0;
        double sign = 1;
        List<(double Lo, double Hi)> admissible = [(0, 360)];
        foreach (var seg in segments)
        {
            if (!seg.Horizontal)
            {
                double raw = Normalize(sign * (seg.Az - gamma));
                // The first azimuth must lie strictly within 90° of raw; a range crossing 0 or 360
                // is split in two.
                double lo = raw - 90 + 1e-8, hi = raw + 90 - 1e-8;
                (double Lo, double Hi)[] allowed = lo < 0
                    ? new[] { (0.0, hi), (lo + 360, 360.0) }
                    : hi > 360 ? new[] { (lo, 360.0), (0.0, hi - 360) }
                    : new[] { (lo, hi) };
                admissible = admissible
                    .SelectMany(r => allowed,
                        (r, a) => (L: r.Lo, H: r.Hi, A: a.Lo, B: a.Hi))
                    .Select(a => (Lo: Math.Max(a.L, a.A), Hi: Math.Min(a.H, a.B)))
                    .Where(a => a.Lo <= a.Hi)
                    .Select(a => (a.Lo, a.Hi))
                    .ToList();
            }
            gamma = Normalize(2 * seg.Az - gamma);
            phi = 2 * seg.Inc - phi;
            sign = -sign;
            aLo = Math.Max(aLo, sign == 1 ? -90 - phi : phi - 90);
            aHi = Math.Min(aHi, sign == 1 ? 90 - phi : phi + 90);
        }

        if (aLo > aHi + 1e-9 || admissible.Count == 0) throw new ArgumentException("UnrepresentableSurvey");

        // Math.Max stops Clamp throwing when aHi sits just below aLo within tolerance.
        double inc = Math.Clamp(segments[0].Inc, aLo, Math.Max(aLo, aHi));
        // Picks the admissible azimuth nearest the first segment's by circular distance.
        double az = admissible
            .Select(r => Math.Clamp(segments[0].Az, r.Lo, r.Hi))
            .OrderBy(a => Math.Abs(Math.IEEERemainder(a - segments[0].Az, 360)))
            .First();
        double depth = 0;
        var result = new List<SondeoDesviacion> { new() { Distancia = 0, Azimut = Normalize(az), Inclinacion = inc } };
        foreach ((double len, double azi, double dip, _) in segments)
        {
            depth += len;
            // Reflecting through the segment value makes it the midpoint of its two stations.
            az = Normalize(2 * azi - az);
            inc = Math.Clamp(2 * dip - inc, -90, 90);
            result.Add(new SondeoDesviacion { Distancia = depth, Azimut = az, Inclinacion = inc });
        }

        // Validate the produced survey geometrically: it must reproduce the
        // source within numerical noise.
        var round = SondeoTrajectory.Calculate(points[0].X, points[0].Y, points[0].Z, result, false);
        // The tolerance is 1e-6 up to depth 1000, then depth * 1e-9, e.g. 1e-5 at depth 10000.
        if (round.Count != points.Count
            || round.Zip(points).Any(p => Math.Sqrt(
                Math.Pow(p.First.X - p.Second.X, 2) + Math.Pow(p.First.Y - p.Second.Y, 2) + Math.Pow(p.First.Z - p.Second.Z, 2))
                    > Math.Max(1e-6, depth * 1e-9)))
            throw new ArgumentException("UnrepresentableSurvey");

        return result;
    }

    private static double Normalize(double a)
    {
        // Maps any angle into [0, 360): -30 becomes 330.
        return (a % 360 + 360) % 360;
    }
}
