/*
 * Blends one stationary compact RBF fit of all controls with extra fits made inside local
 * anisotropic ellipsoids, so the field follows local orientation near each ellipsoid and the
 * general fit elsewhere. Create drops and deduplicates ellipsoids and returns null when none
 * remain. The constructor fits the general field first, then one field per ellipsoid, reporting
 * progress in equal stages. Evaluate adds each local field's difference from the general value,
 * weighted by its influence, and divides by one plus the summed weights.
 */
using GalvaRo.Blocks;
using GarmeRen;

namespace GalvaRo.Surfaces;

internal sealed class LocalEllipsoidField
{
    private readonly CompactRbfField general;
    private readonly Part[] parts;

    public ImplicitLocalEllipsoid[] Active { get; }

    public double Residual { get; }
    public double RegularizationUsed { get; }
    public double GeneralRegularizationUsed { get; }

    /// <summary>
    /// Takes 1 minus the quintic smootherstep of the distance, scales it by 0.95 and maps it
    /// through s/(1-s). The weight falls from 19 at the centre to 0 at distance 1; at 0.5 the raw
    /// value 0.5 scales to 0.475, giving about 0.905. The 0.95 cap keeps the denominator above
    /// zero.
    /// </summary>
    internal static double InfluenceWeight(double normalizedRadius)
    {
        if (normalizedRadius >= 1.0)
        {
            return 0.0;
        }

        var clipped = Math.Max(0.0, normalizedRadius);
        var raw = 1.0 - clipped * clipped * clipped * (10.0 + clipped * (-15.0 + 6.0 * clipped));
        var scaled = 0.95 * raw;
        return scaled / (1.0 - scaled);
    }

    public static LocalEllipsoidField? Create(
        IReadOnlyList<ImplicitControl> controls,
        LithologyModelParameters options,
        IReadOnlyList<ImplicitLocalEllipsoid> sources,
        double regularization,
        CancellationToken token,
        IProgress<ImplicitModelProgress>? progress)
    {
        var generalDefinition = ImplicitLocalEllipsoids.General(options);
        var accepted = new List<ImplicitLocalEllipsoid>();
        foreach (var source in sources)
        {
            token.ThrowIfCancellationRequested();
            // One invalid definition aborts the whole build rather than being skipped.
            if (source.Definition is null || !source.Definition.IsValid)
            {
                throw new ArgumentException("ImplicitInvalidEllipsoid");
            }

            // An ellipsoid with the general metric would only repeat the general fit, so it is
            // dropped.
            if (ImplicitLocalEllipsoids.SameMetric(source.Definition, generalDefinition))
            {
                continue;
            }

            // A duplicate shares both centre and metric with an accepted ellipsoid, and the first
            // one accepted is kept.
            if (!accepted.Any(already => already.Definition.X == source.Definition.X &&
                                         already.Definition.Y == source.Definition.Y &&
                                         already.Definition.Z == source.Definition.Z &&
                                         ImplicitLocalEllipsoids.SameMetric(already.Definition, source.Definition)))
            {
                accepted.Add(source with { Definition = source.Definition.Clone() });
            }
        }

        return accepted.Count == 0
            ? null
            : new LocalEllipsoidField(controls, options, accepted.ToArray(), regularization, token, progress);
    }

