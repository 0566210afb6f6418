/*
 * Turns a set of line segments that form one continuous polyline into evenly spaced cross-section
 * frames along it. The constructor checks the segments, drops near-zero ones and requires that the
 * rest join into a single chain. It then records the chain's vertices with their cumulative
 * distances. Count fixes how many stations a spacing yields. Frames walks those stations, finds
 * each one by binary search in the distance table, and builds a SectionFrame across the line
 * there.
 */
using GarmeRen;
using GalvaRo.Lines;

namespace GalvaRo.Sections;

public sealed class AlongLineSections {
  private readonly Point3D[] points;
  private readonly double[] distances;
  public double Length => distances[^1];
  public bool Closed { get; }

  public AlongLineSections(IEnumerable<LineSegment> source) {
    LineSegment[] input = source.ToArray();
    if (input.Any(s => !SectionFrame.Finite(s.StartPoint) || !SectionFrame.Finite(s.EndPoint))) throw new ArgumentException("InvalidSource");
    // Segments of 1e-7 or less are dropped before chaining, and the rest must form exactly one
    // chain under the 1e-6 join tolerance; otherwise ArgumentException is thrown.
    IReadOnlyList<LineSegment[]> chains = LineEditingAlgorithms.SplitContinuous(input.Where(s => Distance(s.StartPoint, s.EndPoint) > 1e-7).ToArray(), 1e-6);
    if (chains.Count != 1 || chains[0].Length == 0) throw new ArgumentException("InvalidSource");
    LineSegment[] chain = chains[0];
    points = new[] { chain[0].StartPoint }.Concat(chain.Select(s => s.EndPoint)).ToArray();
    distances = new double[points.Length];
    // distances[i] is the arc length from the first vertex to points[i]; Frames binary-searches
    // this table.
    for (int i = 1; i < points.Length; ++i) distances[i] = distances[i - 1] + Distance(points[i - 1], points[i]);
    if (!double.IsFinite(Length) || Length <= 1e-7) throw new ArgumentException("InvalidSource");
    // A chain that ends within 1e-7 of its start counts as a loop, so Count leaves out the end
    // station and Frames averages the tangent at the start vertex with the last segment.
    Closed = Distance(points[0], points[^1]) <= 1e-7;
  }

  public int Count(double spacing) {
    if (!double.IsFinite(spacing) || spacing <= 1e-7 || Length / spacing > 10000) throw new ArgumentException("InvalidSpacing");
    // Length 10 and spacing 3 give ceil(3.33) = 4 stations at 0, 3, 6 and 9 on a loop, whose end
    // coincides with its start. An open line gets a fifth station at 10, because Frames clamps the
    // last station to Length.
    int n = (int)Math.Ceiling(Length / spacing) + (Closed ? 0 : 1);
    if (n > 10000) throw new ArgumentException("InvalidSpacing");
    return n;
  }

  public IEnumerable<(double Station, SectionFrame Frame)> Frames(double spacing, bool vertical, Point3D center, double radius, double? width = null) {
    if (width is { } value && (!double.IsFinite(value) || value <= 2e-7)) throw new ArgumentException("InvalidWidth");
    int n = Count(spacing);
    for (int i = 0; i < n; ++i) {
      double station = Math.Min(i * spacing, Length);
      // A hit returns the vertex index. A miss returns the complement of the next larger entry, so
      // ~found - 1 is the segment that holds the station. The clamp maps a hit on the last vertex
      // to the final segment, where ratio becomes 1.
      int found = Array.BinarySearch(distances, station);
      bool exact = found >= 0;
      int segment = Math.Clamp(exact ? found : ~found - 1, 0, points.Length - 2);
      Point3D tangent = Unit(SectionFrame.Subtract(points[segment + 1], points[segment]));
      // At an interior vertex, or at the start of a loop, the tangent becomes the bisector of the
      // incoming and outgoing directions; if they nearly cancel, as at a reversal, the outgoing
      // direction is kept.
      if (exact && (segment > 0 || Closed) && station < Length) {
        int previous = segment == 0 ? points.Length - 2 : segment - 1;
        Point3D incoming = Unit(SectionFrame.Subtract(points[previous + 1], points[previous]));
        Point3D average = new(incoming.X + tangent.X, incoming.Y + tangent.Y, incoming.Z + tangent.Z);
        if (Distance(average, new Point3D(0, 0, 0)) > 1e-7) tangent = Unit(average);
      }
      double ratio = (station - distances[segment]) / (distances[segment + 1] - distances[segment]);
      Point3D anchor = SectionFrame.Offset(points[segment], SectionFrame.Subtract(points[segment + 1], points[segment]), ratio);
      if (vertical) {
        // With vertical set, the tangent is flattened to XY so the section stands upright; a
        // purely vertical segment has no horizontal part and is rejected.
        tangent = new Point3D(tangent.X, tangent.Y, 0);
        if (Distance(tangent, new Point3D(0, 0, 0)) <= 1e-7) throw new ArgumentException("VerticalTangent");
        tangent = Unit(tangent);
      }
      // side is the horizontal perpendicular of the tangent, falling back to the X axis when the
      // tangent is vertical. direction is side × tangent, so the frame's axis and direction are
      // orthogonal as SectionFrame requires, and the frame's own Side comes out equal to the
      // tangent.
      Point3D cross = new(-tangent.Y, tangent.X, 0);
      Point3D side = Distance(cross, new Point3D(0, 0, 0)) > 1e-14 ? Unit(cross) : new Point3D(1, 0, 0);
      Point3D direction = new(side.Y * tangent.Z - side.Z * tangent.Y, side.Z * tangent.X - side.X * tangent.Z, side.X * tangent.Y - side.Y * tangent.X);
      // Without a width, half is measured from the anchor and reaches one unit past any point
      // within radius of center, with a floor of 1.
      double half = width is { } provided ? provided / 2 : Math.Max(1, Distance(anchor, center) + radius + 1);
      yield return (station, new SectionFrame(SectionFrame.Offset(anchor, side, -half), SectionFrame.Offset(anchor, side, half), direction, 1));
    }
  }

  private static double Distance(Point3D a, Point3D b) => Math.Sqrt(SectionFrame.Dot(SectionFrame.Subtract(a, b), SectionFrame.Subtract(a, b)));
  private static Point3D Unit(Point3D v) => SectionFrame.Scale(v, 1 / Distance(v, new Point3D(0, 0, 0)));
}
