// Stand-in for the outside DelaunatorNetStd library: a Delaunay triangulation of a point set
// (incremental Bowyer-Watson inside a large enclosing triangle), written from what its callers use.
namespace DelaunatorNetStd;

/// <summary>
/// Delaunay triangulation of the input points. <see cref="Triangles"/> holds three point indices
/// per triangle, counter-clockwise in (X, Y); half-edge e goes from Triangles[e] to the next vertex
/// of its triangle, and <see cref="Halfedges"/>[e] is the opposite half-edge in the neighbouring
/// triangle, or -1 on the hull. Repeated points are triangulated once; fewer than three
/// non-collinear points give no triangles.
/// </summary>
public class Delaunator
{
    public IPoint[] Points { get; }
    public int[] Triangles { get; }
    public int[] Halfedges { get; }

    private readonly double[] _x, _y;
    private readonly List<int> _v = [], _n = [];
    private readonly List<bool> _alive = [];

    public Delaunator(IPoint[] points)
    {
        Points = points ?? throw new ArgumentNullException(nameof(points));
        int count = points.Length;
        _x = new double[count + 3];
        _y = new double[count + 3];
        double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
        for (int i = 0; i < count; i++)
        {
            _x[i] = points[i].X; _y[i] = points[i].Y;
            minX = Math.Min(minX, _x[i]); maxX = Math.Max(maxX, _x[i]);
            minY = Math.Min(minY, _y[i]); maxY = Math.Max(maxY, _y[i]);
        }
        if (count < 3) { Triangles = []; Halfedges = []; return; }

        // The enclosing triangle is far larger than the points, so its vertices do not bend the hull.
        double cx = (minX + maxX) / 2, cy = (minY + maxY) / 2, size = Math.Max(Math.Max(maxX - minX, maxY - minY), 1e-12) * 1e4;
        _x[count] = cx - 2 * size; _y[count] = cy - size;
        _x[count + 1] = cx + 2 * size; _y[count + 1] = cy - size;
        _x[count + 2] = cx; _y[count + 2] = cy + 2 * size;
        AddTriangle(count, count + 1, count + 2, -1, -1, -1);

        // Inserting in a snake order over a grid keeps each walk short.
        int side = Math.Max(1, (int)Math.Sqrt(count / 4.0));
        double cellX = (maxX - minX) / side + 1e-300, cellY = (maxY - minY) / side + 1e-300;
        var order = Enumerable.Range(0, count).Select(i =>
        {
            int row = Math.Min(side - 1, (int)((_y[i] - minY) / cellY)), col = Math.Min(side - 1, (int)((_x[i] - minX) / cellX));
            return (Key: (long)row * side + (row % 2 == 0 ? col : side - 1 - col), Index: i);
        }).OrderBy(k => k.Key).ThenBy(k => _x[k.Index]).ThenBy(k => _y[k.Index]).Select(k => k.Index).ToArray();

        var seen = new HashSet<(double, double)>();
        int last = 0;
        foreach (int p in order)
            if (seen.Add((_x[p], _y[p]))) last = Insert(p, last);

        // Triangles touching the enclosing vertices are dropped; their edges become the hull.
        var map = new int[_alive.Count];
        int kept = 0;
        for (int t = 0; t < _alive.Count; t++)
            map[t] = _alive[t] && _v[3 * t] < count && _v[3 * t + 1] < count && _v[3 * t + 2] < count ? kept++ : -1;
        Triangles = new int[3 * kept];
        Halfedges = new int[3 * kept];
        for (int t = 0; t < map.Length; t++)
        {
            if (map[t] < 0) continue;
            for (int i = 0; i < 3; i++)
            {
                int e = 3 * map[t] + i, neighbour = _n[3 * t + i];
                Triangles[e] = _v[3 * t + i];
                Halfedges[e] = -1;
                if (neighbour < 0 || map[neighbour] < 0) continue;
                for (int j = 0; j < 3; j++)
                    if (_v[3 * neighbour + j] == _v[3 * t + (i + 1) % 3]) Halfedges[e] = 3 * map[neighbour] + j;
            }
        }
    }

