/*
 * Builds a roof surface, a base surface and the closed solid between them from contacts that each
 * give one roof point and one base point. The contacts are projected onto a fitted plane frame and
 * triangulated in plan, with guides as fixed edges. An optional border of rays then fans out from
 * the hull, each ray shortened so that roof and base do not meet, and the mesh is refined until no
 * edge exceeds 1.5 steps. Roof, base and wall triangles share that plan mesh. They can be clipped
 * under an upper surface by cutting each prism into tetrahedra, and are then measured for volume,
 * plan area and fit. Generate reruns the build, halving the border rays named in each roof–base
 * crossing, for at most 64 passes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GalvaRo.Blocks;
using GalvaRo.Boreholes;
using GalvaRo.Lines;
using GarmeRen;
using DalleTo;

namespace GalvaRo.Surfaces;

    public static class RoofBaseModel
    {
        /// <summary>
        /// Result of AddBorder: every contact pair plus every ray end, the smallest and largest ray
        /// length used, and whether any ray was shortened below the requested distance.
        /// </summary>
        sealed record Border(Pair[] Points, double Minimum, double Maximum, bool Limited);

        /// <summary>
        /// Extrudes the boundary of the plan triangulation outward by up to distance. It walks the
        /// boundary loop, fans rays around each vertex, and continues roof and base linearly along
        /// each ray from the gradients of the adjacent boundary triangles. Every new edge is
        /// written into plan so the next triangulation includes the ring.
        /// </summary>
        static Border AddBorder(
            Plan plan, XY[] points, int[][] faces, Pair[] contacts, double distance, double step, double tol,
            PentahedralPreparation.Frame frame, IReadOnlyDictionary<int, double> scales, CancellationToken token)
        {
            // Maps each undirected edge (smaller index, larger index) to its last seen direction,
            // how many faces use it, and the last face that used it.
            var edges = new Dictionary<(int a, int b), (int a, int b, int count, int face)>();
            for (int type = 0; type < faces.Length; type++)
                foreach (var edge in Edges(faces[type]))
                {
                    var key = (Math.Min(edge.a, edge.b), Math.Max(edge.a, edge.b));
                    edges.TryGetValue(key, out var value);
                    // A missing key leaves value at its default with count 0, so an edge seen once
                    // has count 1 and keeps the direction and face of that triangle.
                    edges[key] = (edge.a, edge.b, value.count + 1, type);
                }

            // Edges used by exactly one face form the boundary. Keying them by start vertex gives
            // the successor of each boundary vertex. ToDictionary throws ArgumentException if two
            // boundary edges start at the same vertex.
            var next = edges.Values.Where(e => e.count == 1).ToDictionary(e => e.a);
            var order = new List<int>();
            // Starting from the smallest vertex index makes the walk order independent of
            // dictionary order.
            int start = next.Keys.Min(), current = start;
            do
            {
                token.ThrowIfCancellationRequested();
                order.Add(current);
                current = next[current].b;
                // Guards against a successor chain that never returns to start, so the loop cannot
                // run forever.
                if (order.Count > next.Count) throw new ArgumentException("InvalidVolume");
            }
            while (current != start);
            // A closed walk that visits fewer vertices than there are boundary edges means the
            // boundary has more than one loop.
            if (order.Count != next.Count) throw new ArgumentException("InvalidVolume");
            // Builds the roof and base gradients once for each face that owns a boundary edge. The
            // rays read them by face index.
            var jets = next.Values.Select(e => e.face).Distinct().ToDictionary(i => i, Interpolants);

            // Solves for the linear map from plan offset to 3D position over one triangle: U is
            // the change per unit x and V the change per unit y. With A=(0,0), B=(1,0), C=(0,1)
            // and values (0,0,0), (1,0,2), (0,1,3), det=1, U=(1,0,2) and V=(0,1,3).
            Jet Gradient(int index, bool roof)
            {
                var f = faces[index];
                var A = points[f[0]];
                var B = points[f[1]];
                var C = points[f[2]];
                double r = B.X - A.X;
                double s = B.Y - A.Y;
                double t = C.X - A.X;
                double u = C.Y - A.Y;
                // Twice the signed plan area of the face. A zero value would make the division
                // below non-finite.
                double det = r * u - s * t;
                // Selects whether the gradient is taken over the roof points or the base points of
                // the face's vertices.
                Point3D Value(int node) => roof ? contacts[node].Roof : contacts[node].Base;
                var p = Minus(Value(f[1]), Value(f[0]));
                var q = Minus(Value(f[2]), Value(f[0]));
                return new(
                    new((p.X * u - q.X * s) / det, (p.Y * u - q.Y * s) / det, (p.Z * u - q.Z * s) / det),
                    new((q.X * r - p.X * t) / det, (q.Y * r - p.Y * t) / det, (q.Z * r - p.Z * t) / det));
            }

            (Jet roof, Jet bottom) Interpolants(int i)
            {
                return (Gradient(i, true), Gradient(i, false));
            }

            // Linear mix of two gradients, used to swing smoothly from the incoming face's slope
            // to the outgoing face's slope around a corner.
            Jet Blend(Jet a, Jet b, double t) => new(Mix(a.U, b.U, t), Mix(a.V, b.V, t));
            // The border list starts with every contact pair, so the result holds both the
            // originals and the ray ends.
            var border = new List<Pair>(contacts);
            var added = new List<Pair[]>();
            // minimum starts at the full distance and maximum at zero, so each tracks the actual
            // range of ray lengths seen.
            double minimum = distance, maximum = 0;
            bool limited = false;
            // Running ray number across the whole border. Scales are read by this number, and the
            // numbering is computed before any scale applies.
            int id = 0;
            for (int k = 0; k < order.Count; k++)
            {
                token.ThrowIfCancellationRequested();
                var vertex = order[k];
                // Adding order.Count before taking the remainder keeps the index non-negative when
                // k is 0.
                var previous = order[(k + order.Count - 1) % order.Count];
                var here = points[vertex];
                var back = points[previous];
                var ahead = points[next[vertex].b];
                // The incoming edge belongs to the face of previous's boundary edge and the
                // outgoing edge to the face of vertex's own boundary edge.
                var (incomingRoof, incomingBase) = jets[next[previous].face];
                var (outgoingRoof, outgoingBase) = jets[next[vertex].face];
                // Atan2(-dx, dy) is the angle of the incoming edge direction turned clockwise by
                // 90 degrees, its right-hand normal. Walking (0,0) to (1,0) gives -π/2, pointing
                // toward -y.
                double heading = Math.Atan2(-(here.X - back.X), here.Y - back.Y);
                // Counterclockwise angle from the incoming normal to the outgoing normal, wrapped
                // into [0, 2π). A +x edge followed by a +y edge gives (0 + π/2 + 2π) mod 2π = π/2.
                double turn = (Math.Atan2(-(ahead.X - here.X), ahead.Y - here.Y) - heading + Math.PI * 2) % (Math.PI * 2);
                // A turn just below 2π comes from rounding on a straight run and is treated as no
                // turn.
                if (turn > Math.PI * 2 - 1e-9) turn = 0;
                double headingCos = Math.Cos(heading), headingSin = Math.Sin(heading);
                // On a straight run with no turn, a change of roof or base slope between the two
                // faces would leave the ray direction undefined, so such vertices get zero-length
                // rays.
                bool degenerate = turn < 1e-9 &&
                    (Length3(Minus(incomingRoof.Direction(headingCos, headingSin), outgoingRoof.Direction(headingCos, headingSin))) > 1e-8 ||
                    Length3(Minus(incomingBase.Direction(headingCos, headingSin), outgoingBase.Direction(headingCos, headingSin))) > 1e-8);
                // The angular step is the smaller of 7.5 degrees and step/distance. With turn π/2,
                // step 10 and distance 100, the step is 0.1 and parts = ceil(1.571/0.1) = 16,
                // giving 17 rays.
                int parts = Math.Max(1, (int)Math.Ceiling(turn / Math.Min(Math.PI / 24, step / distance)));
                if (parts > 2048) throw new ArgumentException("TooDense");
                var row = new List<Pair>();
                // Roof-minus-base offset at this vertex. The constraints below stop the ray before
                // this gap shrinks through zero.
                var gap = Minus(contacts[vertex].Roof, contacts[vertex].Base);
                for (int i = 0; i <= parts; i++)
                {
                    int number = id++;
                    // u is the smoothstep of t, so the gradient blend has zero rate of change at
                    // both ends of the fan.
                    double t = i / (double)parts, u = t * t * (3 - 2 * t), angle = heading + turn * t;
                    double cos = Math.Cos(angle), sin = Math.Sin(angle);
                    // Snaps rounding noise so rays on the axes produce exact coordinates.
                    if (Math.Abs(cos) < 1e-12) cos = 0;
                    if (Math.Abs(sin) < 1e-12) sin = 0;
                    var roofJet = Blend(incomingRoof, outgoingRoof, u);
                    var baseJet = Blend(incomingBase, outgoingBase, u);
                    var roofDirection = roofJet.Direction(cos, sin);
                    var baseDirection = baseJet.Direction(cos, sin);
                    // Degenerate vertices keep radius 0. Otherwise the requested distance is
                    // scaled by the factor Generate stored for this ray number, 1 when none is
                    // stored.
                    double radius = degenerate ? 0 : distance * scales.GetValueOrDefault(number, 1);

                    // h is a signed gap measure at the vertex and derivative is its change per
                    // unit of radius. If they have opposite signs the gap reaches zero at
                    // |h/derivative|, and the radius is capped at 99% of that. With h=10 and
                    // derivative=-0.5, zero falls at 20 and the radius is capped at 19.8.
                    void Constrain(double h, double derivative)
                    {
                        // A gap already within 32 tolerances of zero leaves no room to extend at
                        // all.
                        if (Math.Abs(h) <= tol * 32)
                        {
                            radius = 0;
                            return;
                        }
                        if (h * derivative < 0) radius = Math.Min(radius, .99 * Math.Abs(h / derivative));
                    }

                    Point3D Ray(Point3D q, Point3D d) => new(q.X + radius * d.X, q.Y + radius * d.Y, q.Z + radius * d.Z);

                    // Keeps roof above base along the frame normal, using the difference of the
                    // two ray directions as the rate.
                    Constrain(Dot3(gap, frame.Normal), Dot3(Minus(roofDirection, baseDirection), frame.Normal));
                    // Keeps the roof ray from crossing the base surface's tangent plane at this
                    // vertex.
                    Constrain(Dot3(gap, baseJet.Normal), Dot3(roofDirection, baseJet.Normal));
                    // Keeps the base ray from crossing the roof surface's tangent plane. The sign
                    // is flipped because the base moves toward the roof from the other side.
                    Constrain(Dot3(gap, roofJet.Normal), -Dot3(baseDirection, roofJet.Normal));
                    // Rays shorter than four tolerances would create near-duplicate nodes, so they
                    // collapse to the vertex itself.
                    if (radius < tol * 4) radius = 0;
                    minimum = Math.Min(minimum, radius);
                    maximum = Math.Max(maximum, radius);
                    // Records whether any ray ended noticeably short of the requested distance.
                    // The slack is the larger of four tolerances and a relative 1e-8.
                    limited |= radius < distance - Math.Max(tol * 4, distance * 1e-8);
                    var point = new XY(here.X + radius * cos, here.Y + radius * sin);
                    // Skips ray ends within tol of the previous one in this fan, such as the
                    // zero-length rays of a constrained or degenerate vertex. The first ray of a
                    // fan is always kept, so each row has at least one point.
                    if (row.Count <= 0 || !(Distance(point, row[^1].P) <= tol))
                    {
                        // Only rays with positive length are marked extrapolated and carry their
                        // ray number. BorderCrossing later reports those numbers.
                        var pair = new Pair(point, Ray(contacts[vertex].Roof, roofDirection), Ray(contacts[vertex].Base, baseDirection), radius > 0, radius > 0 ? [number] : null);
                        row.Add(pair);
                        border.Add(pair);
                        // Connects the boundary vertex to the ray end and chains consecutive ray
                        // ends, so the fan becomes fixed edges in the next triangulation.
                        plan.Edge(here, point);
                        if (row.Count > 1) plan.Edge(row[^2].P, point);
                    }
                }
                added.Add(row.ToArray());
            }
            // Closes the outer ring by joining the last ray end of each fan to the first ray end
            // of the next.
            for (int k = 0; k < added.Count; k++) plan.Edge(added[k][^1].P, added[(k + 1) % added.Count][0].P);
            return new Border(border.ToArray(), minimum, maximum, limited);
        }

        #region Helpers

        /// <summary>
        /// Linear map from a plan direction to a 3D direction: U is the response to unit x and V to
        /// unit y.
        /// </summary>
        sealed record Jet(Point3D U, Point3D V)
        {
            public Point3D Direction(double x, double y) => new Point3D(U.X * x + V.X * y, U.Y * x + V.Y * y, U.Z * x + V.Z * y);

            /// <summary>
            /// Unit normal of the plane spanned by U and V, or the zero vector when they are nearly
            /// parallel. A zero normal turns the matching Constrain call into a no-op.
            /// </summary>
            public Point3D Normal
            {
                get
                {
                    var value = Cross3(U, V);
                    double length = Length3(value);
                    return length > 1e-15 ? new Point3D(value.X / length, value.Y / length, value.Z / length) : default;
                }
            }
        }

        readonly record struct XY(double X, double Y);

        /// <summary>
        /// Accumulates plan vertices and constraint segments for the triangulator. Points are
        /// stored relative to (x, y) and snapped to a grid of cell size tolerance, so repeated
        /// inputs reuse one vertex.
        /// </summary>
        sealed class Plan(double x, double y, double tolerance)
        {
            readonly double ox = x, oy = y, tol = tolerance;
            readonly Dictionary<(long x, long y), Vertex> vertices = [];
            readonly HashSet<(int A, int B)> edges = [];
            readonly Polygon polygon = new Polygon();

            public Vertex Add(XY p)
            {
                // Points rounding to the same grid cell share a key, so points closer than about
                // half a tolerance per axis merge.
                var key = ((long)Math.Round((p.X - ox) / tol), (long)Math.Round((p.Y - oy) / tol));
                if (vertices.TryGetValue(key, out var existing)) return existing;
                // Caps the number of distinct vertices at 50000.
                if (vertices.Count >= 50000) throw new ArgumentException("TooDense");
                var vertex = new Vertex(p.X - ox, p.Y - oy)
                {
                    Label = vertices.Count + 1
                };
                vertices.Add(key, vertex);
                polygon.Add(vertex);
                return vertex;
            }

            public void Edge(XY a, XY b)
            {
                var first = Add(a);
                var second = Add(b);
                // Both ends snapped to the same vertex, so there is no segment to add.
                if (first == second) return;
                var key = (Math.Min(first.Label, second.Label), Math.Max(first.Label, second.Label));
                // The label pair is unordered, so a segment added in either direction is stored
                // once.
                if (edges.Add(key)) polygon.Add(new Segment(first, second, 0));
            }

            public (XY[] Vertices, int[][] Triangles) Mesh(CancellationToken token, bool convexHull = true)
            {
                token.ThrowIfCancellationRequested();
                // The triangulator receives the accumulated vertices and segments.
                var mesh = polygon.Triangulate(convexHull, token, false, tol);
                token.ThrowIfCancellationRequested();
                var source = mesh.Vertices.ToArray();
                // Maps the triangulator's vertex IDs to positions in the returned vertex array.
                var id = source.Select((v, i) => (v.ID, i)).ToDictionary(p => p.ID, p => p.i);
                var coordinates = source.Select(v => new XY(v.X + ox, v.Y + oy)).ToArray();
                var triangles = mesh.Triangles.Select(t => new[] { id[t.GetVertexID(0)], id[t.GetVertexID(1)], id[t.GetVertexID(2)] }).ToArray();
                foreach (var triangle in triangles)
                    if (Cross(coordinates[triangle[0]], coordinates[triangle[1]], coordinates[triangle[2]]) < 0) (triangle[1], triangle[2]) = (triangle[2], triangle[1]);
                return (coordinates, triangles);
            }
        }

        /// <summary>
        /// One plan position with its roof and base points. Extrapolated marks points produced by
        /// border rays, and Rays lists the ray numbers that contributed to the point.
        /// </summary>
        sealed record Pair(XY P, Point3D Roof, Point3D Base, bool Extrapolated = false, int[] Rays = null);

        /// <summary>
        /// Node of a bounding-box tree over upper-surface patches. Leaves hold Indices; inner nodes
        /// hold Left and Right.
        /// </summary>
        sealed class CutTree
        {
            public double X0, X1, Y0, Y1;
            public CutTree Left, Right;
            public int[] Indices = [];
        }

        static IEnumerable<(int a, int b)> Edges(int[] f)
        {
            yield return (f[0], f[1]);
            yield return (f[1], f[2]);
            yield return (f[2], f[0]);
        }

        /// <summary>
        /// Twice the signed area of triangle abc, positive when a, b, c run counterclockwise.
        /// </summary>
        static double Cross(XY a, XY b, XY c) => (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X);

        static double Distance(XY a, XY b) => Math.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y));

        /// <summary>
        /// Parameter of p's projection onto the line through a and b: 0 at a and 1 at b. It divides
        /// by zero when a equals b.
        /// </summary>
        static double Fraction(XY p, XY a, XY b) => ((p.X - a.X) * (b.X - a.X) + (p.Y - a.Y) * (b.Y - a.Y)) / ((b.X - a.X) * (b.X - a.X) + (b.Y - a.Y) * (b.Y - a.Y));

        /// <summary>
        /// True only when each segment's endpoints lie strictly on opposite sides of the other.
        /// Touching ends and collinear overlaps are not counted, and the tol² margin absorbs
        /// rounding.
        /// </summary>
        static bool ProperCross(XY a, XY b, XY c, XY d, double tol) =>
            Cross(a, b, c) * Cross(a, b, d) < -tol * tol && Cross(c, d, a) * Cross(c, d, b) < -tol * tol;

        static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);

        static Point3D Mix(Point3D a, Point3D b, double t) => new(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t, a.Z + (b.Z - a.Z) * t);

        static Point3D Minus(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);

        static double Dot3(Point3D a, Point3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;

        static Point3D Cross3(Point3D a, Point3D b) => new(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);

        static double Length3(Point3D a) => Math.Sqrt(Dot3(a, a));
        /// <summary>
        /// Union of two ray lists, treating null as empty. The same array is returned without
        /// copying when both sides hold that array.
        /// </summary>
        static int[] MergeRays(Pair a, Pair b) => a.Rays == null ? b.Rays : b.Rays == null || a.Rays == b.Rays ? a.Rays : a.Rays.Concat(b.Rays).Distinct().ToArray();

        /// <summary>
        /// Thrown by GenerateCore when roof and base intersect. It carries the ray numbers attached
        /// to the intersecting faces.
        /// </summary>
        sealed class BorderCrossing(int[] rays) : Exception { public int[] Rays { get; } = rays; }

        /// <summary>
        /// Retries the build, halving the scale of every ray blamed by a crossing. A ray blamed
        /// twice runs at a quarter of the requested distance.
        /// </summary>
        public static RoofBaseResult Generate(
            IReadOnlyList<RoofBaseContact> contacts,
            IReadOnlyList<RoofBaseGuide> guides,
            RoofBaseOptions options,
            IReadOnlyList<ProjectionFace> upper = null,
            CancellationToken token = default,
            IProgress<int> progress = null)
        {
            var scales = new Dictionary<int, double>();
            for (int pass = 0; pass < 64; pass++)
            {
                token.ThrowIfCancellationRequested();
                try { return GenerateCore(contacts, guides, options, upper, token, progress, scales); }
                catch (BorderCrossing crossing)
                {
                    // A crossing with no ray numbers lies away from any border ray, so shortening
                    // rays cannot help.
                    if (crossing.Rays.Length == 0) throw new ArgumentException("CrossingSurfaces");
                    foreach (int ray in crossing.Rays) scales[ray] = scales.GetValueOrDefault(ray, 1) * .5;
                }
            }
            throw new ArgumentException("CrossingSurfaces");
        }

        /// <summary>
        /// Validates the inputs, builds the plan mesh and optional border, refines, assembles the
        /// surfaces and solid, checks crossings, optionally clips, and measures the result.
        /// </summary>
        static RoofBaseResult GenerateCore(
            IReadOnlyList<RoofBaseContact> contacts, IReadOnlyList<RoofBaseGuide> guides, RoofBaseOptions options,
            IReadOnlyList<ProjectionFace> upper, CancellationToken token, IProgress<int> progress, IReadOnlyDictionary<int, double> scales)
        {
            token.ThrowIfCancellationRequested();
            var items = contacts.ToArray();
            // Needs at least three contacts, each from a different hole.
            if (items.Length < 3 || items.Select(c => c.Hole).Distinct().Count() != items.Length) throw new ArgumentException("NeedContacts");
            if (items.Length > 2000 || guides.Count > 2000) throw new ArgumentException("TooDense");
            // Contact IDs must be unique, all points finite, and each roof point must differ from
            // its base point.
            if (items.Select(c => c.Id).Distinct().Count() != items.Length || items.Any(c => !Finite(c.Roof) || !Finite(c.Base) || Length3(Minus(c.Roof, c.Base)) < 1e-8))
                throw new ArgumentException("InvalidContacts");
            if (!double.IsFinite(options.Step) || options.Step <= 0 || !double.IsFinite(options.Extrapolation) || options.Extrapolation < 0)
                throw new ArgumentException("InvalidParameters");
            var ids = items.Select(c => c.Id).ToHashSet();
            if (guides.Any(g => g.First == g.Second || !ids.Contains(g.First) || !ids.Contains(g.Second))) throw new ArgumentException("InvalidGuide");

            PentahedralPreparation.Frame frame;
            // The frame is fitted to roof–base midpoints. A fitting failure is reported as lack of
            // area.
            try { frame = PentahedralPreparation.FitFrame(items.Select(c => Mix(c.Roof, c.Base, .5)).ToArray()); }
            catch (ArgumentException) { throw new ArgumentException("NeedArea"); }
            // Signed roof-minus-base thickness along the frame normal, one per contact.
            var gaps = items.Select(c => Dot3(Minus(c.Roof, c.Base), frame.Normal)).ToArray();
            // Every contact must have a non-zero thickness with the same sign, so the roof stays
            // on one side of the base throughout.
            if (gaps.Any(t => Math.Abs(t) < 1e-8) || gaps.Any(t => t > 0) && gaps.Any(t => t < 0)) throw new ArgumentException("InvalidContacts");

            var pairs = items.Select(c =>
            {
                // Each contact's plan position is its midpoint expressed in frame coordinates.
                var local = frame.Local(Mix(c.Roof, c.Base, .5));
                return new Pair(new XY(local.X, local.Y), c.Roof, c.Base);
            }).ToArray();
            double minx = pairs.Min(p => p.P.X), miny = pairs.Min(p => p.P.Y);
            // tol scales with the plan extent, with a floor of 1e-8. For a 1000-unit extent it is
            // 1e-7.
            double size = Math.Max(pairs.Max(p => p.P.X) - minx, pairs.Max(p => p.P.Y) - miny), tol = Math.Max(1e-8, size * 1e-10);
            if (!double.IsFinite(size) || size <= tol) throw new ArgumentException("NeedArea");
            // Rejects more than 400 steps across the extended extent. Size 1000, extrapolation 200
            // and step 3 give (1400/3)² ≈ 217778, which is over the limit.
            if (Math.Pow((size + 2 * options.Extrapolation) / options.Step, 2) > 160000) throw new ArgumentException("TooDense");

            // Contacts that coincide in plan must carry the same roof and base points.
            for (int k = 0; k < pairs.Length; k++)
                for (int j = 0; j < k; j++)
                    if (Distance(pairs[k].P, pairs[j].P) <= tol &&
                        (Length3(Minus(pairs[k].Roof, pairs[j].Roof)) > tol || Length3(Minus(pairs[k].Base, pairs[j].Base)) > tol))
                        throw new ArgumentException("ConflictingContacts");

            var plan = new Plan(minx, miny, tol);
            foreach (var pair in pairs) plan.Add(pair.P);
            var segments = new List<(Pair First, Pair Second)>();
            foreach (var guide in guides)
            {
                // Finds each guide end's pair by contact ID. The ID set check above ensures both
                // are found.
                var first = pairs[Array.FindIndex(items, c => c.Id == guide.First)];
                var second = pairs[Array.FindIndex(items, c => c.Id == guide.Second)];
                if (Distance(first.P, second.P) <= tol) throw new ArgumentException("InvalidGuide");
                // Guides may meet at ends but must not cross an earlier guide strictly.
                foreach (var existing in segments) if (ProperCross(first.P, second.P, existing.First.P, existing.Second.P, tol)) throw new ArgumentException("CrossingGuides");
                // Any contact lying on a guide must match the linear interpolation of the guide's
                // roof and base at that point.
                foreach (var point in pairs)
                {
                    double t = Fraction(point.P, first.P, second.P);
                    if (t >= 0 && t <= 1 && Distance(point.P, new XY(first.P.X + t * (second.P.X - first.P.X), first.P.Y + t * (second.P.Y - first.P.Y))) <= tol &&
                        (Length3(Minus(point.Roof, Mix(first.Roof, second.Roof, t))) > tol || Length3(Minus(point.Base, Mix(first.Base, second.Base, t))) > tol))
                        throw new ArgumentException("ConflictingGuides");
                }
                segments.Add((first, second));
                // Each guide becomes a fixed edge in the plan triangulation.
                plan.Edge(first.P, second.P);
            }

            var mesh = plan.Mesh(token, true);
            if (mesh.Triangles.Length == 0) throw new ArgumentException("NeedArea");

            (long x, long y) Key(XY p) => ((long)Math.Round((p.X - minx) / tol), (long)Math.Round((p.Y - miny) / tol));
            // Gives every first-mesh vertex its roof and base: a contact within tol, otherwise
            // linear interpolation along the guide it lies on.
            var known = mesh.Vertices.Select(p =>
            {
                var best = pairs.MinBy(c => Distance(c.P, p)); if (Distance(best.P, p) <= tol) return best;
                foreach (var segment in segments)
                {
                    double t = Fraction(p, segment.First.P, segment.Second.P);
                    if (t >= 0 && t <= 1 && Distance(p, new XY(segment.First.P.X + t * (segment.Second.P.X - segment.First.P.X), segment.First.P.Y + t * (segment.Second.P.Y - segment.First.P.Y))) <= tol)
                        return new Pair(p, Mix(segment.First.Roof, segment.Second.Roof, t), Mix(segment.First.Base, segment.Second.Base, t));
                }
                // The triangulator produced a vertex that is neither a contact nor on a guide, so
                // it has no defined roof or base.
                throw new ArgumentException("ConflictingGuides");
            }).ToArray();
            // Fixes every edge of the first mesh, so the second triangulation keeps it while
            // adding the border ring.
            foreach (var triangle in mesh.Triangles)
                foreach (var edge in Edges(triangle))
                    plan.Edge(mesh.Vertices[edge.a], mesh.Vertices[edge.b]);

            // Extrapolation shorter than four tolerances is ignored and the mesh keeps its own
            // boundary.
            var border = options.Extrapolation > tol * 4
                ? AddBorder(plan, mesh.Vertices, mesh.Triangles, known, options.Extrapolation, options.Step, tol, frame, scales, token)
                : new Border(known, 0, 0, false);
            known = border.Points;
            // Lookup by grid cell, using the same snapping rule as Plan. The first pair in a cell
            // wins.
            var byPosition = known.GroupBy(p => Key(p.P)).ToDictionary(g => g.Key, g => g.First());
            // Finds the pair for a triangulated vertex: exact grid cell first, then the nearest
            // pair within four tolerances.
            Pair Match(XY p)
            {
                if (byPosition.TryGetValue(Key(p), out var exact)) return exact;
                var near = known.MinBy(n => Distance(n.P, p));
                if (Distance(near.P, p) > tol * 4) throw new ArgumentException("InvalidVolume");
                return near;
            }
            // Distance from p to the nearest vertex of result, not to its surface. An empty mesh
            // gives infinity.
            double Residual(Point3D p, BlockEnvelopeResult result) =>
                result.Vertices.Count == 0 ? double.PositiveInfinity : result.Vertices.Min(q => Length3(Minus(p, q)));

            // With a border, the outer ring already encloses everything, so no convex hull is
            // requested.
            mesh = plan.Mesh(token, options.Extrapolation <= tol * 4);
            var nodes = mesh.Vertices.Select(Match).ToArray();
            progress?.Report(20);
            // Each pass splits every edge longer than 1.5 steps at its midpoint. An edge of length
            // 10 with step 2 is split at 5, then 2.5, so it needs two passes.
            for (int iteration = 0; iteration < 24; iteration++)
            {
                token.ThrowIfCancellationRequested();
                var split = new HashSet<(int, int)>();
                foreach (var t in mesh.Triangles)
                    foreach (var edge in Edges(t))
                        if (Distance(mesh.Vertices[edge.a], mesh.Vertices[edge.b]) > options.Step * 1.5) split.Add((Math.Min(edge.a, edge.b), Math.Max(edge.a, edge.b)));
                // Stops once every edge is short enough.
                if (split.Count == 0) break;

                var vertices = mesh.Vertices.ToList();
                var points = nodes.ToList();
                var mids = new Dictionary<(int, int), int>();
                int Mid(int a, int b) => mids.GetValueOrDefault((Math.Min(a, b), Math.Max(a, b)), -1);
                // Midpoints take averaged roof and base values, are extrapolated if either end is,
                // and inherit both ends' ray numbers.
                foreach (var edge in split)
                {
                    mids[edge] = vertices.Count;
                    var midpoint = new XY((mesh.Vertices[edge.Item1].X + mesh.Vertices[edge.Item2].X) / 2, (mesh.Vertices[edge.Item1].Y + mesh.Vertices[edge.Item2].Y) / 2);
                    vertices.Add(midpoint);
                    points.Add(new Pair(midpoint, Mix(nodes[edge.Item1].Roof, nodes[edge.Item2].Roof, .5), Mix(nodes[edge.Item1].Base, nodes[edge.Item2].Base, .5), nodes[edge.Item1].Extrapolated || nodes[edge.Item2].Extrapolated, MergeRays(nodes[edge.Item1], nodes[edge.Item2])));
                }
                // Caps the refined mesh at 50000 vertices.
                if (vertices.Count > 50000) throw new ArgumentException("TooDense");

                var replacement = new List<int[]>();
                foreach (var triangle in mesh.Triangles)
                {
                    // Split-edge midpoints are looked up per edge. Neighbouring triangles share
                    // the same midpoint index, so the mesh stays conforming.
                    int a = triangle[0], B = triangle[1], c = triangle[2];
                    int ab = Mid(a, B), bc = Mid(B, c), ca = Mid(c, a);
                    int splitCount = (ab >= 0 ? 1 : 0) + (bc >= 0 ? 1 : 0) + (ca >= 0 ? 1 : 0);
                    if (splitCount == 0) { replacement.Add(triangle); continue; }
                    // All three edges split: four triangles, corner triangles plus the middle one,
                    // in the parent's winding.
                    if (splitCount == 3) { replacement.AddRange([[a, ab, ca], [ab, B, bc], [ca, bc, c], [ab, bc, ca]]); continue; }
                    // Rotates the corners so that ab is the split edge when one is split, or the
                    // unsplit edge when two are.
                    for (int k = 0; k < 3 && (splitCount == 1 && ab < 0 || splitCount == 2 && ab >= 0); k++)
                        (a, B, c, ab, bc, ca) = (B, c, a, bc, ca, ab);
                    // One split edge: the triangle is halved through the opposite corner c.
                    if (splitCount == 1) replacement.AddRange([[a, ab, c], [ab, B, c]]);
                    else
                    {
                        replacement.Add([c, ca, bc]);
                        // Two split edges leave a corner triangle at c and a quad a, B, bc, ca.
                        // The quad is divided along its shorter diagonal.
                        if (Distance(vertices[a], vertices[bc]) <= Distance(vertices[B], vertices[ca]))
                            replacement.AddRange([[a, B, bc], [a, bc, ca]]);
                        else
                            replacement.AddRange([[a, B, ca], [B, bc, ca]]);
                    }
                }
                mesh = (vertices.ToArray(), replacement.ToArray());
                nodes = points.ToArray();

                // A 24th pass that still found long edges ends in TooDense.
                if (iteration == 23) throw new ArgumentException("TooDense");
            }
            progress?.Report(50);

            // True for nodes created by border rays or derived from them.
            bool First(int i) => nodes[i].Extrapolated;
            // Ray numbers carried by the three nodes of a face.
            IEnumerable<int> Rays(int face) => mesh.Triangles[face].SelectMany(i => nodes[i].Rays ?? Array.Empty<int>());
            // Ray numbers from both faces of an intersecting pair.
            IEnumerable<int> Shared((int A, int B) h) => Rays(h.A).Concat(Rays(h.B));
            // Adapts a surface mesh to the intersection routine's input form.
            MeshIntersections.Source Surface(BlockEnvelopeResult result) => new MeshIntersections.Source(
                result.Vertices.Select(p => new TriVertex(p, 0, 0f)).ToArray(),
                result.Triangles.Select(t => new GarmeRen.Triangle { V0 = t.A, V1 = t.B, V2 = t.C }).ToArray());

            var roof = GalvaRo.Surfaces.RoofBaseModel.EmptyMesh(); var bottom = RoofBaseModel.EmptyMesh(); var solid = RoofBaseModel.EmptyMesh();
            foreach (var node in nodes)
            {
                roof.Vertices.Add(node.Roof);
                bottom.Vertices.Add(node.Base);
                // The solid's vertices interleave the two surfaces: node i has its roof at 2i and
                // its base at 2i+1.
                solid.Vertices.Add(node.Roof);
                solid.Vertices.Add(node.Base);
            }
            double area = 0, extrapolated = 0;
            var edges = new Dictionary<(int A, int B), (int A, int B, int Count)>();
            foreach (var t in mesh.Triangles)
            {
                // Signed plan area of the triangle, in the mesh's winding.
                double value = Cross(nodes[t[0]].P, nodes[t[1]].P, nodes[t[2]].P) / 2;
                area += value;
                // Triangles touching any extrapolated node count fully toward the extrapolated
                // area.
                if (t.Any(First)) extrapolated += value;
                roof.Triangles.Add(new(t[0], t[1], t[2], options.ColorArgb));
                // Reversed winding gives the base faces the opposite orientation to the roof
                // faces.
                bottom.Triangles.Add(new(t[0], t[2], t[1], options.ColorArgb));
                solid.Triangles.Add(new(2 * t[0], 2 * t[1], 2 * t[2], options.ColorArgb));
                // The base cap of the solid uses odd indices and the reversed winding, so the cap
                // faces the other way from the roof cap.
                solid.Triangles.Add(new(2 * t[0] + 1, 2 * t[2] + 1, 2 * t[1] + 1, options.ColorArgb));
                foreach (var edge in Edges(t))
                {
                    var key = (Math.Min(edge.a, edge.b), Math.Max(edge.a, edge.b));
                    edges.TryGetValue(key, out var count);
                    edges[key] = (edge.a, edge.b, count.Count + 1);
                }
            }
            // Edges used by one triangle lie on the outer boundary. Each gets a wall quad: roof A,
            // base A, base B, roof B.
            foreach (var edge in edges.Values.Where(e => e.Count == 1))
            {
                // The index order chooses which diagonal splits the quad. Both branches keep the
                // same winding around it.
                if (edge.A < edge.B)
                {
                    solid.Triangles.Add(new(2 * edge.A, 2 * edge.A + 1, 2 * edge.B, options.ColorArgb));
                    solid.Triangles.Add(new(2 * edge.A + 1, 2 * edge.B + 1, 2 * edge.B, options.ColorArgb));
                }
                else
                {
                    solid.Triangles.Add(new(2 * edge.A, 2 * edge.A + 1, 2 * edge.B + 1, options.ColorArgb));
                    solid.Triangles.Add(new(2 * edge.A, 2 * edge.B + 1, 2 * edge.B, options.ColorArgb));
                }
            }
            // All gaps share a sign, so the first decides. When the roof lies below the base along
            // the normal, every triangle is flipped.
            if (gaps[0] < 0)
            {
                foreach (var surface in new[] { roof, bottom, solid })
                    for (int i = 0; i < surface.Triangles.Count; i++)
                    {
                        var t = surface.Triangles[i];
                        surface.Triangles[i] = new(t.A, t.C, t.B, t.ColorArgb);
                    }
            }

            // Crossings are only checked with a border, since border rays are the only thing a
            // retry can shorten.
            if (options.Extrapolation > tol * 4)
            {
                var transverse = MeshIntersections.FindTransverseIntersections(Surface(roof), Surface(bottom), 256, token);
                // Reports the ray numbers of all intersecting face pairs, so Generate can halve
                // them.
                if (transverse.Length > 0) throw new BorderCrossing([.. transverse.SelectMany(Shared).Distinct()]);
            }

            int clipped = 0;
            if (upper != null)
            {
                // Replaces the surfaces, area and extrapolated area with the parts below the upper
                // surface.
                var cut = ClipPairedMesh(nodes, mesh.Triangles, upper, options.ColorArgb, frame, tol, token);
                roof = cut.Roof;
                bottom = cut.Base;
                solid = cut.Solid;
                area = cut.Area;
                clipped = cut.ClippedNodes;
                extrapolated = cut.ExtrapolatedArea;
            }
            if (solid.Triangles.Count == 0) throw new ArgumentException("EmptyModel");

            double volume;
            try
            {
                // Volume of the closed solid. Failures from the volume routine are rethrown as
                // InvalidVolume with the original as the inner error.
                volume = ClosedTriangleVolume.Calculate(
                    [.. solid.Triangles.Select(f => new ProjectionFace(solid.Vertices[f.A], solid.Vertices[f.B], solid.Vertices[f.C]))],
                    token, false).Volume;
            }
            catch (ArgumentException error)
            {
                throw new ArgumentException("InvalidVolume", error);
            }

            double gap = 0, gapping = 0;
            int rejected = 0;
            // Each contact is checked against the nearest roof vertex and the nearest base vertex.
            // A point farther than ten tolerances counts as rejected.
            foreach (var contact in items)
            {
                double rg = Residual(contact.Roof, roof), bg = Residual(contact.Base, bottom);
                // Roof and base are counted separately, so one contact can add 2 to rejected. Only
                // accepted residuals feed the maximum gap.
                if (rg > tol * 10) rejected++; else gap = Math.Max(gap, rg);
                if (bg > tol * 10) rejected++; else gapping = Math.Max(gapping, bg);
            }
            progress?.Report(100);
            // The dip is the angle between the frame normal and vertical in degrees. A normal Z of
            // 0.866 gives 30.
            return new RoofBaseResult(roof, bottom, solid, volume, area, extrapolated, gap, gapping, rejected, clipped)
            {
                MeanPlaneDip = Math.Acos(Math.Clamp(Math.Abs(frame.Normal.Z), 0, 1)) * 180 / Math.PI,
                RequestedExtension = options.Extrapolation,
                MinimumExtension = border.Minimum,
                MaximumExtension = border.Maximum,
                ExtensionLimited = border.Limited
            };
        }

        /// <summary>
        /// Clips the prism under each plan triangle against the upper surface. Each prism is split
        /// into three tetrahedra, each tetrahedron is clipped by each overlapping upper patch, and
        /// faces are kept with a kind: 1 roof or upper cap, 2 base, 0 side. Faces shared by two
        /// pieces cancel.
        /// </summary>
        static CutResult ClipPairedMesh(
            Pair[] nodes, int[][] faces, IReadOnlyList<ProjectionFace> upper, int color,
            PentahedralPreparation.Frame frame, double tol, CancellationToken token)
        {
            new UpperSurfaceLimit(upper, token);
            // Triangulated envelope of the upper surface. Each face is stored with its plan
            // bounding box.
            var envelope = SurfaceEnvelope.Generate(upper, upper, true, token, null, true);
            var patches = envelope.Triangles.Select(f => new ProjectionFace(envelope.Vertices[f.A], envelope.Vertices[f.B], envelope.Vertices[f.C]))
                .Select(f => (f, Math.Min(f.A.X, Math.Min(f.B.X, f.C.X)), Math.Max(f.A.X, Math.Max(f.B.X, f.C.X)), Math.Min(f.A.Y, Math.Min(f.B.Y, f.C.Y)), Math.Max(f.A.Y, Math.Max(f.B.Y, f.C.Y)))).ToArray();
            // Recursively splits patches at the median of their box centers along the wider axis.
            // Leaves hold at most 12 patches.
            CutTree Build(int[] indices)
            {
                token.ThrowIfCancellationRequested();
                var n = new CutTree
                {
                    X0 = indices.Min(i => patches[i].Item2),
                    X1 = indices.Max(i => patches[i].Item3),
                    Y0 = indices.Min(i => patches[i].Item4),
                    Y1 = indices.Max(i => patches[i].Item5)
                };
                if (indices.Length <= 12) { n.Indices = indices; return n; }
                bool vertical = n.X1 - n.X0 >= n.Y1 - n.Y0;
                var sorted = indices.OrderBy(i => vertical ? patches[i].Item2 / 2 + patches[i].Item3 / 2 : patches[i].Item4 / 2 + patches[i].Item5 / 2).ToArray();
                n.Left = Build(sorted[..(sorted.Length / 2)]);
                n.Right = Build(sorted[(sorted.Length / 2)..]);
                return n;
            }
            var root = Build([.. Enumerable.Range(0, patches.Length)]);
            // Point IDs snap 3D positions to a tol grid relative to the first node's base, so
            // points from different cuts merge.
            var origin = nodes[0].Base;
            var positions = new List<Point3D>();
            var ids = new Dictionary<(long, long, long), int>();
            int Id(Point3D p)
            {
                var key = ((long)Math.Round((p.X - origin.X) / tol), (long)Math.Round((p.Y - origin.Y) / tol), (long)Math.Round((p.Z - origin.Z) / tol));
                if (ids.TryGetValue(key, out int value)) return value;
                value = positions.Count;
                positions.Add(p);
                ids.Add(key, value);
                return value;
            }
            // Yields every leaf patch whose box, widened by tol, overlaps the query box. Each
            // patch sits in one leaf, so none repeats.
            IEnumerable<int> Query(CutTree n, double x0, double x1, double y0, double y1)
            {
                token.ThrowIfCancellationRequested();
                if (x1 < n.X0 - tol || x0 > n.X1 + tol || y1 < n.Y0 - tol || y0 > n.Y1 + tol) yield break;
                if (n.Left == null) foreach (int i in n.Indices) yield return i;
                else foreach (int i in Query(n.Left, x0, x1, y0, y1).Concat(Query(n.Right, x0, x1, y0, y1))) yield return i;
            }
            bool First(int i) => nodes[i].Extrapolated;

            // Clips convex polyhedron faces to the half-space distance ≥ 0 and caps the cut with a
            // face of the given kind.
            List<CutFace> Cut(List<CutFace> input, Func<Point3D, double> distance, Point3D normal, int kind)
            {
                var values = input.SelectMany(f => f.Points).Select(distance).ToArray();
                // Nothing lies clearly outside, so the input is kept unchanged.
                if (!values.Any(d => d < -tol)) return input;
                // Nothing lies clearly inside, so the whole piece is removed.
                if (!values.Any(d => d > tol)) return [];
                var result = new List<CutFace>();
                var section = new List<Point3D>();
                foreach (var face3 in input)
                {
                    var kept = new List<Point3D>();
                    var polygon = face3.Points;
                    var previous = polygon[^1];
                    double before = distance(previous);
                    foreach (var current in face3.Points)
                    {
                        double after = distance(current);
                        // Values within tol count as on the plane, so near-touching vertices
                        // neither cut nor vanish.
                        if (Math.Abs(before) <= tol) before = 0;
                        if (Math.Abs(after) <= tol) after = 0;
                        bool previousIn = before >= 0, currentIn = after >= 0;
                        if (previousIn != currentIn)
                        {
                            // Crossing point at the fraction where the distance reaches zero.
                            // Before 2 and after -6 give 0.25 along the edge.
                            var value = Mix(previous, current, before / (before - after));
                            kept.Add(value);
                            section.Add(value);
                        }
                        if (currentIn) kept.Add(current);
                        // Points lying exactly on the plane also belong to the cap.
                        if (after == 0) section.Add(current);
                        previous = current;
                        before = after;
                    }
                    // Merges points that snap to the same ID. Faces reduced below three points are
                    // dropped.
                    kept = [.. kept.DistinctBy(Id)];
                    if (kept.Count >= 3) result.Add(new CutFace(kept, face3.Kind, face3.Extrapolated));
                }
                section = [.. section.DistinctBy(Id)];
                if (section.Count >= 3)
                {
                    // Orders the cap points by angle around their centroid in the plane's frame.
                    // The reversal sets the cap's winding.
                    var center = new Point3D(section.Average(p => p.X), section.Average(p => p.Y), section.Average(p => p.Z));
                    var axis = Minus(section[0], center);
                    var tangent = Cross3(normal, axis);
                    section = [.. section.OrderBy(p => Math.Atan2(Dot3(Minus(p, center), tangent) / Math.Max(1e-30, Length3(tangent)), Dot3(Minus(p, center), axis) / Math.Max(1e-30, Length3(axis)))).Reverse()];
                    result.Add(new CutFace(section, kind, input.Any(f => f.Extrapolated)));
                }
                return result;
            }

            var cuts = new Dictionary<string, (int[] Points, int Kind, bool Extrapolated)>();
            int clipped = 0;
            // Each plan triangle's vertex indices are sorted, so every prism splits a shared side
            // quad along the same diagonal, from the lower index's base to the higher index's
            // roof. Matching faces then cancel.
            foreach (var face in faces)
            {
                token.ThrowIfCancellationRequested();
                var ids3 = face.Order().ToArray();
                // Indices 0–2 are base points and 3–5 roof points, in sorted node order.
                var p = new[] { nodes[ids3[0]].Base, nodes[ids3[1]].Base, nodes[ids3[2]].Base, nodes[ids3[0]].Roof, nodes[ids3[1]].Roof, nodes[ids3[2]].Roof };
                double fx0 = p.Min(q => q.X), fx1 = p.Max(q => q.X), fy0 = p.Min(q => q.Y), fy1 = p.Max(q => q.Y);
                foreach (int k in Query(root, fx0, fx1, fy0, fy1))
                {
                    token.ThrowIfCancellationRequested();
                    var (t, x0, x1, y0, y1) = patches[k];
                    if (fx1 < x0 - tol || fx0 > x1 + tol || fy1 < y0 - tol || fy0 > y1 + tol) continue;
                    // Twice the patch's signed plan area. Its sign orients the edge normals below
                    // inward.
                    double det = (t.B.X - t.A.X) * (t.C.Y - t.A.Y) - (t.B.Y - t.A.Y) * (t.C.X - t.A.X);
                    double orientation = Math.Sign(det);
                    // Slope of the patch plane: gx is dz/dx and gy is dz/dy.
                    double gx = ((t.B.Z - t.A.Z) * (t.C.Y - t.A.Y) - (t.C.Z - t.A.Z) * (t.B.Y - t.A.Y)) / det;
                    double gy = ((t.B.X - t.A.X) * (t.C.Z - t.A.Z) - (t.C.X - t.A.X) * (t.B.Z - t.A.Z)) / det;
                    // Vertical distance from v up to the patch plane. Positive means v lies below
                    // the upper surface.
                    double Height(Point3D v) => t.A.Z + gx * (v.X - t.A.X) + gy * (v.Y - t.A.Y) - v.Z;
                    foreach (var tetra in new[] { new[] { 0, 1, 2, 5 }, new[] { 0, 1, 4, 5 }, new[] { 0, 3, 4, 5 } })
                    {
                        var q = tetra.Select(i => p[i]).ToArray();
                        // Skips tetrahedra whose triple product is within tol³ of zero, which have
                        // no volume to clip.
                        if (Math.Abs(Dot3(Minus(q[1], q[0]), Cross3(Minus(q[2], q[0]), Minus(q[3], q[0])))) <= tol * tol * tol) continue;
                        var center = new Point3D(q.Average(v => v.X), q.Average(v => v.Y), q.Average(v => v.Z));
                        var parts = new List<CutFace>();
                        foreach (int[] f in new[] { new[] { 0, 1, 2 }, new[] { 0, 3, 1 }, new[] { 0, 2, 3 }, new[] { 1, 3, 2 } })
                        {
                            var points = f.Select(i => q[i]).ToList();
                            // Turns each face so its normal points away from the tetrahedron's
                            // center.
                            if (Dot3(Cross3(Minus(points[1], points[0]), Minus(points[2], points[0])), Minus(center, points[0])) > 0) points.Reverse();
                            // Faces with all three points on the roof are kind 1, all on the base
                            // kind 2, mixed kind 0.
                            int kind = f.All(i => tetra[i] >= 3) ? 1 : f.All(i => tetra[i] < 3) ? 2 : 0;
                            parts.Add(new CutFace(points, kind, face.Any(First)));
                        }
                        foreach (var (s0, s1) in new[] { (t.A, t.B), (t.B, t.C), (t.C, t.A) })
                        {
                            double length = Math.Sqrt((s1.X - s0.X) * (s1.X - s0.X) + (s1.Y - s0.Y) * (s1.Y - s0.Y));
                            // The edge's left normal times the orientation sign points into the
                            // patch's plan triangle, so the three cuts keep only the part over
                            // this patch.
                            var normal = new Point3D(-orientation * (s1.Y - s0.Y) / length, orientation * (s1.X - s0.X) / length, 0.0);
                            parts = Cut(parts, v => Dot3(Minus(v, s0), normal), normal, 0);
                            if (parts.Count == 0) break;
                        }
                        if (parts.Count == 0) continue;
                        // Counts tetrahedron-patch pairs with any point above the upper surface,
                        // which is the count reported as clipped nodes.
                        if (parts.SelectMany(c => c.Points).Any(v => Height(v) < -tol)) clipped++;
                        // Keeps the part below the patch plane. The new cap is kind 1, like the
                        // roof.
                        parts = Cut(parts, Height, new Point3D(gx, gy, -1), 1);
                        foreach (var cut in parts)
                        {
                            var output = cut.Points.Select(Id).Distinct().ToArray();
                            if (output.Length < 3) continue;
                            string torn = string.Join(",", output.Order());
                            // A face key seen twice is removed, so interior faces between adjacent
                            // pieces cancel and only the boundary remains.
                            if (!cuts.Remove(torn)) cuts.Add(torn, (output, cut.Kind, cut.Extrapolated));
                        }
                    }
                }
            }

            // Copies a mesh, keeping only the vertices its triangles use, renumbered in order of
            // first use.
            BlockEnvelopeResult Convert(BlockEnvelopeResult mesh)
            {
                var result = EmptyMesh();
                var map = new Dictionary<int, int>();
                int Index(int i)
                {
                    if (map.TryGetValue(i, out int value)) return value;
                    value = result.Vertices.Count;
                    map[i] = value;
                    result.Vertices.Add(mesh.Vertices[i]);
                    return value;
                }
                foreach (var t in mesh.Triangles) result.Triangles.Add(new BlockEnvelopeTriangle(Index(t.A), Index(t.B), Index(t.C), color));
                return result;
            }

            var roof = EmptyMesh(); var bottom = EmptyMesh(); var solid = EmptyMesh();
            foreach (var p in positions) { roof.Vertices.Add(p); bottom.Vertices.Add(p); solid.Vertices.Add(p); }
            double area = 0, extrapolated = 0;
            foreach (var (f, kind, extra) in cuts.Values)
            {
                token.ThrowIfCancellationRequested();
                // Fans each polygon from its smallest vertex ID, which makes the triangulation
                // independent of the starting vertex in the list.
                int p = Array.IndexOf(f, f.Min());
                for (int i = 1; i + 1 < f.Length; i++)
                {
                    int A = f[p], B = f[(p + i) % f.Length], C = f[(p + i + 1) % f.Length];
                    // Drops slivers whose doubled area is at most tol².
                    if (Length3(Cross3(Minus(positions[B], positions[A]), Minus(positions[C], positions[A]))) <= tol * tol) continue;
                    var triangle = new BlockEnvelopeTriangle(A, B, C, color);
                    roof.Triangles.Add(triangle);
                    // Kind 1 faces also go to the second list and add their plan area in frame
                    // coordinates.
                    if (kind == 1)
                    {
                        bottom.Triangles.Add(triangle);
                        var a = frame.Local(positions[A]); var b = frame.Local(positions[B]); var c = frame.Local(positions[C]);
                        double part = Math.Abs((b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)) / 2;
                        area += part;
                        if (extra) extrapolated += part;
                    }
                    if (kind == 2) solid.Triangles.Add(triangle);
                }
            }
            // The record's Roof slot receives the kind 1 faces, Base receives the kind 2 faces,
            // and Solid receives every face.
            return new(Convert(bottom), Convert(solid), Convert(roof), area, extrapolated, clipped);
        }

        /// <summary>
        /// A mesh with no vertices or triangles.
        /// </summary>
        internal static BlockEnvelopeResult EmptyMesh() => new([], [], 0, 0, 0);
        /// <summary>
        /// Clipped meshes and measures returned to GenerateCore.
        /// </summary>
        sealed record CutResult(BlockEnvelopeResult Roof, BlockEnvelopeResult Base, BlockEnvelopeResult Solid, double Area, double ExtrapolatedArea, int ClippedNodes);
        /// <summary>
        /// A planar polygon with its kind and whether it came from extrapolated nodes.
        /// </summary>
        sealed record CutFace(List<Point3D> Points, int Kind, bool Extrapolated = false);

        #endregion
    }
