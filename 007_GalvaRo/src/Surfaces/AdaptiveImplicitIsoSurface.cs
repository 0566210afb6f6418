/*
 * Builds a closed, outward-facing triangle mesh of the region where a scalar field is positive,
 * using an octree over an integer grid that spans the model box. Control points, interval links
 * and local ellipsoids become boxes with target step sizes. Build splits cells to meet those steps
 * and also wherever a 27-point sample shows a sign change. Patches pairs leaf faces across each
 * face plane, and Extract cuts each cell into tetrahedra from its centre to its face centres and
 * runs marching tetrahedra over them. GenerateWithEllipsoids checks that the mesh is closed and
 * that every checked control lies on its proper side, adding finer boxes around misses for at most
 * four attempts.
 */
using GalvaRo.Blocks;
using GarmeRen;

namespace GalvaRo.Surfaces;

internal sealed class AdaptiveImplicitIsoSurface
{
    /// <summary>
    /// An axis-aligned world box that demands cells no coarser than Step inside it; SurfaceStep,
    /// when finite, also lowers the size down to which cells are still sampled for a sign change.
    /// </summary>
    internal sealed record Feature(
        Point3D Min, Point3D Max, double Step,
        double SurfaceStep = double.PositiveInfinity);
    /// <summary>
    /// Grid span per axis, 2^24 units; each axis of the model box is mapped onto it separately, so
    /// grid cells are boxes scaled per axis rather than world cubes.
    /// </summary>
    private const int Extent = 1 << 24;
    /// <summary>
    /// Deepest level a cell may be split to; a level-23 cell has Size 2, which keeps Size / 2
    /// centres and midpoints on integer grid points, and asking to split it throws.
    /// </summary>
    private const int MaxLevel = 23;
    private readonly Func<Point3D, double> field;
    private readonly LithologyModelParameters options;
    private readonly CancellationToken token;
    private readonly IProgress<int>? progress;
    private readonly double[] dimensions;
    /// <summary>
    /// largest is the longest box side and the unit of Step; coarse is the default step for control
    /// groups; surfaceStep is the default lower limit for sign-change sampling.
    /// </summary>
    private readonly double largest, coarse, surfaceStep;
    private readonly long budget;
    /// <summary>
    /// Counters fed to MemoryCheck, reset at the start of each attempt.
    /// </summary>
    private long cellCount, patchCount;
    private int color;
    /// <summary>
    /// Number of cells wanted across a control's reach or across a link section's height.
    /// </summary>
    private int Divisions => options.ImplicitDetail == ImplicitDetailLevel.Fine ? 6 : 4;
    /// <summary>
    /// Field samples by grid point; a sample's Id is its insertion order, so Ids are unique and
    /// give Vertex a stable edge key. This cache is not cleared between attempts.
    /// </summary>
    private readonly Dictionary<GridPoint, Sample> values = [];
    private readonly List<Cell> leaves = [];
    private readonly List<Feature> features = [];
    private readonly List<Point3D> vertices = [];
    private readonly List<BlockEnvelopeTriangle> triangles = [];
    /// <summary>
    /// Maps an edge of sample Ids, or a single zero-valued sample as (id, id), to its mesh vertex,
    /// so tetrahedra sharing an edge share the vertex.
    /// </summary>
    private readonly Dictionary<(int, int), int> isoEdges = [];
    private readonly record struct GridPoint(int X, int Y, int Z)
    {
        public int At(int axis) => axis == 0 ? X : axis == 1 ? Y : Z;
    }
    private readonly record struct Sample(int Id, Point3D P, double F);
    /// <summary>
    /// Octree node in grid units; Children is null for a leaf, otherwise it holds the eight
    /// half-size children ordered x fastest, then y, then z.
    /// </summary>
    private sealed class Cell
    {
        public Cell(int x, int y, int z, int size, int level)
        { Min = new(x, y, z); Size = size; Level = level; }
        public readonly GridPoint Min;
        public readonly int Size, Level;
        /// <summary>
        /// Size stays a power of two no smaller than 2, so Size / 2 is exact and the centre is a
        /// grid point.
        /// </summary>
        public GridPoint Center => new(Min.X + Size / 2, Min.Y + Size / 2, Min.Z + Size / 2);
        public Cell[]? Children;
    }
    /// <summary>
    /// A square on a face plane: Axis is the normal axis, Plane its coordinate, U and V the lower
    /// corner on the other two axes, and Size the side length.
    /// </summary>
    private readonly record struct PatchKey(int Axis, int Plane, int U, int V, int Size);
    /// <summary>
    /// Centers holds the centres of the leaf cells on each side of the square: one on the model
    /// boundary, two inside; a third throws in Patches.
    /// </summary>
    private sealed class Patch
    {
        public Patch(PatchKey key) { Key = key; }
        public readonly PatchKey Key;
        public readonly List<GridPoint> Centers = new(2);
    }
    /// <summary>
    /// An axis-parallel grid line: Axis is its direction, and A and B are the fixed coordinates on
    /// U(Axis) and V(Axis).
    /// </summary>
    private readonly record struct LineKey(int Axis, int A, int B);
    private AdaptiveImplicitIsoSurface(Func<Point3D, double> field, LithologyModelParameters options,
        CancellationToken token, IProgress<int>? progress)
    {
        this.field = field; this.options = options; this.token = token; this.progress = progress;
        dimensions = [options.MaxX - options.MinX, options.MaxY - options.MinY, options.MaxZ - options.MinZ];
        largest = dimensions.Max();
        double minimumRadius = options.Radii().Min();
        int level = (int)options.ImplicitDetail;
        // Example: longest side 1000, smallest radius 100 and detail 2 give coarse = min(250, 25)
        // = 25, and surfaceStep below becomes 25 / 4 = 6.25.
        coarse = Math.Min(largest / 4, minimumRadius / (2 + level));
        surfaceStep = coarse / (1 << level);
        // Rejects a step that is zero, negative, NaN or infinite before any cell is built.
        if (!double.IsFinite(surfaceStep) || surfaceStep <= 0) throw new ArgumentException("InvalidParameters");
        budget = LithologyModelMemory.BudgetBytes();
    }
    private static double Distance(Point3D a, Point3D b) =>
        Math.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y) + (a.Z - b.Z) * (a.Z - b.Z));
    /// <summary>
    /// Shifts all three coordinates by r; used with -r and +r it gives the corners of a cube of
    /// half-width r around p.
    /// </summary>
    private static Point3D Offset(Point3D p, double r) => new(p.X + r, p.Y + r, p.Z + r);
    /// <summary>
    /// Converts a world length along direction into the Step scale of grid cells. A cell of Step s
    /// spans s * dimensions[k] / largest along axis k, so with sides 100, 50 and 25 a step of 2
    /// along Z becomes 2 * 100 / 25 = 8. Off-axis directions mix the sides weighted by the absolute
    /// components; a zero direction returns step unchanged.
    /// </summary>
    private double ProjectedStep(double step, Point3D direction)
    {
        double length = Math.Sqrt(
            direction.X * direction.X + direction.Y * direction.Y + direction.Z * direction.Z);
        if (length <= 0) return step;
        double projected = (Math.Abs(direction.X) * dimensions[0] +
            Math.Abs(direction.Y) * dimensions[1] +
            Math.Abs(direction.Z) * dimensions[2]) / length;
        return step * largest / projected;
    }
    /// <summary>
    /// Grid 0 maps to the box minimum and Extent to its maximum, each axis scaled by its own side.
    /// </summary>
    private Point3D World(GridPoint g) => new(options.MinX + dimensions[0] * (g.X / (double)Extent),
        options.MinY + dimensions[1] * (g.Y / (double)Extent), options.MinZ + dimensions[2] * (g.Z / (double)Extent));
    /// <summary>
    /// Returns the cached sample, or evaluates the field once at the grid point's world position
    /// and stores it.
    /// </summary>
    private Sample Value(GridPoint g)
    {
        if (values.TryGetValue(g, out Sample sample)) return sample;
        // Checks cancellation and the memory budget on every 256th new sample, including the
        // first.
        if ((values.Count & 255) == 0) { token.ThrowIfCancellationRequested(); MemoryCheck(); }
        var p = World(g);
        double f = field(p);
        // A NaN or infinite value would break the sign tests and interpolation, so it aborts the
        // whole run.
        if (!double.IsFinite(f)) throw new ArgumentException("ImplicitFitFailed");
        sample = new(values.Count, p, f);
        values.Add(g, sample); return sample;
    }
    /// <summary>
    /// Estimates memory use from fixed per-item byte costs for cells, patches, samples, vertices
    /// and triangles, and throws once the estimate exceeds the budget.
    /// </summary>
    private void MemoryCheck()
    {
        long cost = cellCount * 320 + patchCount * 1400 + values.Count * 128L +
            vertices.Count * 80L + triangles.Count * 480L;
        if (cost > budget) throw new ArgumentException("ImplicitTooDense");
    }
    /// <summary>
    /// U and V give the two axes other than axis in increasing order: X has (Y, Z), Y has (X, Z), Z
    /// has (X, Y).
    /// </summary>
    private static int U(int axis) => axis == 0 ? 1 : 0;
    private static int V(int axis) => axis == 2 ? 1 : 2;
    /// <summary>
    /// Places plane on the normal axis and u, v on the axes that U and V give.
    /// </summary>
    private static GridPoint FacePoint(int axis, int plane, int u, int v) => axis switch
    {
        0 => new(plane, u, v), 1 => new(u, plane, v), _ => new(u, v, plane)
    };
    /// <summary>
    /// Fills the features list with refinement boxes; all steps are in Step scale, converted by
    /// ProjectedStep wherever a direction is known.
    /// </summary>
    private void AddFeatures(IReadOnlyList<ImplicitControl> controls,
        IReadOnlyList<ImplicitIntervalLink> links, IReadOnlyList<ImplicitLocalEllipsoid> local)
    {
        // Each control source gets its bounding box padded by Range at the coarse step.
        foreach (var group in controls.GroupBy(c => c.Source))
        {
            token.ThrowIfCancellationRequested();
            double halo = options.Range;
            features.Add(new(new(group.Min(c => c.Position.X) - halo, group.Min(c => c.Position.Y) - halo,
                group.Min(c => c.Position.Z) - halo), new(group.Max(c => c.Position.X) + halo,
                group.Max(c => c.Position.Y) + halo, group.Max(c => c.Position.Z) + halo), coarse));
            // Confident contacts are the points the surface should pass through; each confident
            // non-contact control below gets a finer box sized by its distance to them.
            var unsigned = group.Where(c => c.Kind == ImplicitControlKind.Contact && c.Confidence >= 1).ToArray();
            foreach (var control in group.Where(c => c.Confidence >= 1 && c.Kind != ImplicitControlKind.Contact))
            {
                token.ThrowIfCancellationRequested();
                // With no contacts the separation falls back to coarse and the normal to (1, 1,
                // 1).
                double separation = unsigned.Length == 0 ? coarse :
                    unsigned.Min(p => Distance(control.Position, p.Position));
                // A control sitting exactly on a contact gives no usable reach, so it is skipped.
                if (separation <= 0) continue;
                var nearest = unsigned.OrderBy(p => Distance(control.Position, p.Position)).FirstOrDefault();
                double reach = separation * 2;
                var normal = nearest is null ? new Point3D(1, 1, 1) :
                    new Point3D(nearest.Position.X - control.Position.X,
                        nearest.Position.Y - control.Position.Y, nearest.Position.Z - control.Position.Z);
                if (nearest is not null)
                {
                    var target = nearest.Position;
                    double dx = target.X - control.Position.X, dy = target.Y - control.Position.Y,
                        dz = target.Z - control.Position.Z;
                    // Looks for the closest contact on the opposite side of the control from the
                    // nearest one, by a negative dot product with the direction to that nearest
                    // contact; if one is found, the reach spans both contacts and the normal runs
                    // between them.
                    var behind = unsigned.Where(p => (p.Position.X - control.Position.X) * dx
                        + (p.Position.Y - control.Position.Y) * dy + (p.Position.Z - control.Position.Z) * dz < 0)
                        .OrderBy(p => Distance(control.Position, p.Position)).FirstOrDefault();
                    if (behind is not null)
                    {
                        reach = separation + Distance(control.Position, behind.Position);
                        normal = new(behind.Position.X - target.X, behind.Position.Y - target.Y,
                            behind.Position.Z - target.Z);
                    }
                }
                // Example: separation 10 with no far-side contact, Divisions 4 and a normal along
                // the longest side give reach 20 and step 5, and the box below is a cube of
                // half-width 15 around the control.
                double step = ProjectedStep(reach / Divisions, normal);
                // A step no finer than coarse adds nothing beyond the group box.
                if (step >= coarse) continue;
                features.Add(new(Offset(control.Position, -reach * 0.75),
                    Offset(control.Position, reach * 0.75), step));
            }
        }
        foreach (var link in links)
        {
            // Links are ignored entirely when local ellipsoids are in use.
            if (options.UseLocalEllipsoids) continue;
            var sections = ImplicitIntervalLinks.SamplingSections(link, options);
            for (int i = 1; i < sections.Length; i++)
            {
                token.ThrowIfCancellationRequested();
                var a = sections[i - 1]; var b = sections[i];
                var direction = new Point3D(link.End.X - link.Start.X,
                    link.End.Y - link.Start.Y, link.End.Z - link.Start.Z);
                // Cross product of the section's Side vector with the link direction: the normal
                // of the plane that holds both.
                static Point3D Normal(ImplicitIntervalLinks.Section section, Point3D direction) => new(
                    section.Side.Y * direction.Z - section.Side.Z * direction.Y,
                    section.Side.Z * direction.X - section.Side.X * direction.Z,
                    section.Side.X * direction.Y - section.Side.Y * direction.X);
                // Distance from Top to Bottom measured along that normal.
                static double Height(ImplicitIntervalLinks.Section section, Point3D direction)
                {
                    var normal = Normal(section, direction);
                    double length = Math.Sqrt(normal.X * normal.X + normal.Y * normal.Y + normal.Z * normal.Z);
                    return Math.Abs((section.Bottom.X - section.Top.X) * normal.X +
                        (section.Bottom.Y - section.Top.Y) * normal.Y +
                        (section.Bottom.Z - section.Top.Z) * normal.Z) / length;
                }
                double sectionHeight = Math.Min(Height(a, direction), Height(b, direction));
                // Each consecutive section pair gets Divisions cells across its thinner section,
                // and never a step coarser than surfaceStep.
                double cap = Math.Min(surfaceStep, sectionHeight / Divisions);
                var corners = a.Corners().Concat(b.Corners()).ToArray();
                // The padding uses the world-length cap, taken before the projection below
                // converts it to Step scale.
                double countReach = cap * 2;
                cap = Math.Min(ProjectedStep(cap, Normal(a, direction)),
                    ProjectedStep(cap, Normal(b, direction)));
                features.Add(new(new(corners.Min(p => p.X) - countReach, corners.Min(p => p.Y) - countReach,
                    corners.Min(p => p.Z) - countReach), new(corners.Max(p => p.X) + countReach,
                    corners.Max(p => p.Y) + countReach, corners.Max(p => p.Z) + countReach), cap));
            }
        }
        foreach (var ellipsoid in local)
        {
            token.ThrowIfCancellationRequested();
            var definition = ellipsoid.Definition;
            var axes = definition.Axes();
            double[] radii = [definition.RadiusA, definition.RadiusB, definition.RadiusC];
            // Half-width of the ellipsoid's bounding box along world axis k, built from the three
            // axis vectors scaled by their radii.
            double Span(int k) => Math.Sqrt(Enumerable.Range(0, 3)
                .Sum(i => Math.Pow(Axis(axes[i], k) * radii[i], 2)));
            // Each ellipsoid axis is split into 2 + detail parts along its own direction; the
            // finest of the three is the box step, and the sampling step is that divided by
            // 2^detail.
            double Step(int i) => ProjectedStep(radii[i] / (2 + (int)options.ImplicitDetail), axes[i]);
            double step = Enumerable.Range(0, 3).Min(Step);
            features.Add(new(new(definition.X - Span(0), definition.Y - Span(1), definition.Z - Span(2)),
                new(definition.X + Span(0), definition.Y + Span(1), definition.Z + Span(2)), step,
                step / (1 << (int)options.ImplicitDetail)));
        }
        // largest / 2^23 is the Step of a MaxLevel cell, so no finer feature step could ever be
        // met.
        if (features.Any(f => f.Step < largest / Math.Pow(2, MaxLevel))) throw new ArgumentException("ImplicitAdaptiveLimit");
    }
    /// <summary>
    /// Closed overlap test between the cell's world box and the feature box; boxes that only touch
    /// count as intersecting.
    /// </summary>
    private bool Intersects(Cell c, Feature f)
    {
        var min = World(c.Min);
        var max = World(new(c.Min.X + c.Size, c.Min.Y + c.Size, c.Min.Z + c.Size));
        return min.X <= f.Max.X && max.X >= f.Min.X && min.Y <= f.Max.Y && max.Y >= f.Min.Y &&
            min.Z <= f.Max.Z && max.Z >= f.Min.Z;
    }
    /// <summary>
    /// The root's step is largest, and each level halves it.
    /// </summary>
    private double Step(Cell c) => largest * c.Size / Extent;
    /// <summary>
    /// Recursively splits c until its step meets the finest candidate feature and, above the
    /// sampling limit, until no 27-point sample shows a sign change; unsplit cells join leaves.
    /// done and share divide the progress range 0 to 30 among the eight children.
    /// </summary>
    private void Build(Cell c, Feature[] candidates, double done = 0, double share = 30)
    {
        if ((++cellCount & 255) == 0) { token.ThrowIfCancellationRequested(); MemoryCheck(); }
        // target starts at max(coarse, largest / 16), so every leaf is at least that fine even
        // outside all features; sampleTarget starts at surfaceStep.
        double separation = Step(c), target = Math.Max(coarse, largest / 16), sampleTarget = surfaceStep;
        foreach (var f in candidates) { target = Math.Min(target, f.Step); sampleTarget = Math.Min(sampleTarget, f.SurfaceStep); }
        // The relative tolerance keeps a step that equals the target, up to rounding, from forcing
        // one more split.
        bool split = separation > target * (1 + 1e-12);
        if (!split && separation > sampleTarget * (1 + 1e-12))
        {
            double minimum = double.PositiveInfinity, maximum = double.NegativeInfinity;
            // Samples the 3 x 3 x 3 lattice of corners, edge and face midpoints and centre; these
            // points are shared with children and neighbours through the cache.
            for (int k = 0; k <= 2; k++) for (int j = 0; j <= 2; j++) for (int i = 0; i <= 2; i++)
            {
                double f = Value(new(c.Min.X + i * c.Size / 2, c.Min.Y + j * c.Size / 2,
                    c.Min.Z + k * c.Size / 2)).F;
                minimum = Math.Min(minimum, f); maximum = Math.Max(maximum, f);
            }
            // Splits only when the field is positive somewhere and zero or negative elsewhere, the
            // same sign rule Tetra uses.
            split = maximum > 0 && minimum <= 0;
        }
        if (split)
        {
            if (c.Level >= MaxLevel) throw new ArgumentException("ImplicitAdaptiveLimit");
            int size = c.Size / 2;
            c.Children = new Cell[8];
            int n = 0;
            for (int k = 0; k < 2; k++) for (int j = 0; j < 2; j++) for (int i = 0; i < 2; i++)
            {
                var child = new Cell(c.Min.X + i * size, c.Min.Y + j * size,
                    c.Min.Z + k * size, size, c.Level + 1);
                c.Children[n++] = child;
                // Each child sees only the features that overlap it, so deeper calls scan fewer
                // boxes; child n gets the n-th eighth of the parent's progress share.
                Build(child, candidates.Where(f => Intersects(child, f)).ToArray(),
                    done + (n - 1) * share / 8, share / 8);
            }
        }
        else
        {
            leaves.Add(c);
            if ((leaves.Count & 255) == 0) progress?.Report((int)(done + share));
        }
    }
    /// <summary>
    /// Collects the leaves below c that touch the square (u, v, size) on plane from the far side:
    /// with positive, leaves that start at plane, otherwise leaves that end at it. Cells whose
    /// range on axis misses plane, or whose square on the other axes has no overlap of positive
    /// area, are pruned.
    /// </summary>
    private void Neighbours(Cell c, int axis, int plane, int u, int v, int size,
        bool positive, List<Cell> found)
    {
        int min = c.Min.At(axis);
        int cu = c.Min.At(U(axis)), cv = c.Min.At(V(axis));
        if (plane < min || plane > min + c.Size || u >= cu + c.Size || u + size <= cu ||
            v >= cv + c.Size || v + size <= cv) return;
        if (c.Children is null) { if ((positive ? min : min + c.Size) == plane) found.Add(c); return; }
        foreach (var child in c.Children)
            Neighbours(child, axis, plane, u, v, size, positive, found);
    }
    /// <summary>
    /// Octree faces are nested, so the overlap with each neighbour is the smaller square at the
    /// larger origin; a face on the model boundary has no neighbour and becomes one whole patch.
    /// Both cells meeting at a square produce the same key, so the patch collects both centres.
    /// </summary>
    private Dictionary<PatchKey, Patch> Patches(Cell root)
    {
        var patches = new Dictionary<PatchKey, Patch>();
        List<Cell> touching = [];
        int visited = 0;
        foreach (var c in leaves)
        {
            token.ThrowIfCancellationRequested();
            // Maps leaf progress onto the range 30 to 35.
            if ((++visited & 255) == 0) progress?.Report(30 + (int)(5L * visited / leaves.Count));
            for (int axis = 0; axis < 3; axis++) for (int dir = 0; dir < 2; dir++)
            {
                int plane = c.Min.At(axis) + dir * c.Size;
                int u = c.Min.At(U(axis)), v = c.Min.At(V(axis));
                touching.Clear(); Neighbours(root, axis, plane, u, v, c.Size, dir == 1, touching);
                void Add(int pu, int pv, int size)
                {
                    var key = new PatchKey(axis, plane, pu, pv, size);
                    if (!patches.TryGetValue(key, out var p))
                    { patches.Add(key, p = new(key)); if ((++patchCount & 255) == 0) MemoryCheck(); }
                    if (!p.Centers.Contains(c.Center)) p.Centers.Add(c.Center);
                    // More than two cells on one square means leaf faces do not pair up, so the
                    // mesh could not be closed.
                    if (p.Centers.Count > 2) throw new ArgumentException("ImplicitTopology");
                }
                if (touching.Count == 0) Add(u, v, c.Size);
                else foreach (var n in touching)
                    Add(Math.Max(u, n.Min.At(U(axis))), Math.Max(v, n.Min.At(V(axis))), Math.Min(c.Size, n.Size));
            }
        }
        return patches;
    }
    /// <summary>
    /// Two grid points that differ on one axis define an axis-parallel line; returns its key and
    /// the sorted range between them on that axis.
    /// </summary>
    private static (LineKey, int, int) Line(GridPoint a, GridPoint b)
    {
        int axis = a.X != b.X ? 0 : a.Y != b.Y ? 1 : 2;
        return (new LineKey(axis, a.At(U(axis)), a.At(V(axis))), Math.Min(a.At(axis), b.At(axis)),
            Math.Max(a.At(axis), b.At(axis)));
    }
    private static GridPoint OnLine(LineKey line, int value) => FacePoint(line.Axis, value, line.A, line.B);
    /// <summary>
    /// The four corners in order around the square, so consecutive pairs, wrapping from the last,
    /// are its edges.
    /// </summary>
    private static GridPoint[] Corners(PatchKey k) =>
    [
        FacePoint(k.Axis, k.Plane, k.U, k.V), FacePoint(k.Axis, k.Plane, k.U + k.Size, k.V),
        FacePoint(k.Axis, k.Plane, k.U + k.Size, k.V + k.Size), FacePoint(k.Axis, k.Plane, k.U, k.V + k.Size)
    ];
    /// <summary>
    /// Ordering by Id makes the key independent of argument order; a sample with value exactly 0 is
    /// keyed alone, so every edge touching it reuses one vertex at that sample. Otherwise t = a.F /
    /// (a.F - b.F): with 2 and -6, t = 0.25, a quarter of the way from a.
    /// </summary>
    private int Vertex(Sample a, Sample b)
    {
        if (a.Id > b.Id) (a, b) = (b, a);
        var key = a.F == 0 ? (a.Id, a.Id) : b.F == 0 ? (b.Id, b.Id) : (a.Id, b.Id);
        if (isoEdges.TryGetValue(key, out int found)) return found;
        double t = a.F == 0 ? 0 : b.F == 0 ? 1 : Math.Clamp(a.F / (a.F - b.F), 0, 1);
        var p = new Point3D(a.P.X + t * (b.P.X - a.P.X), a.P.Y + t * (b.P.Y - a.P.Y),
            a.P.Z + t * (b.P.Z - a.P.Z));
        found = vertices.Count; vertices.Add(p); isoEdges.Add(key, found); return found;
    }
    /// <summary>
    /// Marching tetrahedra: values above zero count as positive, zero and below as negative, and a
    /// tetrahedron of a single sign yields nothing.
    /// </summary>
    private void Tetra(Sample a, Sample b, Sample c, Sample d)
    {
        Span<Sample> s = [a, b, c, d];
        Span<int> positive = stackalloc int[4], negative = stackalloc int[4];
        int p = 0, m = 0;
        (double, double, double) direction = (0, 0, 0);
        for (int t = 0; t < 4; t++) if (s[t].F > 0) positive[p++] = t; else negative[m++] = t;
        if (p == 0 || m == 0) return;
        // direction is the mean of the negative corners minus the mean of the positive ones, taken
        // relative to a, and sets which way each triangle faces.
        for (int n = 0; n < m; n++) direction.Item1 += (s[negative[n]].P.X - a.P.X) / m;
        for (int n = 0; n < m; n++) direction.Item2 += (s[negative[n]].P.Y - a.P.Y) / m;
        for (int n = 0; n < m; n++) direction.Item3 += (s[negative[n]].P.Z - a.P.Z) / m;
        for (int n = 0; n < p; n++) direction.Item1 -= (s[positive[n]].P.X - a.P.X) / p;
        for (int n = 0; n < p; n++) direction.Item2 -= (s[positive[n]].P.Y - a.P.Y) / p;
        for (int n = 0; n < p; n++) direction.Item3 -= (s[positive[n]].P.Z - a.P.Z) / p;
        // One corner against the other three gives one triangle across the three edges that leave
        // it.
        if (p == 1)
        {
            int v0 = Vertex(s[positive[0]], s[negative[0]]), v1 = Vertex(s[positive[0]], s[negative[1]]),
                v2 = Vertex(s[positive[0]], s[negative[2]]);
            Oriented(v0, v1, v2);
        }
        else if (m == 1)
        {
            int v0 = Vertex(s[negative[0]], s[positive[0]]), v1 = Vertex(s[negative[0]], s[positive[1]]),
                v2 = Vertex(s[negative[0]], s[positive[2]]);
            Oriented(v0, v1, v2);
        }
        else
        {
            // Two against two gives a quad; the edges (+0,-0), (+0,-1), (+1,-1), (+1,-0) go around
            // it in order, so the two triangles share its diagonal p0-p2.
            int p0 = Vertex(s[positive[0]], s[negative[0]]), p1 = Vertex(s[positive[0]], s[negative[1]]),
                p2 = Vertex(s[positive[1]], s[negative[1]]), p3 = Vertex(s[positive[1]], s[negative[0]]);
            Oriented(p0, p1, p2); Oriented(p0, p2, p3);
        }
        void Oriented(int x, int y, int z)
        {
            // Drops triangles that share vertices because of zero samples, or that have zero area.
            if (x == y || y == z || z == x) return;
            var X = vertices[x]; var Y = vertices[y]; var Z = vertices[z];
            double v0x = Y.X - X.X, v0y = Y.Y - X.Y, v0z = Y.Z - X.Z,
                v1x = Z.X - X.X, v1y = Z.Y - X.Y, v1z = Z.Z - X.Z;
            double nx = v0y * v1z - v0z * v1y, ny = v0z * v1x - v0x * v1z, nz = v0x * v1y - v0y * v1x;
            if ((nx * nx + ny * ny + nz * nz) == 0) return;
            // Swapping two corners makes the normal point towards the negative side; since
            // Interior controls must be positive, this faces the mesh outward.
            if (nx * direction.Item1 + ny * direction.Item2 + nz * direction.Item3 < 0) (y, z) = (z, y);
            triangles.Add(new(x, y, z, color));
        }
    }
    /// <summary>
    /// Fans each cell into tetrahedra from its centre through each face patch's centre and each
    /// segment of that patch's edges, then meshes them.
    /// </summary>
    private void Extract(Dictionary<PatchKey, Patch> patches)
    {
        // First pass: every patch registers its edge endpoints on the shared grid line, so an edge
        // beside smaller patches is split at their corners and neighbouring tetrahedra meet on the
        // same segments.
        var lines = new Dictionary<LineKey, SortedSet<int>>();
        foreach (var patch in patches.Values)
        {
            token.ThrowIfCancellationRequested();
            var k = patch.Key; var c = Corners(k);
            for (int i = 0; i < 4; i++)
            {
                var (line, a, b) = Line(c[i], c[(i + 1) % 4]);
                if (!lines.TryGetValue(line, out var values)) lines.Add(line, values = []);
                values.Add(a); values.Add(b);
            }
        }
        int count = 0;
        foreach (var patch in patches.Values)
        {
            if ((count++ & 127) == 0) { token.ThrowIfCancellationRequested(); MemoryCheck();
                // Maps patch progress onto the range 35 to 90.
                progress?.Report(35 + (int)(55L * count / patches.Count)); }
            var k = patch.Key; var interior = Value(FacePoint(k.Axis, k.Plane, k.U + k.Size / 2, k.V + k.Size / 2));
            var corners = Corners(k);
            for (int i = 0; i < 4; i++)
            {
                var (line, a, b) = Line(corners[i], corners[(i + 1) % 4]);
                Sample? previous = null;
                // GetViewBetween includes both ends, so the walk runs from corner to corner
                // through every breakpoint.
                foreach (int value in lines[line].GetViewBetween(a, b))
                {
                    var current = Value(OnLine(line, value));
                    // Each segment forms one tetrahedron with the face centre and the centre of
                    // each cell on the patch, filling the cells on both sides.
                    if (previous is { } start)
                        foreach (var center in patch.Centers)
                            Tetra(Value(center), interior, start, current);
                    previous = current;
                }
            }
        }
    }
    /// <summary>
    /// Strict test: controls on or outside the box faces are not checked.
    /// </summary>
    private static bool InBounds(Point3D p, LithologyModelParameters o) => p.X > o.MinX && p.X < o.MaxX &&
        p.Y > o.MinY && p.Y < o.MaxY && p.Z > o.MinZ && p.Z < o.MaxZ;
    /// <summary>
    /// Error for a control whose field sign or mesh side is wrong, carrying the control and the
    /// field value in Data.
    /// </summary>
    private static ArgumentException CoverageError(string reason, ImplicitControl c, double value) => new(
        "ImplicitAdaptiveIntervals") { Data =
        {
            ["Reason"] = reason, ["Source"] = c.Source, ["Kind"] = c.Kind, ["X"] = c.Position.X,
            ["Y"] = c.Position.Y, ["Z"] = c.Position.Z, ["Value"] = value
        } };
    /// <summary>
    /// Same as GenerateWithEllipsoids with no local ellipsoids.
    /// </summary>
    internal static (BlockEnvelopeResult Mesh, ImplicitSamplingStatistics Statistics) Generate(
        Func<Point3D, double> field, LithologyModelParameters options,
        IReadOnlyList<ImplicitControl> controls, IReadOnlyList<ImplicitIntervalLink> links, int color,
        CancellationToken token, IProgress<int>? progress, Func<Point3D, bool>? clipped = null)
        => GenerateWithEllipsoids(field, options, controls, links, color, token, progress, clipped,
            Array.Empty<ImplicitLocalEllipsoid>());
    internal static (BlockEnvelopeResult Mesh, ImplicitSamplingStatistics Statistics) GenerateWithEllipsoids(
        Func<Point3D, double> field, LithologyModelParameters options,
        IReadOnlyList<ImplicitControl> controls, IReadOnlyList<ImplicitIntervalLink> links, int color,
        CancellationToken token, IProgress<int>? progress, Func<Point3D, bool>? clipped,
        IReadOnlyList<ImplicitLocalEllipsoid> local)
    {
        var s = new AdaptiveImplicitIsoSurface(field, options, token, progress){ color = color };
        s.AddFeatures(controls, links, local);
        // Checks confident non-contact controls strictly inside the box, leaving out Interior
        // controls for which clipped returns true.
        var checks = controls.Where(c => c.Confidence >= 1 && c.Kind != ImplicitControlKind.Contact &&
            InBounds(c.Position, options) && (c.Kind != ImplicitControlKind.Interior || clipped?.Invoke(c.Position) != true)).ToArray();
        foreach (var c in checks)
        {
            token.ThrowIfCancellationRequested();
            double value = field(c.Position);
            // Interior controls need a positive field and Exterior ones a negative field before
            // any meshing is tried.
            if (c.Kind == ImplicitControlKind.Interior && value <= 0 || c.Kind == ImplicitControlKind.Exterior && value >= 0)
                throw CoverageError("FieldSign", c, value);
        }
        for (int attempt = 0; attempt < 4; attempt++)
        {
            token.ThrowIfCancellationRequested();
            // Per-attempt results are reset, but the sample cache is kept, so retries reuse
            // earlier field values.
            s.leaves.Clear(); s.vertices.Clear(); s.triangles.Clear(); s.isoEdges.Clear();
            s.cellCount = s.patchCount = 0;
            var root = new Cell(0, 0, 0, Extent, 0);
            // Passes a snapshot of all features, including boxes added by earlier attempts.
            s.Build(root, [.. s.features]); progress?.Report(30);
            var patches = s.Patches(root); progress?.Report(35);
            s.Extract(patches); if (s.triangles.Count == 0) throw new ArgumentException("NoImplicitBody");
            var mesh = new BlockEnvelopeResult([.. s.vertices], [.. s.triangles], 0, 0, s.triangles.Count);
            // Counts each undirected edge and sums +1 or -1 by the direction triangles walk it; a
            // closed, consistently oriented mesh uses every edge exactly twice in opposite
            // directions, giving count 2 and sign 0.
            var edges = new Dictionary<(int, int), (int Count, int Sign)>();
            foreach (var t in mesh.Triangles)
            {
                token.ThrowIfCancellationRequested();
                foreach ((int A, int B) directed in new[] { (t.A, t.B), (t.B, t.C), (t.C, t.A) })
                {
                    var key = directed.A < directed.B ? (directed.A, directed.B) : (directed.B, directed.A);
                    edges.TryGetValue(key, out var stored);
                    edges[key] = (stored.Count + 1, stored.Sign + (directed.A < directed.B ? 1 : -1));
                }
            }
            if (edges.Values.Any(e => e.Count != 2 || e.Sign != 0)) throw new ArgumentException("ImplicitTopology");
            var volume = Lines.ClosedMeshVolume.FromEvenClosedFaces(mesh.Triangles.Select(
                t => new Lines.ProjectionFace(mesh.Vertices[t.A], mesh.Vertices[t.B], mesh.Vertices[t.C])).ToArray(), token);
            var misses = new List<ImplicitControl>();
            foreach (var c in checks)
            {
                token.ThrowIfCancellationRequested();
                // Each checked control must fall Inside or Outside the closed mesh according to
                // its kind.
                var location = volume.Classify(c.Position, token);
                if (c.Kind == ImplicitControlKind.Interior &&
                    location != Lines.VolumeLocation.Inside ||
                    c.Kind == ImplicitControlKind.Exterior &&
                    location != Lines.VolumeLocation.Outside)
                    misses.Add(c);
            }
            if (misses.Count == 0)
            {
                progress?.Report(100);
                return (mesh, new ImplicitSamplingStatistics(s.leaves.Count, s.values.Count,
                    s.leaves.Min(s.Step), s.leaves.Max(s.Step), attempt));
            }
            // After the fourth attempt the first miss is reported with its field value.
            if (attempt == 3) throw CoverageError("MeshContainment", misses[0], field(misses[0].Position));
            foreach (var miss in misses)
            {
                // Refines around each miss at half the finest step among the features containing
                // it, in a cube of half-width four such steps, so the next attempt splits cells
                // there.
                double step = s.features.Where(f => miss.Position.X >= f.Min.X && miss.Position.X <= f.Max.X &&
                    miss.Position.Y >= f.Min.Y && miss.Position.Y <= f.Max.Y &&
                    miss.Position.Z >= f.Min.Z && miss.Position.Z <= f.Max.Z).Min(f => f.Step) / 2;
                s.features.Add(new(Offset(miss.Position, -step * 4), Offset(miss.Position, step * 4), step));
            }
        }
        throw new ArgumentException("ImplicitAdaptiveIntervals");
    }
    /// <summary>
    /// Picks X for index 0, Y for 1 and Z for any other index.
    /// </summary>
    internal static double Axis(Point3D p, int k) => k == 0 ? p.X : k == 1 ? p.Y : p.Z;
}
