/*
 * Turns the model's general distribution settings into an ellipsoid definition and derives one
 * local ellipsoid per interval link. Each link ellipsoid is the general one, rescaled to the
 * link's local range, reoriented toward the link direction and centred on the link's midpoint.
 * Capture gathers the caller's visible entries and the link-derived ones into one array, or
 * returns none when local ellipsoids are off. The remaining helpers compare ellipsoids by their
 * quadratic form, find observations lying too close to a link, and check confident controls
 * against a closed mesh.
 */
using GalvaRo.Blocks;
using GarmeRen;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;
using System.Threading;

namespace GalvaRo.Surfaces;

/// <summary>Named ellipsoid retained by an implicit solution.</summary>
/// <param name="Name">Inspectable name captured with the solution.</param>
/// <param name="Definition">Validated source ellipsoid, including local orientation and span.</param>
/// <param name="FromLink">Whether the ellipsoid was generated from an interval link.</param>
public sealed record ImplicitLocalEllipsoid(string Name, EllipsoidDefinition Definition, bool FromLink = false);

/// <summary>Builds and validates typed local ellipsoids for implicit solving.</summary>
public static class ImplicitLocalEllipsoids
{
    /// <summary>Creates the validated general distribution ellipsoid.</summary>
    public static EllipsoidDefinition General(LithologyModelParameters options)
    {
        // Radii() must yield at least three values; the first three become RadiusA, RadiusB and
        // RadiusC in that order, and the orientation angles are copied unchanged from the options.
        double[] radii = options.Radii();
        return new() { RadiusA = radii[0], RadiusB = radii[1], RadiusC = radii[2], Azimuth = options.Azimuth, Dip = options.Dip, Roll = options.Roll };
    }

    /// <summary>Creates a local ellipsoid from a typed user link, preserving the local distribution metric.</summary>
    public static ImplicitLocalEllipsoid FromLink(ImplicitIntervalLink link, LithologyModelParameters options, string name = "")
    {
        ImplicitIntervalLinks.Validate(link);
        EllipsoidDefinition definition = General(options);
        // Taken before any rescaling, for use in the roll step of the else branch below.
        Point3D generalMajor = definition.Axes()[0];
        if (link.LocalRange is { } radius)
        {
            // One factor for all three radii keeps their ratios, so only the size changes: with
            // Range 100, LocalRange 50 and radii 100, 60, 20, the factor is 0.5 and the radii
            // become 50, 30, 10.
            double factor = radius / options.Range;
            definition.RadiusA *= factor;
            definition.RadiusB *= factor;
            definition.RadiusC *= factor;
        }

        Point3D direction = new(link.End.X - link.Start.X, link.End.Y - link.Start.Y, link.End.Z - link.Start.Z);
        double[] radii = [definition.RadiusA, definition.RadiusB, definition.RadiusC];
        // Axis indices are ordered by radius, largest first, with ties kept in index order: radii
        // 30, 50, 10 give [1, 0, 2].
        int[] axes = Enumerable.Range(0, 3).OrderByDescending(i => radii[i]).ThenBy(i => i).ToArray();
        // When RadiusA is not the largest or RadiusB not the middle radius, the general rotation
        // routine reorients the frame; otherwise only the roll is recomputed below.
        if (axes[0] != 0 || axes[1] != 1)
        {
            OrientPrincipalPlane(definition, direction, axes[0], axes[1]);
        }
        else
        {
            double directionLength = Math.Sqrt(direction.X * direction.X + direction.Y * direction.Y + direction.Z * direction.Z);
            // Subtracting the part of the link direction that runs along the general major axis
            // leaves the residual across that axis.
            double projection = direction.X * generalMajor.X + direction.Y * generalMajor.Y + direction.Z * generalMajor.Z;
            Point3D residual = new(direction.X - projection * generalMajor.X, direction.Y - projection * generalMajor.Y, direction.Z - projection * generalMajor.Z);
            double residualLength = Math.Sqrt(residual.X * residual.X + residual.Y * residual.Y + residual.Z * residual.Z);
            // A link that is parallel, or nearly parallel, to the major axis, or one of zero
            // length, leaves a residual at or below the 1e-10 relative threshold, and the general
            // roll is kept.
            if (residualLength > directionLength * 1e-10)
            {
                residual = new(residual.X / residualLength, residual.Y / residualLength, residual.Z / residualLength);
                // The axes for the same azimuth and dip with zero roll form the reference frame;
                // the residual's angle is measured from the second of these axes toward the third.
                Point3D[] unrolled = new EllipsoidDefinition { Azimuth = definition.Azimuth, Dip = definition.Dip }.Axes();
                double angle = Math.Atan2(residual.X * unrolled[2].X + residual.Y * unrolled[2].Y + residual.Z * unrolled[2].Z,
                    residual.X * unrolled[1].X + residual.Y * unrolled[1].Y + residual.Z * unrolled[1].Z) * 180 / Math.PI;
                // An axis and its opposite give the same ellipsoid, so the angle is shifted by a
                // multiple of 180 degrees to lie within 90 degrees of the general roll: with Roll
                // 10 and angle 175, IEEERemainder(165, 180) is -15 and the roll becomes -5.
                definition.Roll = options.Roll + Math.IEEERemainder(angle - options.Roll, 180);
            }
        }

        // The ellipsoid is centred on the midpoint between the link's Start and End.
        definition.X = link.Start.X + (link.End.X - link.Start.X) / 2;
        definition.Y = link.Start.Y + (link.End.Y - link.Start.Y) / 2;
        definition.Z = link.Start.Z + (link.End.Z - link.Start.Z) / 2;
        if (!definition.IsValid) throw new ArgumentException("ImplicitInvalidEllipsoid");
        // The returned entry is flagged as generated from a link.
        return new(name, definition, true);
    }

