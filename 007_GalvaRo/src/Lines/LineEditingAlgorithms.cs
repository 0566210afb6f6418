/*
 * Edits line geometry in two ways: it splits segments into continuous chains, and it drapes
 * segments vertically onto a triangle mesh. SplitContinuous merges endpoints that lie within the
 * tolerance into shared vertices using a grid of tolerance-sized cells, records which segments
 * touch each vertex, and then walks chains outward from vertices that do not have exactly two
 * segments, before a final sweep picks up closed loops. ProjectVertical wraps each mesh triangle
 * in Face, indexes the faces in a BoundsNode tree and clips each line against the faces whose
 * boxes overlap it. It then cuts the line wherever overlapping faces can swap which one lies
 * closest to the line's own height, and keeps the closest face for each piece. Pieces that no face
 * covers are added to the uncovered length instead of the output.
 */
using GarmeRen;

namespace GalvaRo.Lines;

public static class LineEditingAlgorithms
{
    /// <summary>
    /// Divide una polilínea en componentes continuas sin añadir ni eliminar geometría.
    /// Las secuencias recorridas en sentido opuesto también se consideran continuas
    /// y se reorientan en el sentido del recorrido.
    /// </summary>
    public static IReadOnlyList<LineSegment[]> SplitContinuous(
        IEnumerable<LineSegment> source,
        double tolerance = 1e-6)
    {
        // The tolerance is both the merge radius and the grid cell size; zero or NaN would break
        // the division in Id.
        if (!double.IsFinite(tolerance) || tolerance <= 0d)
            throw new ArgumentOutOfRangeException(nameof(tolerance));

        LineSegment[] segments = source.ToArray();
        List<Point3D> points = new();
        List<List<int>> links = new();

        // Each key is a cube of side tolerance, so any stored point within tolerance of a query
        // lies in the same cell or an adjacent one, and the 27 cells searched below find every
        // merge candidate.
        var cells = new Dictionary<(long, long, long), List<int>>();

        // Returns the first stored vertex within tolerance of p, or else registers p as a new
        // vertex. Merging depends on order: with tolerance 1 and points at x=0, 0.9 and 1.8 on one
        // axis, 0.9 joins vertex 0, but 1.8 is 1.8 away from the only stored point and becomes a
        // new vertex.
        int Id(Point3D p)
        {
            Validate(p);
            var key = (
                (long)Math.Floor(p.X / tolerance),
                (long)Math.Floor(p.Y / tolerance),
                (long)Math.Floor(p.Z / tolerance));

            for (long ix = -1; ix <= 1; ix++)
            for (long iy = -1; iy <= 1; iy++)
            for (long iz = -1; iz <= 1; iz++)
            {
                var near = (key.Item1 + ix, key.Item2 + iy, key.Item3 + iz);

                if (!cells.TryGetValue(near, out List<int>? bucket))
                    continue;

                foreach (int candidate in bucket)
                {
                    // Squared distances are compared, so no square root is needed.
                    if (DistanceSquared(points[candidate], p)
                        <= tolerance * tolerance)
                        return candidate;
                }
            }

            // The new id equals the count before the insertions, which keeps points and links
            // aligned by index.
            int id = points.Count;

            points.Add(p);
            links.Add(new List<int>());

            if (!cells.TryGetValue(key, out List<int>? cellBucket))
            {
                cellBucket = new List<int>();
                cells[key] = cellBucket;
            }

            cellBucket.Add(id);

            return id;
        }

        var ends = new (int A, int B)[segments.Length];

        for (int i = 0; i < segments.Length; i++)
        {
            int a = Id(segments[i].StartPoint);
            int b = Id(segments[i].EndPoint);

            // Both ends merging into one vertex means the segment is shorter than about the
            // tolerance, and it would link a vertex to itself.
            if (a == b)
                throw new ArgumentException(
                    "La línea contiene un segmento degenerado.");

            // Each segment joins the link lists of both of its vertices. A vertex with exactly two
            // links is an interior joint, while ends (one link) and branches (three or more) are
            // chain boundaries.
            ends[i] = (a, b);
            links[a].Add(i);
            links[b].Add(i);
        }

        // Marks segments already placed in a path, so each segment ends up in exactly one output
        // path.
        bool[] used = new bool[segments.Length];
        var result = new List<LineSegment[]>();

        // Walks from vertex through edge and orients every segment from the current vertex to its
        // other end, which flips reversed input. The walk stops at a vertex that does not have two
        // links, or when that vertex's other link is already used, as happens when a loop returns
        // to its start.
        void Extract(int vertex, int edge)
        {
            var path = new List<LineSegment>();

            while (!used[edge])
            {
                used[edge] = true;

                (int start, int end) = ends[edge];

                int next = start == vertex
                    ? end
                    : start;

                LineSegment segment = segments[edge];

                // Endpoints are replaced by the stored vertex points, so ends that merged snap to
                // the first coordinate seen for that vertex and consecutive segments meet exactly.
                segment.StartPoint = points[vertex];
                segment.EndPoint = points[next];

                path.Add(segment);

                vertex = next;

                if (links[vertex].Count != 2)
                    break;

                int continuation = links[vertex]
                    .FirstOrDefault(i => !used[i], -1);

                if (continuation < 0)
                    break;

                edge = continuation;
            }

            result.Add(path.ToArray());
        }

        // The first pass starts only at chain boundaries, so open chains come out whole from one
        // end. A branch vertex with three segments starts up to three separate paths.
        for (int vertex = 0; vertex < links.Count; vertex++)
        {
            if (links[vertex].Count == 2)
                continue;

            foreach (int edge in links[vertex])
            {
                if (!used[edge])
                    Extract(vertex, edge);
            }
        }

        // Any segment still unused lies on a loop where every vertex has two links; starting from
        // its A end yields one closed path per loop.
        for (int i = 0; i < segments.Length; i++)
        {
            if (!used[i])
                Extract(ends[i].A, i);
        }

        return result;
    }
    /// <summary>
    /// Returns draped segments whose X and Y follow the input lines and whose Z comes from the
    /// chosen face, together with the length of line parts that no face covers.
    /// </summary>
    public static LineProjectionResult ProjectVertical(
    IEnumerable<LineSegment> source,
    IEnumerable<ProjectionFace> mesh)
    {
        // Faces with almost no area in plan are dropped, because Weights divides by their
        // determinant.
        var faces = mesh
            .Select(f => new Face(f))
            .Where(f => f.Valid)
            .ToArray();

        if (faces.Length == 0)
            throw new ArgumentException(
                "El destino no contiene caras con superficie en planta.");

        // Construction sorts this index array in place while building the tree.
        var root = new BoundsNode(
            faces,
            Enumerable.Range(0, faces.Length).ToArray());

        var output = new List<LineSegment>();

        double uncovered = 0d;

        foreach (LineSegment line in source)
        {
            Validate(line.StartPoint);
            Validate(line.EndPoint);

            double planimetricLength = Math.Sqrt(
                DistanceSquared(line.StartPoint, line.EndPoint));

            // Lines this short are skipped entirely and add nothing to the uncovered length.
            if (planimetricLength <= 1e-9)
                continue;

            var candidates = new List<Face>();

            // Query only compares bounding boxes; Clip then finds the exact parameter range where
            // the line lies inside each face in plan.
            root.Query(line, candidates);

            var intervals = new List<Interval>();

            foreach (Face face in candidates)
            {
                if (face.Clip(
                        line,
                        out double lo,
                        out double hi))
                {
                    intervals.Add(new Interval(face, lo, hi));
                }
            }

            // Cut parameters run from 0 to 1. Keeping both ends means the pieces cover the whole
            // line, and the set drops exact duplicates.
            var cuts =
                new SortedSet<double>() { 0d, 1d };

            foreach (Interval interval in intervals)
            {
                cuts.Add(interval.Lo);
                cuts.Add(interval.Hi);
            }

            // For every pair of faces that overlap on a shared range, possible switch points are
            // added. Height is linear in t on one face's plane, so the differences are linear too,
            // and a line through d0 at t=0 and d1 at t=1 is zero at t = -d0/(d1-d0).
            for (int i = 0; i < intervals.Count; i++)
            {
                for (int j = i + 1; j < intervals.Count; j++)
                {
                    double lo = Math.Max(
                        intervals[i].Lo,
                        intervals[j].Lo);

                    double hi = Math.Min(
                        intervals[i].Hi,
                        intervals[j].Hi);

                    if (hi - lo <= 1e-10)
                        continue;

                    Face a = intervals[i].Face;
                    Face b = intervals[j].Face;

                    void AddRoot(double d0, double d1)
                    {
                        if (Math.Abs(d1 - d0) <= 1e-12)
                            return;

                        double t =
                            -d0 / (d1 - d0);

                        if (t > lo + 1e-10 &&
                            t < hi - 1e-10)
                        {
                            cuts.Add(t);
                        }
                    }

                    // Root where the two faces have equal height; for example d0=2 and d1=-2 give
                    // t=0.5.
                    AddRoot(
                        a.Height(line, 0d)
                        - b.Height(line, 0d),

                        a.Height(line, 1d)
                        - b.Height(line, 1d));

                    // Root where the line's own Z is midway between the two faces, which is where
                    // the face nearer to the line can change.
                    AddRoot(
                        a.Height(line, 0d)
                        + b.Height(line, 0d)
                        - 2d * line.StartPoint.Z,

                        a.Height(line, 1d)
                        + b.Height(line, 1d)
                        - 2d * line.EndPoint.Z);
                }
            }

            double[] values =
                cuts.ToArray();

            // Each piece is judged at its midpoint; between these cuts the nearest covering face
            // does not change.
            for (int k = 0; k < values.Length - 1; k++)
            {
                double lo = values[k];
                double hi = values[k + 1];

                if (hi - lo <= 1e-10)
                    continue;

                double middle = (lo + hi) * 0.5;

                double verticalHeight =
                    line.StartPoint.Z
                    + (line.EndPoint.Z
                       - line.StartPoint.Z)
                    * middle;

                // Picks the covering face whose height is nearest the line's interpolated Z; on a
                // tie the earlier interval is kept.
                Face? selected = null;
                double selectedError =
                    double.PositiveInfinity;

                foreach (Interval interval in intervals)
                {
                    if (middle < interval.Lo ||
                        middle > interval.Hi)
                    {
                        continue;
                    }

                    double error = Math.Abs(
                        interval.Face.Height(
                            line,
                            middle)
                        - verticalHeight);

                    if (error < selectedError)
                    {
                        selectedError = error;
                        selected = interval.Face;
                    }
                }

                // No face covers this piece, so its share of the line length is counted as
                // uncovered.
                if (selected is null)
                {
                    uncovered +=
                        planimetricLength * (hi - lo);

                    continue;
                }

                Point3D p0 =
                    selected.Point(line, lo);

                Point3D p1 =
                    selected.Point(line, hi);

                // Projected ends closer than 1e-9 are counted as uncovered instead of emitting a
                // degenerate segment.
                if (DistanceSquared(p0, p1) <= 1e-18)
                {
                    uncovered +=
                        planimetricLength * (hi - lo);

                    continue;
                }

                // The piece starts from the input line and receives endpoints on the chosen face.
                LineSegment part = line;

                part.StartPoint = p0;
                part.EndPoint = p1;

                output.Add(part);
            }
        }

        return new LineProjectionResult(
            output,
            uncovered);
    }

