/*
 * Validates a DrillGridOptions set and then builds planned holes in one of two ways: a rotated
 * rectangular grid of collars with optional stagger and elevation levels, or, for any other mode,
 * sections spaced evenly from Origin to LastCollar with several holes sharing each section's
 * collar. Each collar may then be draped onto the surface. Each hole gets an azimuth and
 * inclination, a fixed length or one computed to reach EndElevation, and a name made from a prefix
 * plus coordinate digits and/or a sequence number. Bad options throw ArgumentException carrying a
 * short key. Problems with a single hole are stored as its warning instead, and names that collide
 * ignoring case are flagged at the end.
 */
using System.Globalization;
using GarmeRen;
using GalvaRo.Surfaces;

namespace GalvaRo.Boreholes;

/// <summary>Generates deterministic borehole grids or radial sections for planning.</summary>
public static class SondeoGridPlanning
{
    /// <summary>Largest number of holes accepted by one generated plan.</summary>
    public const int MaximumHoles = 10_000;

    /// <summary>Generates stable identifiers, collars, and survey values.</summary>
    public static IReadOnlyList<DrillGridHole> Generate(
        DrillGridOptions o,
        UpperSurfaceLimit? surface = null)
    {
        // The exception message is only a key such as "InvalidNaming", not prose, so callers must
        // map it to text themselves.
        void Require(bool valid, string key)
        {
            if (!valid) throw new ArgumentException(key);
        }
        // Every numeric option must be finite, including ones the chosen mode never reads.
        Require(new[] { o.Origin.X, o.Origin.Y, o.Origin.Z, o.LastCollar.X,
            o.LastCollar.Y, o.LastCollar.Z, o.StepE, o.StepN, o.StepZ, o.Rotation,
            o.Azimuth, o.Inclination, o.Length, o.AngleIncrement }.All(double.IsFinite),
            "InvalidNumbers");
        // When EndElevation is set, each hole's length is computed later, so Length is not
        // required to be positive.
        Require((o.EndElevation is { } endElevation ? double.IsFinite(endElevation) : o.Length > 0) &&
            o.Azimuth is >= 0 and <= 360 && o.Inclination is >= -90 and <= 90,
            "InvalidSurvey");
        // CoordinateOrder must be one of the six orderings of E, N and Z, so each axis appears
        // exactly once in a coordinate name.
        Require(o.FirstNumber >= 0 && o.NumberDigits is >= 1 and <= 10 && new[] {
            o.EastDigits, o.NorthDigits, o.ElevationDigits }.All(d =>
            d is >= 0 and <= 9) && new[] {
            "ENZ", "EZN", "NEZ", "NZE", "ZEN", "ZNE" }.Contains(o.CoordinateOrder),
            "InvalidNaming");
        Require(o.Naming is DrillGridNaming.Sequence ||
            o.EastDigits + o.NorthDigits + o.ElevationDigits > 0, "InvalidNaming");
        // Counts use long arithmetic so a wide int range cannot overflow; FromE = -2 and ToE = 3
        // give 6 columns.
        long eCount = (long)o.ToE - o.FromE + 1, nCount = (long)o.ToN - o.FromN + 1;
        long zCount = (long)o.ToZ - o.FromZ + 1;
        if (o.Mode == DrillGridMode.Rectangular)
        {
            // Each count is capped on its own before the product is taken, so the product is at
            // most 10^12 and cannot overflow long. The key is "InvalidRanges" when any range is
            // empty and "TooMany" otherwise.
            Require(eCount > 0 && nCount > 0 && zCount > 0 &&
                eCount <= MaximumHoles && nCount <= MaximumHoles &&
                zCount <= MaximumHoles && eCount * nCount * zCount <= MaximumHoles,
                eCount <= 0 || nCount <= 0 || zCount <= 0 ? "InvalidRanges" : "TooMany");
            // A zero step is accepted only on an axis with one position; otherwise several collars
            // would coincide.
            Require((eCount == 1 || o.StepE != 0) && (nCount == 1 || o.StepN != 0) &&
                (zCount == 1 || o.StepZ != 0), "ZeroStep");
            // Draping replaces Z, so several levels would collapse onto the same collars.
            Require(surface is null || zCount == 1, "SurfaceLevels");
        }
        else Require(o.Sections is >= 2 && o.HolesPerSection >= 1 &&
            (long)o.Sections * o.HolesPerSection <= MaximumHoles, "InvalidSections");
        // Section and SectionIndex stay 0 for rectangular holes, so the angle increment never
        // applies to them.
        List<(Point3D Collar, int Section, int SectionIndex)> raw = [];
        double theta = o.Rotation * Math.PI / 180, cosine = Math.Cos(theta), sine = Math.Sin(theta);
        if (o.Mode == DrillGridMode.Rectangular)
        {
            // EastFirst picks which axis is the outer loop, and levels are innermost. This order
            // fixes the sequence numbers assigned later.
            long level = o.EastFirst ? nCount : eCount, second = o.EastFirst ? eCount : nCount;
            for (long l = 0; l < level; l++) for (long s = 0; s < second; s++)
                for (long z = 0; z < zCount; z++)
            {
                long e = o.EastFirst ? s : l, n = o.EastFirst ? l : s;
                // East stagger shifts odd rows by half a step: with StepE = 10, FromE = 0, e = 1
                // and n = 1, local is 15.
                double local = (o.FromE + e) * o.StepE +
                    (o.Stagger == DrillGridStagger.East && n % 2 != 0 ? o.StepE / 2 : 0);
                double north = (o.FromN + n) * o.StepN +
                    (o.Stagger == DrillGridStagger.North && e % 2 != 0 ? o.StepN / 2 : 0);
                // Positive Rotation turns the grid clockwise. At 90°, local = 10 and north = 0
                // give an X offset of 0 and a Y offset of -10.
                raw.Add((new Point3D(o.Origin.X + local * cosine + north * sine,
                    o.Origin.Y - local * sine + north * cosine,
                    o.Origin.Z + (o.FromZ + z) * o.StepZ), 0, 0));
            }
        }
        else for (int s = 0; s < o.Sections; s++)
        {
            // Sections ≥ 2 keeps the division defined; with 3 sections, f is 0, 0.5 and 1.
            double f = (double)s / (o.Sections - 1);
            var p = new Point3D(
                o.Origin.X * (1-f) + o.LastCollar.X * f,
                o.Origin.Y * (1-f) + o.LastCollar.Y * f,
                o.Origin.Z * (1-f) + o.LastCollar.Z * f);
            // Sections are numbered from 1, and k becomes the SectionIndex that scales the angle
            // increment.
            for (int k = 0; k < o.HolesPerSection; k++) raw.Add((p, s + 1, k));
        }
        // The last sequence number must still fit in an int.
        Require(o.FirstNumber + (long)raw.Count <= int.MaxValue, "InvalidNaming");
        var proposed = new List<DrillGridHole>(raw.Count);
        foreach (var item in raw)
        {
            var collar = item.Collar;
            string warning = "";
            if (surface is not null)
            {
                // If the surface has no height at this XY, the planned Z is kept and the hole is
                // only warned.
                if (surface.TryHeight(item.Collar.X, item.Collar.Y, out double z))
                    collar = new Point3D(item.Collar.X, item.Collar.Y, z);
                else warning = "OutsideSurface";
            }
            // Azimuth 350 with increment 15 at index 2 gives 380, which is normalised to 20 below.
            double azimuth = o.Azimuth +
                (o.AngleAxis == DrillGridAngle.Azimuth ? item.SectionIndex * o.AngleIncrement : 0);
            double inclination = o.Inclination +
                (o.AngleAxis == DrillGridAngle.Inclination ? item.SectionIndex * o.AngleIncrement : 0);
            // Bad angles do not throw; the hole is kept and marked.
            if (!double.IsFinite(azimuth) || !double.IsFinite(inclination) ||
                inclination is < -90 or > 90) warning = "InvalidSurvey";
            // This maps any finite value into [0, 360), so -30 becomes 330 and 360 becomes 0.
            azimuth = ((azimuth % 360) + 360) % 360;
            if (Math.Abs(inclination) == 90) azimuth = 0;
            double length = o.Length;
            if (o.EndElevation is { } targetElevation)
            {
                // The length is chosen so that collar.Z + length·sin(inclination) reaches the
                // target. With inclination -60, Z = 100 and target 0, the length is about 115.47.
                // A horizontal hole gets length 0.
                double vertical = Math.Sin(inclination * Math.PI / 180);
                length = Math.Abs(vertical) < 1e-12 ? 0 :
                    (targetElevation - collar.Z) / vertical;
                if (!double.IsFinite(length) || length <= 0)
                {
                    // An earlier warning is kept in preference to this one.
                    if (warning == "") warning = "UnreachableEnd";
                    length = 0;
                }
            }
            // With order "ENZ" and digits 3, 3, 0, a collar at (12345.6, 678, z) yields "346678".
            string geometry = string.Concat(o.CoordinateOrder.Select(axis =>
                Digits(axis == 'E' ? collar.X : axis == 'N' ? collar.Y : collar.Z,
                axis == 'E' ? o.EastDigits : axis == 'N' ? o.NorthDigits : o.ElevationDigits)));
            // With FirstNumber 1 and NumberDigits 3, the first hole is "001".
            string sequence = (o.FirstNumber + proposed.Count)
                .ToString("D" + o.NumberDigits, CultureInfo.InvariantCulture);
            string prefix = o.Prefix.Trim();
            string suffix = o.Naming switch
            {
                DrillGridNaming.Coordinates => geometry,
                DrillGridNaming.Combined => geometry + sequence,
                _ => sequence
            };
            // A non-finite collar, for example from a surface height, replaces any earlier
            // warning.
            if (!double.IsFinite(collar.X) || !double.IsFinite(collar.Y) ||
                !double.IsFinite(collar.Z)) warning = "InvalidNumbers";
            proposed.Add(new DrillGridHole(prefix + suffix, collar, azimuth,
                inclination, length, item.Section, warning));
        }
        // Every hole sharing a name is flagged, including the first one, and this replaces its
        // earlier warning.
        var duplicates = proposed.GroupBy(h => h.Name, StringComparer.OrdinalIgnoreCase)
            .Where(g => g.Count() > 1).Select(g => g.Key).ToHashSet(StringComparer.OrdinalIgnoreCase);
        return [.. proposed.Select(h => duplicates.Contains(h.Name) ? h with { Issue = "DuplicateName" } : h)];
    }

    /// <summary>
    /// Rounds to a whole number and keeps only the last count digits. A negative value gets a
    /// leading minus, so the result can be count + 1 characters; -1234.4 with count 2 gives "-34".
    /// </summary>
    private static string Digits(double value, int count)
    {
        if (count == 0) return "";
        // Midpoints round to even, so 2.5 gives 2.
        double rounded = Math.Round(value, 0, MidpointRounding.ToEven);
        string digits = Math.Abs(rounded).ToString("F0", CultureInfo.InvariantCulture).PadLeft(count, '0');
        return (rounded < 0 ? "-" : "") + digits[^count..];
    }
}
