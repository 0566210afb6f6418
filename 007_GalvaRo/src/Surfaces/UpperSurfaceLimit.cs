/*
 * Indexes a triangulated surface by its XY footprint to answer how high it stands at a point and
 * whether it reaches a level inside a rectangle. The constructor checks the triangles, skips those
 * with no plan area, and builds a binary tree of XY bounding boxes in which each node also keeps
 * the highest Z beneath it. TryHeight descends only into boxes around the query point and
 * interpolates each triangle that covers it. IntersectsBelow prunes by box and height, then clips
 * candidate triangles to the rectangle. Both use a tolerance tied to coordinate size.
 */
using GarmeRen;
using GalvaRo.Lines;

namespace GalvaRo.Surfaces;

public sealed class UpperSurfaceLimit {
  /// <summary>
  /// Det is twice the signed XY area and serves as TryHeight's barycentric divisor; the box and top
  /// Z are for pruning.
  /// </summary>
  private sealed record Face(Point3D A, Point3D B, Point3D C, double Det, double MinX, double MinY, double MaxX, double MaxY, double MaxZ);

  /// <summary>
  /// Leaves hold faces and have no children; inner nodes have both children and an empty face list.
  /// </summary>
  private sealed class Node {
    public double MinX;
    public double MinY;
    public double MaxX;
    public double MaxY;
    public double MaxZ;
    public Face[] Faces = [];
    public Node? Left;
    public Node? Right;
  }

  private readonly Node root;
  private readonly double tolerance;

