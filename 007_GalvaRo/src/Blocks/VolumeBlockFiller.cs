using GalvaRo.Lines;
using GarmeRen;

namespace GalvaRo.Blocks;

/// <summary>
/// Scan-line preparation of a triangle scene for block tests: the faces are indexed in the plane
/// of two axes (U, V), and a line along the third axis (Axis) through (u, v) gives the sorted
/// coordinates where it crosses the scene.
/// </summary>
public static class VolumeBlockFiller
{
    /// <summary>A scene triangle.</summary>
    public readonly record struct Face(Point3D A, Point3D B, Point3D C);

    /// <summary>
    /// Prepares the scene. A height field (above/below tests) is scanned vertically; a closed
    /// mesh is scanned along the horizontal axis that its faces cross most squarely.
    /// </summary>
    public static PreparedVolume Prepare(IReadOnlyList<ProjectionFace> mesh, CancellationToken cancellation, bool above)
    {
        var faces = new List<Face>(mesh.Count);
        double nx = 0, ny = 0;
        foreach (var f in mesh)
        {
            cancellation.ThrowIfCancellationRequested();
            if (!Finite(f.A) || !Finite(f.B) || !Finite(f.C)) continue;
            faces.Add(new Face(f.A, f.B, f.C));
            double ux = f.B.X - f.A.X, uy = f.B.Y - f.A.Y, uz = f.B.Z - f.A.Z;
            double vx = f.C.X - f.A.X, vy = f.C.Y - f.A.Y, vz = f.C.Z - f.A.Z;
            nx += Math.Abs(uy * vz - uz * vy);
            ny += Math.Abs(uz * vx - ux * vz);
        }
        if (faces.Count == 0) throw new ArgumentException("EmptyMesh");
        int axis = above ? 2 : nx >= ny ? 0 : 1;
        return new PreparedVolume(faces, axis, cancellation);
    }

    /// <summary>
    /// Fills a closed triangle mesh with blocks of the given size on the grid anchored at the
    /// origin: a block is kept when its centre lies inside the mesh, and carries its weight
    /// (volume times density) as value 0.
    /// </summary>
    public static VolumeBlockFillResult Generate(IReadOnlyList<Point3D> vertices, IReadOnlyList<(int, int, int)> triangles,
        VolumeBlockParameters parameters, CancellationToken cancellation = default, IProgress<BlockFillProgress>? progress = null)
    {
        parameters.Validate();
        var mesh = new List<ProjectionFace>(triangles.Count);
        foreach (var (a, b, c) in triangles)
        {
            if ((uint)a >= (uint)vertices.Count || (uint)b >= (uint)vertices.Count || (uint)c >= (uint)vertices.Count)
                throw new ArgumentException("InvalidMesh");
            mesh.Add(new ProjectionFace(vertices[a], vertices[b], vertices[c]));
        }
        var volume = Prepare(mesh, cancellation, false);
        double[] size = [parameters.SizeX, parameters.SizeY, parameters.SizeZ];
        double[] origin = [parameters.Origin.X, parameters.Origin.Y, parameters.Origin.Z];
        double[] min = [vertices.Min(p => p.X), vertices.Min(p => p.Y), vertices.Min(p => p.Z)];
        double[] max = [vertices.Max(p => p.X), vertices.Max(p => p.Y), vertices.Max(p => p.Z)];
        // Index range of the blocks whose centres fall inside the mesh bounds on each axis.
        long First(int a) => (long)Math.Ceiling((min[a] - origin[a]) / size[a] - .5);
        long Last(int a) => (long)Math.Floor((max[a] - origin[a]) / size[a] - .5);
        long Count(int a) => Math.Max(0, Last(a) - First(a) + 1);
        long total = Count(volume.UAxis) * Count(volume.VAxis);
        double weight = BlockMass.Weight((float)size[0], (float)size[1], (float)size[2], parameters.AverageDensity);
        var blocks = new List<BlockEntity>();
        var hits = new List<double>();
        var intervals = new List<double>();
        int open = 0;
        long processed = 0;
        var index = new long[3];
        for (index[volume.UAxis] = First(volume.UAxis); index[volume.UAxis] <= Last(volume.UAxis); index[volume.UAxis]++)
            for (index[volume.VAxis] = First(volume.VAxis); index[volume.VAxis] <= Last(volume.VAxis); index[volume.VAxis]++)
            {
                cancellation.ThrowIfCancellationRequested();
                double Centre(int a) => origin[a] + (index[a] + .5) * size[a];
                volume.Intervals(Centre(volume.UAxis), Centre(volume.VAxis), hits, intervals);
                if ((intervals.Count & 1) != 0) open++;
                else
                    for (int i = 0; i < intervals.Count; i += 2)
                        for (index[volume.Axis] = (long)Math.Ceiling((intervals[i] - origin[volume.Axis]) / size[volume.Axis] - .5);
                             Centre(volume.Axis) <= intervals[i + 1]; index[volume.Axis]++)
                        {
                            if (blocks.Count == Array.MaxLength) throw new ArgumentException("TooManyBlocks");
                            blocks.Add(new BlockEntity
                            {
                                Center = new Point3D(Centre(0), Centre(1), Centre(2)),
                                SizeX = (float)size[0], SizeY = (float)size[1], SizeZ = (float)size[2],
                                Idx = checked((int)index[0]), Idy = checked((int)index[1]), Idz = checked((int)index[2]),
                                Values = [weight]
                            });
                        }
                if ((++processed & 255) == 0) progress?.Report(new BlockFillProgress(processed, total, blocks.Count));
            }
        progress?.Report(new BlockFillProgress(total, total, blocks.Count));
        return new VolumeBlockFillResult(blocks, volume.Axis, open);
    }

