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
/// Segment and elevation breaks are extensions that a simple field answers with none.
/// </summary>
public interface IBenchedSurfaceDesignField
{
    /// <summary>
    /// The local design values at the query point.
    /// </summary>
    BenchedSurfaceLocalDesign Sample(BenchedSurfaceDesignQuery query);

    /// <summary>
    /// Interior measurements between start and end at which this field's
    /// local values change.
    /// </summary>
    IEnumerable<double> SegmentBreaks(Point3D start, Point3D end);

    /// <summary>
    /// Breaks in the elevation parameter between from and to.
    /// </summary>
    IEnumerable<double> ElevationBreaks(double from, double to);

    /// <summary>
    /// Contour-aware variant of <see cref="ElevationBreaks(double, double)"/>.
    /// </summary>
    IEnumerable<double> ElevationBreaks(IReadOnlyList<Point3D> contour, double from, double to, double padding);
}