  public UpperSurfaceLimit(IReadOnlyList<ProjectionFace> source, System.Threading.CancellationToken cancellation = default) {
    List<Face> faces = [];
    double scale = 1;
    foreach (ProjectionFace face in source) {
      cancellation.ThrowIfCancellationRequested();
      foreach (Point3D p in new[] { face.A, face.B, face.C }) {
        if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z)) throw new ArgumentException("InvalidUpperSurface");
        scale = Math.Max(scale, Math.Max(Math.Abs(p.X), Math.Abs(p.Y)));
      }
      double ax = face.B.X - face.A.X, ay = face.B.Y - face.A.Y, bx = face.C.X - face.A.X, by = face.C.Y - face.A.Y;
      double det = ax * by - ay * bx;
      // Triangles whose plan area is negligible next to their edge products cover no point and
      // would make Det a near-zero divisor, so they are skipped.
      if (Math.Abs(det) <= Math.Max(1e-20, (Math.Abs(ax * by) + Math.Abs(ay * bx)) * 1e-14)) continue;
      faces.Add(new Face(face.A, face.B, face.C, det,
        Math.Min(face.A.X, Math.Min(face.B.X, face.C.X)), Math.Min(face.A.Y, Math.Min(face.B.Y, face.C.Y)),
        Math.Max(face.A.X, Math.Max(face.B.X, face.C.X)), Math.Max(face.A.Y, Math.Max(face.B.Y, face.C.Y)),
        Math.Max(face.A.Z, Math.Max(face.B.Z, face.C.Z))));
    }
    if (faces.Count == 0) throw new ArgumentException("InvalidUpperSurface");
    // Four times the gap between adjacent doubles at the largest plan coordinate (at least 1),
    // with a floor of 1e-9, so the tests scale with coordinate size.
    tolerance = Math.Max(1e-9, (BitConverter.Int64BitsToDouble(BitConverter.DoubleToInt64Bits(scale) + 1) - scale) * 4);
    root = Create(faces.ToArray(), cancellation);
  }

  private static Node Create(Face[] input, System.Threading.CancellationToken cancellation) {
    cancellation.ThrowIfCancellationRequested();
    var node = new Node {
      MinX = input.Min(f => f.MinX), MinY = input.Min(f => f.MinY),
      MaxX = input.Max(f => f.MaxX), MaxY = input.Max(f => f.MaxY), MaxZ = input.Max(f => f.MaxZ)
    };
    // Leaves take at most 12 faces. Larger sets split at the median box centre along the wider
    // extent, so depth grows with the logarithm of the face count. Centres are computed as min/2 +
    // max/2, which cannot overflow.
    if (input.Length <= 12) { node.Faces = input; return node; }
    bool splitX = node.MaxX - node.MinX >= node.MaxY - node.MinY;
    Array.Sort(input, (e, b) => {
      double v = splitX ? e.MinX / 2 + e.MaxX / 2 : e.MinY / 2 + e.MaxY / 2, w = splitX ? b.MinX / 2 + b.MaxX / 2 : b.MinY / 2 + b.MaxY / 2;
      return v.CompareTo(w);
    });
    int half = input.Length / 2;
    node.Left = Create(input[..half], cancellation);
    node.Right = Create(input[half..], cancellation);
    return node;
  }

  public bool TryHeight(double x, double y, out double height) {
    double highest = double.NegativeInfinity;
    void Visit(Node node) {
      if (x < node.MinX - tolerance || x > node.MaxX + tolerance || y < node.MinY - tolerance || y > node.MaxY + tolerance) return;
      if (node.Left is null) {
        foreach (Face f in node.Faces) {
          if (x < f.MinX - tolerance || x > f.MaxX + tolerance || y < f.MinY - tolerance || y > f.MaxY + tolerance) continue;
          double tx = x - f.A.X, ty = y - f.A.Y;
          // u and v are the barycentric weights of B and C, found by Cramer's rule. The point is
          // inside the triangle when both are non-negative and sum to at most 1, relaxed by eps,
          // which converts the coordinate tolerance into weight units.
          double u = (tx * (f.C.Y - f.A.Y) - ty * (f.C.X - f.A.X)) / f.Det;
          double v = ((f.B.X - f.A.X) * ty - (f.B.Y - f.A.Y) * tx) / f.Det;
          double eps = 1e-10 + tolerance * (Math.Abs(f.C.X - f.A.X) + Math.Abs(f.C.Y - f.A.Y) + Math.Abs(f.B.X - f.A.X) + Math.Abs(f.B.Y - f.A.Y)) / Math.Abs(f.Det);
          if (u < -eps || v < -eps || u + v > 1 + eps) continue;
          // Every covering triangle is tested and the highest wins; when none covers (x, y),
          // height is -∞ and the result is false.
          double h = f.A.Z + u * (f.B.Z - f.A.Z) + v * (f.C.Z - f.A.Z);
          highest = Math.Max(highest, h);
        }
        return;
      }
      Visit(node.Left); Visit(node.Right!);
    }
    Visit(root);
    height = highest;
    return double.IsFinite(highest);
  }

  public bool IntersectsBelow(double minX, double minY, double maxX, double maxY, double bottomZ, System.Threading.CancellationToken cancellation = default) {
    bool Visit(Node node) {
      cancellation.ThrowIfCancellationRequested();
      // Subtrees entirely outside the rectangle, or lying wholly below bottomZ, are skipped, and
      // the search stops at the first matching face.
      if (node.MaxX < minX - tolerance || node.MinX > maxX + tolerance || node.MaxY < minY - tolerance || node.MinY > maxY + tolerance || node.MaxZ < bottomZ - 1e-9) return false;
      if (node.Left is not null) return Visit(node.Left) || Visit(node.Right!);
      foreach (Face f in node.Faces)
        if (f.MaxX >= minX - tolerance && f.MinX <= maxX + tolerance && f.MaxY >= minY - tolerance && f.MinY <= maxY + tolerance && f.MaxZ >= bottomZ - 1e-9 && FaceIntersectsBelow(f, minX, minY, maxX, maxY, bottomZ)) return true;
      return false;
    }
    return Visit(root);
  }

  private static bool FaceIntersectsBelow(Face face, double minX, double minY, double maxX, double maxY, double bottomZ) {
    // Each of the four clips adds at most one vertex to the convex polygon, so a triangle grows to
    // at most 7 vertices and 12 slots suffice. The passes alternate between the two buffers and
    // end in first.
    Span<Point3D> first = stackalloc Point3D[12], second = stackalloc Point3D[12];
    first[0] = face.A; first[1] = face.B; first[2] = face.C;
    int count = Clip(first, 3, second, 0, minX, true);
    count = Clip(second, count, first, 0, maxX, false);
    count = Clip(first, count, second, 1, minY, true);
    count = Clip(second, count, first, 1, maxY, false);
    if (count < 3) return false;
    double area = 0;
    for (int i = 1; i < count - 1; ++i) area += (first[i].X - first[0].X) * (first[i + 1].Y - first[0].Y) - (first[i].Y - first[0].Y) * (first[i + 1].X - first[0].X);
    // Fan sum giving twice the clipped area; a triangle that only touches the rectangle along an
    // edge or at a point does not count.
    if (Math.Abs(area) <= Math.Max(1e-18, (maxX - minX) * (maxY - minY) * 1e-14)) return false;
    // The clipped polygon is a flat convex piece of the triangle, so its highest point is a
    // vertex.
    for (int i = 0; i < count; ++i) if (first[i].Z >= bottomZ - 1e-9) return true;
    return false;
  }

  /// <summary>
  /// One Sutherland–Hodgman pass against the line axis = bound. It keeps the side at or above the
  /// bound when minimum is true, and at or below otherwise. Each edge crossing emits a point
  /// interpolated in X, Y and Z before the inside vertex. The division is safe because a crossing
  /// needs the two values on opposite sides.
  /// </summary>
  private static int Clip(ReadOnlySpan<Point3D> source, int count, Span<Point3D> target, int axis, double bound, bool minimum) {
    // An empty polygon stays empty; without this, source[count - 1] would be read.
    if (count == 0) return 0;
    int n = 0;
    Point3D previous = source[count - 1];
    double previousValue = axis == 0 ? previous.X : previous.Y;
    bool previousInside = minimum ? previousValue >= bound : previousValue <= bound;
    for (int i = 0; i < count; ++i) {
      Point3D current = source[i];
      double currentValue = axis == 0 ? current.X : current.Y;
      bool inside = minimum ? currentValue >= bound : currentValue <= bound;
      if (inside != previousInside) {
        double f = (bound - previousValue) / (currentValue - previousValue);
        target[n++] = new Point3D(previous.X + f * (current.X - previous.X), previous.Y + f * (current.Y - previous.Y), previous.Z + f * (current.Z - previous.Z));
      }
      if (inside) target[n++] = current;
      previous = current; previousValue = currentValue; previousInside = inside;
    }
    return n;
  }
}