    /// <summary>
    /// Includes Z, so vertex merging and line length are measured in 3D.
    /// </summary>
    private static double DistanceSquared(
        Point3D a,
        Point3D b)
    {
        return
            Math.Pow(a.X - b.X, 2) +
            Math.Pow(a.Y - b.Y, 2) +
            Math.Pow(a.Z - b.Z, 2);
    }

    private static void Validate(Point3D p)
    {
        if (!double.IsFinite(p.X) ||
            !double.IsFinite(p.Y) ||
            !double.IsFinite(p.Z))
        {
            throw new ArgumentException(
                "La geometría contiene coordenadas no finitas.");
        }
    }

    /// <summary>
    /// Parameter range on one line where Face covers it in plan.
    /// </summary>
    private sealed record Interval(
        Face Face,
        double Lo,
        double Hi);

    /// <summary>
    /// Triangle seen in plan, with a cached determinant and bounding box; heights come from the
    /// plane through its three vertices.
    /// </summary>
    private sealed class Face
    {
        private readonly ProjectionFace _face;
        private readonly double _det;

        public readonly double MinX;
        public readonly double MaxX;
        public readonly double MinY;
        public readonly double MaxY;

        public bool Valid =>
            Math.Abs(_det) > 1e-12;

        public Face(ProjectionFace face)
        {
            Validate(face.A);
            Validate(face.B);
            Validate(face.C);

            _face = face;

            // Cross product of AB and AC in XY, which is twice the signed plan area; its sign
            // follows the winding, and dividing by it makes either winding work.
            _det =
                (face.B.X - face.A.X)
                * (face.C.Y - face.A.Y)
                -
                (face.B.Y - face.A.Y)
                * (face.C.X - face.A.X);

            MinX = Math.Min(
                face.A.X,
                Math.Min(
                    face.B.X,
                    face.C.X));

            MaxX = Math.Max(
                face.A.X,
                Math.Max(
                    face.B.X,
                    face.C.X));

            MinY = Math.Min(
                face.A.Y,
                Math.Min(
                    face.B.Y,
                    face.C.Y));

            MaxY = Math.Max(
                face.A.Y,
                Math.Max(
                    face.B.Y,
                    face.C.Y));
        }

