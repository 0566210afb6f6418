using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>
/// One spatial point at which a design field is sampled: the original source
/// line and its generated line, plus the evaluation point and the bench height.
/// </summary>
public readonly record struct BenchedSurfaceDesignQuery(
    Point3D SourceStart,
    Point3D SourceEnd,
    Point3D GeneratedStart,
    Point3D GeneratedEnd,
    Point3D EvaluationPoint,
    double BenchHeight);

/// <summary>
/// The local design values: face slope in degrees and bench width.
/// </summary>
public readonly record struct BenchedSurfaceLocalDesign(double FaceSlopeDegrees, double BenchWidth);

/// <summary>
/// The Design Point Query interface: query in, local design values out.
/// Segment and elevation breaks are optional extensions with empty defaults,
/// so a simple field implements only <see cref="Sample"/>.
/// </summary>
public interface IBenchedSurfaceDesignField
{
    /// <summary>
    /// This is the only member an implementation must supply; the break methods default to no
    /// breaks.
    /// </summary>
    BenchedSurfaceLocalDesign Sample(BenchedSurfaceDesignQuery query);

    /// <summary>
    /// Interior measurements between start and end at which this field's
    /// local values change. None by default.
    /// </summary>
    public IEnumerable<double> SegmentBreaks(Point3D start, Point3D end) => [];

    /// <summary>
    /// Breaks in the elevation parameter between from and to. None by default.
    /// </summary>
    public IEnumerable<double> ElevationBreaks(double from, double to) => [];

    /// <summary>
    /// Contour-aware variant of <see cref="ElevationBreaks(double, double)"/>.
    /// The default ignores the contour and the padding.
    /// </summary>
    public IEnumerable<double> ElevationBreaks(IReadOnlyList<Point3D> contour, double from, double to, double padding) =>
        ElevationBreaks(from, to);
}
