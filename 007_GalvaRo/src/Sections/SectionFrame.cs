/*
 * Describes a section as a line from Start to End, a viewing Direction perpendicular to it and a
 * Side normal to their plane: three orthogonal unit axes onto which Station, Depth and
 * SignedDistance project points. ClipAxis trims segments to the station range. Crossing finds
 * where a linearly varying value reaches zero. The static helpers are shared vector arithmetic,
 * also used by the along-line sections.
 */
using GarmeRen;

namespace GalvaRo.Sections;

public sealed class SectionFrame {
  public const double Tolerance = 1e-7;
  public Point3D Start { get; }
  public Point3D End { get; }
  public Point3D Axis { get; }
  public Point3D Direction { get; }
  public Point3D Side { get; }
  public double Length { get; }
  public double HalfWidth { get; }
  /// <summary>
  /// Corners in outline order: start and end at -HalfWidth along Side, then end and start at
  /// +HalfWidth.
  /// </summary>
  public Point3D[] Rectangle => new[] { Offset(Start, Side, -HalfWidth), Offset(End, Side, -HalfWidth), Offset(End, Side, HalfWidth), Offset(Start, Side, HalfWidth) };

  public SectionFrame(Point3D start, Point3D end, Point3D direction, double halfWidth) {
    if (!Finite(start) || !Finite(end) || !Finite(direction) || !double.IsFinite(halfWidth) || halfWidth <= Tolerance) throw new ArgumentException("Invalid section dimensions.");
    Start = start; End = end; HalfWidth = halfWidth;
    Point3D line = Subtract(end, start);
    Length = Math.Sqrt(Dot(line, line));
    double directionLength = Math.Sqrt(Dot(direction, direction));
    if (Length <= Tolerance || directionLength <= Tolerance) throw new ArgumentException("Invalid section axis.");
    Axis = Scale(line, 1 / Length); Direction = Scale(direction, 1 / directionLength);
    // The axis must be perpendicular to the direction within 1e-8, so Side, computed as Direction
    // × Axis, is itself a unit vector.
    if (Math.Abs(Dot(Axis, Direction)) > 1e-8) throw new ArgumentException("Axis must lie in the view plane.");
    Side = new Point3D(Direction.Y * Axis.Z - Direction.Z * Axis.Y, Direction.Z * Axis.X - Direction.X * Axis.Z, Direction.X * Axis.Y - Direction.Y * Axis.X);
  }

  public double Station(Point3D p) => Dot(Subtract(p, Start), Axis);
  public double SignedDistance(Point3D p) => Dot(Subtract(p, Start), Side);
  public double Depth(Point3D p) => Dot(Subtract(p, Start), Direction);
  /// <summary>
  /// Removes the Side component, which moves p onto the plane through Start spanned by Axis and
  /// Direction.
  /// </summary>
  public Point3D OnPlane(Point3D p) => Offset(p, Side, -SignedDistance(p));
  public bool ContainsStation(Point3D p) => Station(p) >= -Tolerance && Station(p) <= Length + Tolerance;

  /// <summary>
  /// Trims segment a–b in place to the part whose station lies in [0, Length]. For example,
  /// stations -2 and 8 with Length 4 keep parameters 0.2 to 0.6. A segment whose station barely
  /// changes is kept whole. Returns false when the segment lies outside the range or what remains
  /// is no longer than Tolerance.
  /// </summary>
  public bool ClipAxis(ref Point3D a, ref Point3D b) {
    double da = Station(a), db = Station(b), d = db - da;
    if (Math.Max(da, db) < -Tolerance || Math.Min(da, db) > Length + Tolerance) return false;
    if (Math.Abs(d) > Tolerance) {
      double t0 = (0 - da) / d, t1 = (Length - da) / d;
      double lo = Math.Max(0, Math.Min(t0, t1)), hi = Math.Min(1, Math.Max(t0, t1));
      if (lo > hi) return false;
      Point3D delta = Subtract(b, a);
      Point3D oldA = a;
      a = Offset(oldA, delta, lo); b = Offset(oldA, delta, hi);
    }
    return Dot(Subtract(b, a), Subtract(b, a)) > Tolerance * Tolerance;
  }

  public static Point3D Crossing(Point3D a, Point3D b, double da, double db) {
    // Ordering the ends by Compare gives the same point whichever way round the segment is passed.
    // da = 1 and db = -3 place the zero 0.25 of the way along; da and db must differ.
    if (Compare(a, b) > 0) { (a, b) = (b, a); (da, db) = (db, da); }
    return Offset(a, Subtract(b, a), da / (da - db));
  }

  /// <summary>
  /// Orders points by X, then Y, then Z.
  /// </summary>
  internal static int Compare(Point3D a, Point3D b) {
    int x = a.X.CompareTo(b.X); if (x != 0) return x;
    int y = a.Y.CompareTo(b.Y); if (y != 0) return y;
    return a.Z.CompareTo(b.Z);
  }
  internal static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);
  internal static Point3D Subtract(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
  internal static double Dot(Point3D a, Point3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
  internal static Point3D Scale(Point3D a, double f) => new(a.X * f, a.Y * f, a.Z * f);
  internal static Point3D Offset(Point3D a, Point3D d, double f) => new(a.X + d.X * f, a.Y + d.Y * f, a.Z + d.Z * f);
}