        /// <summary>
        /// Solves p - A = alpha(B-A) + beta(C-A) in XY by Cramer's rule. With A=(0,0), B=(1,0),
        /// C=(0,1) and p=(0.25,0.5), det=1, alpha=0.25 and beta=0.5, so A's weight is 0.25.
        /// </summary>
        private (double alpha, double beta) Weights(
            Point3D p)
        {
            double alpha =
                ((p.X - _face.A.X)
                    * (_face.C.Y - _face.A.Y)
                -
                (p.Y - _face.A.Y)
                    * (_face.C.X - _face.A.X))
                / _det;

            double beta =
                ((_face.B.X - _face.A.X)
                    * (p.Y - _face.A.Y)
                -
                (_face.B.Y - _face.A.Y)
                    * (p.X - _face.A.X))
                / _det;

            return (alpha, beta);
        }

        /// <summary>
        /// All three weights change linearly along the line, and a point is inside while every
        /// weight is at least zero. Each weight therefore bounds t from one side, and intersecting
        /// these bounds gives [lo, hi].
        /// </summary>
        public bool Clip(
            LineSegment line,
            out double lo,
            out double hi)
        {
            lo = 0d;
            hi = 1d;

            var p0 = Weights(line.StartPoint);
            var p1 = Weights(line.EndPoint);

            double[] a0 =
            {
            p0.alpha,
            p0.beta,
            1d - p0.alpha - p0.beta
        };

            double[] a1 =
            {
            p1.alpha,
            p1.beta,
            1d - p1.alpha - p1.beta
        };

            for (int i = 0; i < 3; i++)
            {
                double den = a1[i] - a0[i];

                // A weight that stays constant gives no bound unless it is negative, in which case
                // the whole line is outside. The -1e-10 allowance admits lines lying on an edge.
                if (Math.Abs(den) < 1e-14)
                {
                    if (a0[i] < -1e-10)
                        return false;

                    continue;
                }

                // Parameter where the weight crosses zero. For example, a weight of -0.5 at the
                // start and 0.5 at the end gives den=1, t=0.5, and raises lo to 0.5.
                double t = -a0[i] / den;

                if (den > 0d)
                    lo = Math.Max(lo, t);
                else
                    hi = Math.Min(hi, t);

                if (hi - lo <= 1e-10)
                    return false;
            }

            lo = Math.Clamp(lo, 0d, 1d);
            hi = Math.Clamp(hi, 0d, 1d);

            return hi - lo > 1e-10;
        }