    private LocalEllipsoidField(
        IReadOnlyList<ImplicitControl> controls,
        LithologyModelParameters options,
        ImplicitLocalEllipsoid[] sources,
        double regularization,
        CancellationToken token,
        IProgress<ImplicitModelProgress>? progress)
    {
        Active = sources;
        // The check counts one general fit plus one fit per ellipsoid, at 96 bytes per control.
        // For example, 3 ellipsoids and 1000 controls need 4 × 1000 × 96 = 384,000 bytes. The long
        // cast keeps the product out of int arithmetic.
        if ((long)(sources.Length + 1) * controls.Count * 96L >
            LithologyModelMemory.BudgetBytes())
        {
            throw new ArgumentException("ImplicitTooDense");
        }

        // Each fit owns an equal share of the overall percentage. With 3 ellipsoids, stage 2 at 50
        // percent reports (200 + 50) / 4.
        IProgress<ImplicitModelProgress>? StageProgress(int stage) =>
            progress is null ? null : new InlineImplicitProgress<ImplicitModelProgress>(p =>
                progress.Report(p with { Percent = (stage * 100 + p.Percent) / (sources.Length + 1) }));

        general = CompactRbfField.FitStationary(controls, options, regularization,
            options.ImplicitSampling == ImplicitSamplingMode.Adaptive, token,
            StageProgress(0));
        GeneralRegularizationUsed = general.RegularizationUsed;
        var regularizationUsed = GeneralRegularizationUsed;
        parts = new Part[sources.Length];
        var residual = general.Residual;
        for (var index = 0; index < sources.Length; index++)
        {
            token.ThrowIfCancellationRequested();
            var definition = sources[index].Definition;
            // The local fit is centred on the ellipsoid and uses the largest radius as its range.
            // The radii become anisotropy ratios under the ellipsoid's rotation.
            var local = new LithologyModelParameters
            {
                MinX = definition.X,
                MinY = definition.Y,
                MinZ = definition.Z,
                Range = Math.Max(definition.RadiusA, Math.Max(definition.RadiusB, definition.RadiusC)),
                Anisotropic = true,
                RatioA = definition.RadiusA,
                RatioB = definition.RadiusB,
                RatioC = definition.RadiusC,
                Azimuth = definition.Azimuth,
                Dip = definition.Dip,
                Roll = definition.Roll
            };
            // Local fits always use adaptive sampling, whatever the general sampling option.
            var field = CompactRbfField.FitStationary(
                controls, local, regularization, true, token,
                StageProgress(index + 1));
            // RegularizationUsed keeps the smallest value across all fits, and Residual keeps the
            // largest.
            regularizationUsed = Math.Min(regularizationUsed, field.RegularizationUsed);
            parts[index] = new Part(sources[index], field);
            residual = Math.Max(residual, field.Residual);
        }

        Residual = residual;
        RegularizationUsed = regularizationUsed;
        foreach (var control in controls)
        {
            token.ThrowIfCancellationRequested();
            // Full-confidence, non-contact controls must evaluate with the same sign as their
            // Kind. Zero counts as a conflict, so this runs only after every part is fitted.
            if (control.Confidence >= 1.0 && control.Kind != ImplicitControlKind.Contact &&
                Evaluate(control.Position) * (int)control.Kind <= 0.0)
            {
                throw new ArgumentException("ImplicitLinkDataConflict");
            }
        }
    }

    public double Evaluate(Point3D p)
    {
        var baseValue = general.EvaluateAdaptive(p);
        var correction = 0.0;
        var activeWeight = 1.0;
        foreach (var part in parts)
        {
            var influence = part.Influence(p);
            if (influence <= 0.0)
            {
                continue;
            }

            // The general field carries a fixed weight of 1. At an ellipsoid centre (weight 19)
            // the result is 0.05 × base + 0.95 × local; outside every ellipsoid it is the general
            // value.
            var localCorrection = part.Field.EvaluateAdaptive(p) - baseValue;
            correction += influence * localCorrection;
            activeWeight += influence;
        }

        return baseValue + correction / activeWeight;
    }

    private sealed class Part(ImplicitLocalEllipsoid source, CompactRbfField field)
    {
        public readonly ImplicitLocalEllipsoid Source = source;
        public readonly CompactRbfField Field = field;
        /// <summary>
        /// The axes are computed once per part and reused by every Influence call.
        /// </summary>
        private readonly Point3D[] axes = source.Definition.Axes();

        public double Influence(Point3D p)
        {
            var e = Source.Definition;
            var dx = p.X - e.X;
            var dy = p.Y - e.Y;
            var dz = p.Z - e.Z;
            // Each offset component along an axis is divided by that axis's radius, so the
            // distance given to InfluenceWeight is measured in radii.
            var u = (dx * axes[0].X + dy * axes[0].Y + dz * axes[0].Z) / e.RadiusA;
            var v = (dx * axes[1].X + dy * axes[1].Y + dz * axes[1].Z) / e.RadiusB;
            var w = (dx * axes[2].X + dy * axes[2].Y + dz * axes[2].Z) / e.RadiusC;
            return InfluenceWeight(Math.Sqrt(u * u + v * v + w * w));
        }
    }
}