    private int AddTriangle(int a, int b, int c, int na, int nb, int nc)
    {
        _v.Add(a); _v.Add(b); _v.Add(c);
        _n.Add(na); _n.Add(nb); _n.Add(nc);
        _alive.Add(true);
        return _alive.Count - 1;
    }

    /// <summary>Twice the signed area of (a, b, p): positive when p lies left of a→b.</summary>
    private double Orient(int a, int b, int p) =>
        (_x[b] - _x[a]) * (_y[p] - _y[a]) - (_y[b] - _y[a]) * (_x[p] - _x[a]);

    /// <summary>True when p lies strictly inside the circumcircle of counter-clockwise triangle t.</summary>
    private bool InCircle(int t, int p)
    {
        double ax = _x[_v[3 * t]] - _x[p], ay = _y[_v[3 * t]] - _y[p];
        double bx = _x[_v[3 * t + 1]] - _x[p], by = _y[_v[3 * t + 1]] - _y[p];
        double cx = _x[_v[3 * t + 2]] - _x[p], cy = _y[_v[3 * t + 2]] - _y[p];
        double a2 = ax * ax + ay * ay, b2 = bx * bx + by * by, c2 = cx * cx + cy * cy;
        return ax * (by * c2 - b2 * cy) - ay * (bx * c2 - b2 * cx) + a2 * (bx * cy - by * cx) > 0;
    }

    private int Locate(int p, int start)
    {
        int t = _alive[start] ? start : _alive.LastIndexOf(true);
        for (int steps = 0; steps < _alive.Count + 8; steps++)
        {
            int next = -1;
            for (int i = 0; i < 3 && next < 0; i++)
                if (Orient(_v[3 * t + i], _v[3 * t + (i + 1) % 3], p) < 0) next = _n[3 * t + i];
            if (next < 0) return t;
            t = next;
        }
        // The walk did not settle (rounding): a scan finds a triangle whose circle holds the point.
        for (t = 0; t < _alive.Count; t++) if (_alive[t] && InCircle(t, p)) return t;
        return start;
    }

    private int Insert(int p, int start)
    {
        int first = Locate(p, start);
        // The cavity is every triangle whose circumcircle holds the point, grown from the one containing it.
        var cavity = new HashSet<int> { first };
        var stack = new Stack<int>();
        stack.Push(first);
        while (stack.Count > 0)
        {
            int t = stack.Pop();
            for (int i = 0; i < 3; i++)
            {
                int n = _n[3 * t + i];
                if (n >= 0 && !cavity.Contains(n) && InCircle(n, p)) { cavity.Add(n); stack.Push(n); }
            }
        }
        var fromVertex = new Dictionary<int, int>();
        var toVertex = new Dictionary<int, int>();
        int made = -1;
        foreach (int t in cavity)
        {
            _alive[t] = false;
            for (int i = 0; i < 3; i++)
            {
                int n = _n[3 * t + i];
                if (n >= 0 && cavity.Contains(n)) continue;
                int a = _v[3 * t + i], b = _v[3 * t + (i + 1) % 3];
                made = AddTriangle(a, b, p, n, -1, -1);
                fromVertex[a] = made;
                toVertex[b] = made;
                if (n >= 0)
                    for (int j = 0; j < 3; j++)
                        if (_n[3 * n + j] == t) _n[3 * n + j] = made;
            }
        }
        // Each new triangle (a, b, p) meets the one starting at b across b→p and the one ending at a across p→a.
        foreach (var pair in fromVertex)
        {
            int t = pair.Value;
            _n[3 * t + 1] = fromVertex.TryGetValue(_v[3 * t + 1], out int next) ? next : -1;
            _n[3 * t + 2] = toVertex.TryGetValue(_v[3 * t], out int previous) ? previous : -1;
        }
        return made;
    }
}