        /// <summary>
        /// Plane height under the line's plan point at t, ignoring the line's Z. Outside the face
        /// the plane is extended, which lets AddRoot sample at t=0 and t=1.
        /// </summary>
        public double Height(
            LineSegment line,
            double t)
        {
            Point3D p = new Point3D(
                line.StartPoint.X
                    + (line.EndPoint.X
                       - line.StartPoint.X) * t,

                line.StartPoint.Y
                    + (line.EndPoint.Y
                       - line.StartPoint.Y) * t,

                0d);

            (double a, double b) = Weights(p);

            return
                _face.A.Z
                + a * (_face.B.Z - _face.A.Z)
                + b * (_face.C.Z - _face.A.Z);
        }

        public Point3D Point(
            LineSegment line,
            double t)
        {
            return new Point3D(
                line.StartPoint.X
                    + (line.EndPoint.X
                       - line.StartPoint.X) * t,

                line.StartPoint.Y
                    + (line.EndPoint.Y
                       - line.StartPoint.Y) * t,

                Height(line, t));
        }
    }

    /// <summary>
    /// Binary tree of plan bounding boxes over the faces; leaves hold at most 16 face indices.
    /// </summary>
    private sealed class BoundsNode
    {
        private readonly Face[] _faces;
        private readonly int[] _indices;