    private static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);
}

/// <summary>A triangle scene indexed for scan lines along <see cref="Axis"/>.</summary>
public sealed class PreparedVolume
{
    private readonly List<VolumeBlockFiller.Face> _faces;
    private readonly List<int>[] _cells;
    private readonly double _u0, _v0, _cell;
    private readonly int _nu, _nv;

    /// <summary>The scan axis (0 X, 1 Y, 2 Z).</summary>
    public int Axis { get; }
    public int UAxis { get; }
    public int VAxis { get; }
    /// <summary>Distance under which two coordinates count as the same: a millionth of the scene size.</summary>
    public double Tolerance { get; }

    internal PreparedVolume(List<VolumeBlockFiller.Face> faces, int axis, CancellationToken cancellation)
    {
        _faces = faces;
        Axis = axis;
        UAxis = axis == 0 ? 1 : 0;
        VAxis = axis == 2 ? 1 : 2;
        double[] min = [double.MaxValue, double.MaxValue, double.MaxValue], max = [double.MinValue, double.MinValue, double.MinValue];
        foreach (var f in faces)
            foreach (var p in new[] { f.A, f.B, f.C })
                for (int a = 0; a < 3; a++) { min[a] = Math.Min(min[a], C(p, a)); max[a] = Math.Max(max[a], C(p, a)); }
        double size = Math.Sqrt(Enumerable.Range(0, 3).Sum(a => (max[a] - min[a]) * (max[a] - min[a])));
        Tolerance = Math.Max(size * 1e-6, 1e-9);
        // About one face per cell of a square grid over the U-V bounding box.
        double du = max[UAxis] - min[UAxis], dv = max[VAxis] - min[VAxis];
        int n = Math.Max(1, (int)Math.Sqrt(faces.Count));
        _cell = Math.Max(Math.Max(du, dv) / n, Tolerance);
        _u0 = min[UAxis]; _v0 = min[VAxis];
        _nu = Math.Min(4096, (int)(du / _cell) + 1); _nv = Math.Min(4096, (int)(dv / _cell) + 1);
        _cells = new List<int>[_nu * _nv];
        for (int i = 0; i < faces.Count; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            var f = faces[i];
            var (i0, i1, j0, j1) = Range(Min3(f, UAxis), Max3(f, UAxis), Min3(f, VAxis), Max3(f, VAxis));
            for (int a = i0; a <= i1; a++)
                for (int b = j0; b <= j1; b++)
                    (_cells[a * _nv + b] ??= []).Add(i);
        }
    }

