/*
 * Declares a drill hole's depth path, grade intervals, domains and zones, the options that control
 * compositing along with their validation, and the output composite sample. The result record
 * pairs the samples with counts of input intervals and discarded tails. None of the types hold
 * shared state.
 */
using GarmeRen;

namespace GalvaRo.Blocks;

public sealed record CompositeInterval(double From, double To,
                                       double?[] Values)
{
}

public sealed record CompositeDomain(double From, double To, string Name)
{
}

public sealed record CompositeHole(string Key, string Name,
                                   double[] Depths, Point3D[] Path,
                                   CompositeInterval[] Intervals,
                                   CompositeDomain[] Domains)
{
    /// <summary>
    /// Zones is set only through an object initializer, apart from the positional parameters, and
    /// defaults to an empty array rather than null.
    /// </summary>
    public CompositeDomain[] Zones { get; init; } = Array.Empty<CompositeDomain>();
}

public sealed class CompositeOptions
{
    public double Length { get; set; } = 5;
    public double TolerancePercent { get; set; } = 10;
    public bool Reverse { get; set; }
    public string[] IncludedDomains { get; set; } = Array.Empty<string>();
    public bool MissingAsZero { get; set; }
    public double MaximumCompletionPercent { get; set; } = 25;
    public CompositeFilter Filter { get; set; }
    public CompositeTail Tail { get; set; }
    public bool RespectDomains { get; set; }
    public double? MinimumDilutedGrade { get; set; }

    /// <summary>
    /// Throws ArgumentException with a short code rather than a message. Length may be zero,
    /// TolerancePercent must lie in [0, 100) and MaximumCompletionPercent in [0, 100], and NaN or
    /// infinity is rejected in all three.
    /// </summary>
    public void Validate()
    {
        if (!double.IsFinite(Length) || Length < 0 ||
            !double.IsFinite(TolerancePercent) ||
            TolerancePercent < 0 || TolerancePercent >= 100 ||
            !double.IsFinite(MaximumCompletionPercent) ||
            MaximumCompletionPercent < 0 ||
            MaximumCompletionPercent > 100 ||
            !Enum.IsDefined(Tail) ||
            MinimumDilutedGrade is { } minimum && !double.IsFinite(minimum) ||
            !Enum.IsDefined(Filter) || IncludedDomains is null ||
            IncludedDomains.Any(n => n is null))
        {
            throw new ArgumentException("InvalidCompositeOptions");
        }

        // With Filter set to All, an empty domain list passes; any other filter needs at least one
        // name.
        if (Filter != CompositeFilter.All && IncludedDomains.Length == 0)
        {
            throw new ArgumentException("NoSelectedDomains");
        }
    }
}

public sealed class AssayComposite
{
    public string HoleKey { get; set; } = "";
    public string HoleName { get; set; } = "";
    public double From { get; set; }
    public double To { get; set; }
    /// <summary>
    /// Derived on each read, so From 10 and To 15 give 5; nothing stops a negative length when To
    /// is below From.
    /// </summary>
    public double Length => To - From;
    public Point3D Point { get; set; }
    public string Domain { get; set; } = "";
    public double?[] Values { get; set; } = Array.Empty<double?>();
    public double? Radius { get; set; }
    public double? Power { get; set; }

    /// <summary>
    /// The Values array is cloned, so writing an element in the copy leaves the original's grades
    /// untouched.
    /// </summary>
    public AssayComposite Clone()
    {
        return new AssayComposite
        {
            HoleKey = HoleKey,
            HoleName = HoleName,
            From = From,
            To = To,
            Point = Point,
            Domain = Domain,
            Values = (double?[])Values.Clone(),
            Radius = Radius,
            Power = Power
        };
    }
}

public sealed record CompositeResult(List<AssayComposite> Samples,
                                     int InputIntervals,
                                     int DiscardedTails)
{
}