        private readonly BoundsNode? _left;
        private readonly BoundsNode? _right;

        private readonly double _minX;
        private readonly double _maxX;
        private readonly double _minY;
        private readonly double _maxY;

        public BoundsNode(
            Face[] faces,
            int[] indices)
        {
            _faces = faces;

            _minX = indices.Min(
                i => faces[i].MinX);

            _maxX = indices.Max(
                i => faces[i].MaxX);

            _minY = indices.Min(
                i => faces[i].MinY);

            _maxY = indices.Max(
                i => faces[i].MaxY);

            if (indices.Length <= 16)
            {
                _indices = indices;
                return;
            }

            // Splits along the longer side of the box, ordering faces by min plus max (twice the
            // box centre) and giving half to each child.
            bool xAxis =
                (_maxX - _minX)
                >= (_maxY - _minY);

            Array.Sort(
                indices,
                (a, b) =>
                {
                    double av = xAxis
                        ? faces[a].MinX +
                          faces[a].MaxX
                        : faces[a].MinY +
                          faces[a].MaxY;

                    double bv = xAxis
                        ? faces[b].MinX +
                          faces[b].MaxX
                        : faces[b].MinY +
                          faces[b].MaxY;

                    return av.CompareTo(bv);
                });

            int mid = indices.Length / 2;

            _left = new BoundsNode(
                faces,
                indices[..mid]);

            _right = new BoundsNode(
                faces,
                indices[mid..]);
        }

        /// <summary>
        /// Prunes by box overlap only. A leaf adds all of its faces, and each face is reported at
        /// most once because each index sits in exactly one leaf.
        /// </summary>
        public void Query(
            LineSegment line,
            List<Face> result)
        {
            double lineMinX = Math.Min(
                line.StartPoint.X,
                line.EndPoint.X);

            double lineMaxX = Math.Max(
                line.StartPoint.X,
                line.EndPoint.X);

            double lineMinY = Math.Min(
                line.StartPoint.Y,
                line.EndPoint.Y);

            double lineMaxY = Math.Max(
                line.StartPoint.Y,
                line.EndPoint.Y);

            if (lineMaxX < _minX ||
                lineMinX > _maxX ||
                lineMaxY < _minY ||
                lineMinY > _maxY)
            {
                return;
            }

            if (_indices is not null)
            {
                foreach (int i in _indices)
                    result.Add(_faces[i]);

                return;
            }

            // A node without indices always has both children, because the constructor sets either
            // the indices or both children.
            _left!.Query(line, result);
            _right!.Query(line, result);
        }
    }
}