    private static double C(Point3D p, int axis) => axis == 0 ? p.X : axis == 1 ? p.Y : p.Z;
    private static double Min3(VolumeBlockFiller.Face f, int a) => Math.Min(C(f.A, a), Math.Min(C(f.B, a), C(f.C, a)));
    private static double Max3(VolumeBlockFiller.Face f, int a) => Math.Max(C(f.A, a), Math.Max(C(f.B, a), C(f.C, a)));

    private (int, int, int, int) Range(double u0, double u1, double v0, double v1)
    {
        int Cell(double x, double origin, int count) => Math.Max(0, Math.Min(count - 1, (int)Math.Floor((x - origin) / _cell)));
        return (Cell(u0 - Tolerance, _u0, _nu), Cell(u1 + Tolerance, _u0, _nu), Cell(v0 - Tolerance, _v0, _nv), Cell(v1 + Tolerance, _v0, _nv));
    }

    /// <summary>
    /// Fills <paramref name="intervals"/> with the sorted crossings of the scan line through
    /// (u, v); crossings closer than the tolerance (a shared edge or vertex) count once.
    /// <paramref name="hits"/> is working storage.
    /// </summary>
    public void Intervals(double u, double v, List<double> hits, List<double> intervals)
    {
        hits.Clear();
        intervals.Clear();
        var (i0, i1, j0, j1) = Range(u, u, v, v);
        var seen = new HashSet<int>();
        for (int a = i0; a <= i1; a++)
            for (int b = j0; b <= j1; b++)
                foreach (int index in _cells[a * _nv + b] ?? [])
                {
                    if (!seen.Add(index)) continue;
                    var f = _faces[index];
                    double ua = C(f.A, UAxis) - u, va = C(f.A, VAxis) - v;
                    double ub = C(f.B, UAxis) - u, vb = C(f.B, VAxis) - v;
                    double uc = C(f.C, UAxis) - u, vc = C(f.C, VAxis) - v;
                    // Signed areas of the point with each edge; all of one sign (or zero) means inside.
                    double wa = ub * vc - vb * uc, wb = uc * va - vc * ua, wc = ua * vb - va * ub, area = wa + wb + wc;
                    if (Math.Abs(area) <= 1e-12 * (Math.Abs(wa) + Math.Abs(wb) + Math.Abs(wc)) || area == 0) continue;
                    if (area > 0 ? (wa < 0 || wb < 0 || wc < 0) : (wa > 0 || wb > 0 || wc > 0)) continue;
                    hits.Add((wa * C(f.A, Axis) + wb * C(f.B, Axis) + wc * C(f.C, Axis)) / area);
                }
        hits.Sort();
        foreach (double h in hits)
            if (intervals.Count == 0 || h - intervals[intervals.Count - 1] > Tolerance) intervals.Add(h);
    }

    /// <summary>Fills <paramref name="faces"/> with the faces whose U-V bounds touch the rectangle.</summary>
    public void FacesInRectangle(double uMin, double uMax, double vMin, double vMax, List<VolumeBlockFiller.Face> faces)
    {
        faces.Clear();
        var (i0, i1, j0, j1) = Range(uMin, uMax, vMin, vMax);
        var seen = new HashSet<int>();
        for (int a = i0; a <= i1; a++)
            for (int b = j0; b <= j1; b++)
                foreach (int index in _cells[a * _nv + b] ?? [])
                {
                    var f = _faces[index];
                    if (seen.Add(index) && Max3(f, UAxis) >= uMin - Tolerance && Min3(f, UAxis) <= uMax + Tolerance &&
                        Max3(f, VAxis) >= vMin - Tolerance && Min3(f, VAxis) <= vMax + Tolerance) faces.Add(f);
                }
    }
}
