/*
 * Builds the plan geometry of an access road cut into a sloped face. FaceNodes turns each polyline
 * edge into a horizontal ray pointing across the face at the given slope. At each vertex it joins
 * the adjacent rays into a mitre or, on sharp outward turns, a fan of rays, scaled so that a Node
 * can place its vertex at any elevation. SectionAt lays a road slice of fixed width from a node at
 * a chosen elevation, and Flatten stitches point fans back into one polyline while recording where
 * each fan sits. Vector work is plan-only, and Z drives only grades and node projection.
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

internal static class AccessRoadGeometry
{
    internal const double Tolerance = 0.000001;

    /// <summary>
    /// Plan distance only, because Difference drops Z.
    /// </summary>
    internal static double Distance(Point3D a, Point3D b) => Difference(a, b).Length;

    internal static Vector Difference(Point3D a, Point3D b) =>
        new(b.X - a.X, b.Y - a.Y);

    /// <summary>
    /// Moves only in plan and keeps Z.
    /// </summary>
    internal static Point3D Shift(Point3D p, Vector delta) =>
        new(p.X + delta.X, p.Y + delta.Y, p.Z);

    internal static Point3D Lerp(Point3D a, Point3D b, double t) =>
        new(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t, a.Z + (b.Z - a.Z) * t);


    /// <summary>
    /// Returns one node list per vertex. A node ray is plan displacement per unit of elevation with
    /// length about 1/tangent, so a change of h in height moves the point h/tan(slope) off the
    /// edge.
    /// </summary>
    internal static List<Node>[] FaceNodes(
        OrderedPolyline3D input,
        double slopeDegrees,
        GenerationSide side,
        VerticalDirection vertical,
        int? quality,
        BenchedSurfaceParameters? design = null,
        double? elevation = null)
    {
        double sideSign = side == GenerationSide.Left ? 1 : -1;
        double sign = vertical == VerticalDirection.Up ? 1 : -1;
        // Slope as rise over run; 45° gives 1.
        double maxMetric = Math.Tan(slopeDegrees * Math.PI / 180);
        Vector[] faceRays = new Vector[input.EdgeCount];
        for (int i = 0; i < faceRays.Length; i++)
        {
            Point3D first = input.Vertices[i];
            Point3D next = input.Vertices[(i + 1) % input.Count];
            Vector edge = Difference(first, next);
            Vector direction = edge.Unit;
            double pitch = (next.Z - first.Z) / edge.Length;
            // For edges no steeper than the face, pitch² plus lateral² equals maxMetric², so the
            // ray has length one; steeper edges get no lateral part.
            double lateral = Math.Sqrt(Math.Max(0, maxMetric * maxMetric - pitch * pitch));
            faceRays[i] = direction * (sign * pitch / maxMetric) +
                direction.Normal(sideSign) * (lateral / maxMetric);
        }

        List<Node>[] nodes = new List<Node>[input.Count];
        // Absolute edge grade, rise over plan run.
        double GradeAt(int index)
        {
            Point3D a = input.Vertices[index];
            Point3D b = input.Vertices[(index + 1) % input.Count];
            return Math.Abs((b.Z - a.Z) / Distance(a, b));
        }
        // Same ray as faceRays, but for a trial tangent. It throws when the tangent does not
        // exceed the edge pitch, since no face of that slope can hold the edge.
        Vector Ray(int index, double tangent)
        {
            Point3D a = input.Vertices[index];
            Point3D b = input.Vertices[(index + 1) % input.Count];
            Vector edge = Difference(a, b);
            double pitch = (b.Z - a.Z) / edge.Length;
            double lateral = Math.Sqrt(tangent * tangent - pitch * pitch);
            if (!double.IsFinite(lateral) || lateral <= 0)
                throw new ArgumentException("Rosette.FaceSpace");
            return edge.Unit * (sign * pitch / tangent) +
                edge.Unit.Normal(sideSign) * (lateral / tangent);
        }
        for (int i = 0; i < input.Count; i++)
        {
            Point3D vertex = input.Vertices[i];
            // At the ends of an open polyline, the vertex reuses its only edge on both sides, so
            // first equals last and the mitre reduces to that ray. Closed polylines wrap to the
            // last edge.
            Vector first = i == 0 && !input.IsClosed ? faceRays[0] : faceRays[(i + faceRays.Length - 1) % faceRays.Length];
            Vector last = i == input.EdgeCount ? faceRays[^1] : faceRays[i];
            double tangent = maxMetric;
            if (design is not null && (design.Rosette != null || design.DesignField != null))
            {
                int incoming = i == 0 && !input.IsClosed ? 0 :
                    (i + faceRays.Length - 1) % faceRays.Length;
                int outgoing = i == input.EdgeCount ? faceRays.Length - 1 : i;
                // The lambda maps a trial tangent to the mitred corner point at the target
                // elevation, which is the vertex itself when no elevation is given. The final
                // argument sits just above the steeper adjacent grade, below which Ray throws.
                tangent =  BenchedSurfaceDesign.SolveTangent(design,
                    input.Vertices[outgoing],
                    input.Vertices[(outgoing + 1) % input.Count],
                    vertex,
                    t =>
                    {
                        Vector a = Ray(incoming, t);
                        Vector b = Ray(outgoing, t);
                        double joint = 1 + a.Dot(b);
                        if (joint <= 1e-10)
                            throw new ArgumentException("Rosette.FaceSpace");
                        Vector raw = (a + b) * (sign / (t * joint));
                        double height = (elevation ?? vertex.Z) - vertex.Z;
                        return new Point3D(
                            vertex.X + raw.X * height,
                            vertex.Y + raw.Y * height,
                            elevation ?? vertex.Z);
                    },
                    Math.Max(GradeAt(incoming), GradeAt(outgoing)) * (1 + 1E-12));

                first = Ray(incoming, tangent);
                last = Ray(outgoing, tangent);
            }
            // Signed turn from the incoming to the outgoing ray, in (-π, π].
            double angle = Math.Atan2(first.Cross(last), first.Dot(last));
            double maximum = quality is null ? Math.PI :
                PolylineOffsetEngine.MaximumCurveAngleDegrees(quality.Value) * Math.PI / 180;
            var sectors = new List<Node>();
            // Only turns opening away from the generation side and exceeding the quality limit are
            // fanned; all others get a single mitre.
            if (quality is not null && angle * sideSign < -1e-12 && Math.Abs(angle) > maximum + 1e-10)
            {
                // Example: a 90° turn with a 40° limit gives count 3 and steps of 30°.
                int count = (int)Math.Ceiling(Math.Abs(angle) / maximum - 1e-10);
                double start = Math.Atan2(first.Y, first.X);
                double step = angle / count;
                sectors.Add(new Node(vertex, first * (sign / tangent)));
                for (int s = 0; s < count; s++)
                {
                    double ray = start + step * (s + .5);
                    // Mid-sector rays of length 1/cos(step/2) form a polygon around the unit
                    // circle, tangent at both end rays and at each sector boundary. For 30° steps
                    // the length is about 1.035.
                    sectors.Add(new Node(vertex, new Vector(Math.Cos(ray), Math.Sin(ray)) *
                        (sign / (tangent * Math.Cos(step / 2)))));
                }
                sectors.Add(new Node(vertex, last * (sign / tangent)));
            }
            else
            {
                // Mitre of two unit rays: (a+b)/(1+a·b) projects to 1 on each ray, so it lies on
                // both offset face lines. For (1,0) and (0,1) it is (1,1). Opposite rays make the
                // denominator vanish, so the code throws.
                double denominator = 1 + first.Dot(last);
                if (denominator <= 1e-10)
                    throw new ArgumentException(
                        "La pista encuentra dos caras opuestas sin una unión válida.", nameof(input));
                Vector normal = (first + last) * (sign / (tangent * denominator));
                sectors.Add(new Node(vertex, normal));
            }
            nodes[i] = sectors;
        }
        return nodes;
    }

    internal static Section SectionAt(Node node, double elevation, double width,
        double side, double verticalSign, double gradeToFaceRatio)
    {
        // Turns the ray direction by asin(gradeToFaceRatio) toward one side while keeping unit
        // length. A ratio of 0.6 gives 0.8 along the ray and 0.6 sideways. The ratio must stay
        // within [-1, 1] for the root to be real.
        Vector unit = node.Ray.Unit * verticalSign;
        unit = unit * Math.Sqrt(1 - gradeToFaceRatio * gradeToFaceRatio) -
            unit.Normal(-side) * gradeToFaceRatio;
        var inner = node.At(elevation);
        // Inner lies on the node line at the given elevation. Outer is width away in plan at the
        // same Z.
        return new Section(inner, Shift(inner, unit * width));
    }

    internal static (OrderedPolyline3D Polyline, (int Start, int Count)[] Corners) Flatten(
        IReadOnlyList<List<Point3D>> fans, bool closed, AccessRoadSection? section = null)
    {
        var points = new List<Point3D>();
        var spans = new (int Start, int Count)[fans.Count];
        for (int i = 0; i < fans.Count; i++)
        {
            // A fan that starts on the previous fan's last point shares that index, so
            // neighbouring spans overlap by one point.
            int start = points.Count > 0 && points[^1].Equals(fans[i][0])
                ? points.Count - 1 : points.Count;
            foreach (Point3D point in fans[i])
            {
                if (points.Count != 0 && points[^1].Equals(point)) continue;
                points.Add(point);
            }
            spans[i] = (start, points.Count - start);
        }
        // Example: fans [A,B], [B,C], [A] on a closed road give A,B,C,A. The trailing A, alone in
        // its span, is removed and its span becomes (0,1). A last fan adding more than that point
        // throws.
        if (closed && points[^1].Equals(points[0]))
        {
            // The face union already contains the start/end point.
            if (spans[^1].Count != 1)
                throw new ArgumentException(
                    "La unión de cierre de la pista no conserva la continuidad.", "input");
            int duplicate = points.Count - 1;
            points.RemoveAt(duplicate);
            for (int i = 0; i < spans.Length; i++)
                if (spans[i].Start == duplicate) spans[i] = (0, spans[i].Count);
        }
        return (new OrderedPolyline3D(points, closed, section), spans);
    }

    /// <summary>Horizontal direction or face-parallel ray.</summary>
    internal readonly record struct Vector(double X, double Y)
    {
        internal double Length => Math.Sqrt(X * X + Y * Y);
        internal Vector Unit => new(X / Length, Y / Length);
        public static Vector operator +(Vector a, Vector b) => new(a.X + b.X, a.Y + b.Y);
        public static Vector operator -(Vector a, Vector b) => new(a.X - b.X, a.Y - b.Y);
        public static Vector operator *(Vector a, double k) => new(a.X * k, a.Y * k);
        internal double Dot(Vector other) => X * other.X + Y * other.Y;
        internal double Cross(Vector other) => X * other.Y - Y * other.X;
        /// <summary>
        /// Rotates by 90°: side 1 turns counterclockwise, and side -1 turns clockwise.
        /// </summary>
        internal Vector Normal(double side) => new(-Y * side, X * side);
    }

    /// <summary>One horizontal slice of the access road.</summary>
    internal sealed record Section(Point3D Inner, Point3D Outer)
    {
        /// <summary>
        /// Plan midpoint at the inner elevation.
        /// </summary>
        internal Point3D Center => new(
            Inner.X + (Outer.X - Inner.X) / 2,
            Inner.Y + (Outer.Y - Inner.Y) / 2,
            Inner.Z);
    }

    internal sealed record Node(Point3D Origin, Vector Ray)
    {
        /// <summary>
        /// Example: an origin at Z 10 with ray (2,0), projected to z 13, moves X by 6.
        /// </summary>
        internal Point3D At(double z) => new(
            Origin.X + Ray.X * (z - Origin.Z),
            Origin.Y + Ray.Y * (z - Origin.Z), z);
    }
}