    /// <summary>
    /// Rotates the frame about the longest axis so that the middle axis turns toward the part of
    /// the link direction across that axis, then writes the new frame back as azimuth, dip and
    /// roll; the radii are left unchanged.
    /// </summary>
    private static void OrientPrincipalPlane(EllipsoidDefinition definition, Point3D direction, int major, int middle)
    {
        static double Dot(Point3D a, Point3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
        static Point3D Cross(Point3D a, Point3D b) => new(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
        Point3D[] axes = definition.Axes();
        Point3D fixedAxis = axes[major];
        double projection = Dot(direction, fixedAxis);
        Point3D normal = new(direction.X - projection * fixedAxis.X, direction.Y - projection * fixedAxis.Y, direction.Z - projection * fixedAxis.Z);
        double scale = Math.Sqrt(Dot(direction, direction));
        double normalLength = Math.Sqrt(Dot(normal, normal));
        // A direction along the fixed axis, or one of zero length, leaves nothing to turn toward,
        // and the orientation stays as it is.
        if (normalLength <= scale * 1e-10) return;
        normal = new(normal.X / normalLength, normal.Y / normalLength, normal.Z / normalLength);
        // This is the signed angle about the fixed axis from the middle axis to the normal,
        // reduced modulo pi to at most a quarter turn either way, because pointing the middle axis
        // in the opposite direction gives the same ellipsoid.
        double angle = Math.IEEERemainder(Math.Atan2(Dot(fixedAxis, Cross(axes[middle], normal)), Dot(axes[middle], normal)), Math.PI);
        // When the longest axis is the first one, the turn is applied as a roll change, converted
        // to degrees.
        if (major == 0)
        {
            definition.Roll += angle * 180 / Math.PI;
            return;
        }

        double cosine = Math.Cos(angle), sine = Math.Sin(angle);
        // Rodrigues rotation of a vector about the unit fixed axis by the angle computed above.
        Point3D Rotate(Point3D p)
        {
            Point3D c = Cross(fixedAxis, p);
            double d = Dot(fixedAxis, p);
            return new(p.X * cosine + c.X * sine + fixedAxis.X * d * (1 - cosine), p.Y * cosine + c.Y * sine + fixedAxis.Y * d * (1 - cosine), p.Z * cosine + c.Z * sine + fixedAxis.Z * d * (1 - cosine));
        }

        Point3D rotatedMajor = Rotate(axes[0]), rotatedMiddle = Rotate(axes[1]);
        // The azimuth of the rotated first axis is measured from the Y axis toward X and shifted
        // by a multiple of 360 degrees to stay nearest the previous azimuth; the roll below is
        // wrapped the same way.
        definition.Azimuth += Math.IEEERemainder(Math.Atan2(rotatedMajor.X, rotatedMajor.Y) * 180 / Math.PI - definition.Azimuth, 360);
        // Clamping keeps rounding from pushing the Z component just past ±1, where Asin would
        // return NaN.
        definition.Dip = -Math.Asin(Math.Clamp(rotatedMajor.Z, -1, 1)) * 180 / Math.PI;
        // Zero-roll axes for the new azimuth and dip serve as the roll reference; the roll is read
        // from where the rotated second axis points between their second and third axes.
        Point3D[] unrolled = new EllipsoidDefinition { Azimuth = definition.Azimuth, Dip = definition.Dip }.Axes();
        definition.Roll += Math.IEEERemainder(Math.Atan2(Dot(rotatedMiddle, unrolled[2]), Dot(rotatedMiddle, unrolled[1])) * 180 / Math.PI - definition.Roll, 360);
    }

    /// <summary>Captures the visible local entries and one typed local ellipsoid for each link.</summary>
    public static ImplicitLocalEllipsoid[] Capture(LithologyModelParameters options,
        IReadOnlyList<ImplicitLocalEllipsoid> visible, IReadOnlyList<ImplicitIntervalLink> links)
    {
        // With local ellipsoids disabled, the result is empty, and neither the visible entries nor
        // the links are validated.
        if (!options.UseLocalEllipsoids) return [];
        List<ImplicitLocalEllipsoid> captured = [];
        // A null visible list counts as empty; links must not be null, because links.Count is read
        // directly.
        foreach (ImplicitLocalEllipsoid item in visible ?? Array.Empty<ImplicitLocalEllipsoid>())
        {
            if (item.Definition is null || !item.Definition.IsValid) throw new ArgumentException("ImplicitInvalidEllipsoid");
            // Each kept entry holds a clone of its definition instead of the caller's instance.
            captured.Add(item with { Definition = item.Definition.Clone() });
        }

        for (int i = 0; i < links.Count; ++i)
        {
            // Link names are one-based, so the first link becomes "Link 1"; visible entries always
            // come before link entries.
            captured.Add(FromLink(links[i], options, "Link " + (i + 1).ToString()));
        }

        return [.. captured];
    }

    /// <summary>
    /// Compares ellipsoids by the matrix formed as the sum over the axes of a·aᵀ/r². Definitions
    /// whose axes differ only in sign, or that swap axes of equal radius, produce the same matrix
    /// and count as equal; centres are not compared.
    /// </summary>
    internal static bool SameMetric(EllipsoidDefinition a, EllipsoidDefinition b)
    {
        double[] Matrix(EllipsoidDefinition e)
        {
            Point3D[] axes = e.Axes();
            double[] radii = [e.RadiusA, e.RadiusB, e.RadiusC];
            double[] result = new double[9];
            for (int i = 0; i < 3; ++i)
                for (int j = 0; j < 3; ++j)
                    for (int k = 0; k < 3; ++k)
                        result[i * 3 + j] += At(axes[k], i) * At(axes[k], j) / (radii[k] * radii[k]);
            return result;
        }

        double[] x = Matrix(a), y = Matrix(b);
        // The tolerance is relative to the largest absolute entry in either matrix: if the largest
        // entry is 0.25, every entry must agree within 2.5e-12.
        double scale = Math.Max(x.Max(Math.Abs), y.Max(Math.Abs));
        return Enumerable.Range(0, 9).All(i => Math.Abs(x[i] - y[i]) <= scale * 1e-11);
        static double At(Point3D p, int i) => i == 0 ? p.X : i == 1 ? p.Y : p.Z;
    }

    /// <summary>
    /// Returns the observations of another category, compared case-insensitively, that lie closer
    /// to any link's Start–End segment than that link's clearance; Distinct drops repeated entries
    /// using the segment type's equality.
    /// </summary>
    internal static LithologySegment[] Conflicts(IReadOnlyList<ImplicitIntervalLink> links,
        IReadOnlyList<LithologySegment> observations, string category) =>
        observations.Where(s => !string.Equals(s.Category, category, StringComparison.OrdinalIgnoreCase) &&
            links.Any(l => ImplicitIntervalLinks.SegmentDistance(l.Start, l.End, s.A, s.B) < LinkClearance(l))
        ).Distinct().ToArray();

    /// <summary>Half of the shorter linked interval.</summary>
    public static double LinkClearance(ImplicitIntervalLink link)
    {
        static double Length(LithologySegment s) => Math.Sqrt(Math.Pow(s.B.X - s.A.X, 2) + Math.Pow(s.B.Y - s.A.Y, 2) + Math.Pow(s.B.Z - s.A.Z, 2));
        // With interval lengths of 10 and 4, the clearance is 2.
        return Math.Min(Length(link.First), Length(link.Second)) / 2;
    }

    /// <summary>
    /// Throws when a fully confident interior control is not inside the closed mesh, or when an
    /// exterior one is not outside it.
    /// </summary>
    internal static void CheckObservations(BlockEnvelopeResult mesh, IReadOnlyList<ImplicitControl> controls, LithologyModelParameters options,
        Func<Point3D, bool> clipped, CancellationToken token)
    {
        Lines.ClosedMeshVolume volume = Lines.ClosedMeshVolume.FromEvenClosedFaces(
            mesh.Triangles.Select(t => new Lines.ProjectionFace(mesh.Vertices[t.A], mesh.Vertices[t.B], mesh.Vertices[t.C])).ToArray(), token);
        // Only fully confident, non-contact controls are checked.
        foreach (ImplicitControl control in controls.Where(c => c.Confidence >= 1 && c.Kind != ImplicitControlKind.Contact))
        {
            token.ThrowIfCancellationRequested();
            Point3D position = control.Position;
            // Strict comparisons mean that controls exactly on a model bound are skipped, as are
            // those beyond the bounds and any interior control that the clipped callback reports.
            if (position.X <= options.MinX || position.X >= options.MaxX || position.Y <= options.MinY || position.Y >= options.MaxY ||
                position.Z <= options.MinZ || position.Z >= options.MaxZ ||
                control.Kind == ImplicitControlKind.Interior && clipped(position)) continue;
            Lines.VolumeLocation location = volume.Classify(position, token);
            // Any classification other than the expected one fails; controls of kinds other than
            // Interior and Exterior never throw here.
            if ((control.Kind == ImplicitControlKind.Interior && location != Lines.VolumeLocation.Inside) ||
                (control.Kind == ImplicitControlKind.Exterior && location != Lines.VolumeLocation.Outside))
                throw new ArgumentException("ImplicitLocalResolution");
        }
    }
}
