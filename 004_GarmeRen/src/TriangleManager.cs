using System.Drawing;

namespace GarmeRen;

/// <summary>
/// Triangulated groups. Invariant: each group's faces occupy Triangles[StartIndex .. StartIndex+Count) and
/// carry that group's index in GroupIndex; faces index the shared Vertices list.
/// </summary>
public class TriangleManager
{
    public List<TriangleGroup> Groups { get; set; } = new();
    public List<Triangle> Triangles { get; set; } = new();
    public List<TriVertex> Vertices { get; set; } = new();
    public int DefaultColor { get; set; } = Color.Green.ToArgb();

    public int TriangleCount => Triangles.Count;
    public int Count => Triangles.Count;

    public void EnsureVertexCapacity(int extra) => Vertices.Capacity = Math.Max(Vertices.Capacity, Vertices.Count + extra);
    public void EnsureTriangleCapacity(int extra) => Triangles.Capacity = Math.Max(Triangles.Capacity, Triangles.Count + extra);

    /// <summary>New groups start empty at the current end of the list; the first added face fixes StartIndex.</summary>
    public int AddGroup(string nombre)
    {
        Groups.Add(new TriangleGroup { Name = nombre ?? string.Empty, ColorArgb = DefaultColor, StartIndex = Triangles.Count, Owner = this });
        return Groups.Count - 1;
    }

    public int AddVertex(Point3D position, int colorArgb = 0, float dataValue = 0)
    {
        Vertices.Add(new TriVertex { Position = position, ColorArgb = colorArgb, DataValue = dataValue });
        return Vertices.Count - 1;
    }

    /// <summary>Appends a face to the group and returns its index in Triangles.</summary>
    public int AddTriangleToGroup(int groupIndex, int v0, int v1, int v2, int colorArgb,
                                  long layerLink = -1, string? marca = null, int smoothingGroup = 0)
    {
        int index = Triangles.Count;
        Triangles.Add(new Triangle
        {
            V0 = v0, V1 = v1, V2 = v2, GroupIndex = groupIndex, ColorArgb = colorArgb, RenderColorArgb = colorArgb,
            LayerLink = layerLink, Marca = marca, SmoothingGroup = smoothingGroup,
        });
        var group = Groups[groupIndex];
        if (group.Count == 0) group.StartIndex = index;
        group.Count++;
        group.HasBounds = false;
        group.InvalidateMesh();
        return index;
    }

    /// <summary>Yields the faces in the group's range that still carry its index.</summary>
    public IEnumerable<Triangle> GetTrianglesOfGroup(int groupIndex)
    {
        if (groupIndex < 0 || groupIndex >= Groups.Count) yield break;
        var group = Groups[groupIndex];
        if (group == null || group.Count <= 0 || group.StartIndex < 0) yield break;
        int end = Math.Min(Triangles.Count, group.StartIndex + group.Count);
        for (int i = group.StartIndex; i < end; i++)
            if (Triangles[i].GroupIndex == groupIndex) yield return Triangles[i];
    }

    /// <summary>
    /// Splices the group's range in place, then shifts the StartIndex of every group whose range starts after it
    /// by the size change.
    /// </summary>
    public void ReplaceTrianglesOfGroup(int groupIndex, IEnumerable<Triangle> triangles)
    {
        var group = Groups[groupIndex];
        var replacement = triangles.ToArray();
        int start = group.StartIndex, oldCount = group.Count;
        if (start < 0 || start + oldCount > Triangles.Count)
            throw new InvalidOperationException("Rango de triángulos no válido.");
        for (int i = 0; i < replacement.Length; i++) replacement[i].GroupIndex = groupIndex;
        Triangles.RemoveRange(start, oldCount);
        Triangles.InsertRange(start, replacement);
        int delta = replacement.Length - oldCount;
        for (int i = 0; i < Groups.Count; i++)
            if (i != groupIndex && Groups[i].StartIndex >= start + oldCount) Groups[i].StartIndex += delta;
        group.Count = replacement.Length;
        group.InvalidateMesh();
        RecalculateGroupBounds(group);
    }

    public void RecalculateGroupBounds(int groupIndex) => RecalculateGroupBounds(Groups[groupIndex]);

    /// <summary>Sets the group's XY bounding box from the vertices of its faces.</summary>
    public void RecalculateGroupBounds(TriangleGroup group)
    {
        double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
        int index = Groups.IndexOf(group);
        foreach (var t in GetTrianglesOfGroup(index))
            foreach (int v in new[] { t.V0, t.V1, t.V2 })
            {
                var p = Vertices[v].Position;
                minX = Math.Min(minX, p.X); minY = Math.Min(minY, p.Y);
                maxX = Math.Max(maxX, p.X); maxY = Math.Max(maxY, p.Y);
            }
        group.MinX = minX; group.MinY = minY; group.MaxX = maxX; group.MaxY = maxY;
        group.HasBounds = true;
    }

    /// <summary>Gives every face the colour of its group.</summary>
    public void PasarColorDeGrupoaTriangulos()
    {
        for (int i = 0; i < Triangles.Count; i++)
        {
            var t = Triangles[i];
            if (t.GroupIndex < 0 || t.GroupIndex >= Groups.Count) continue;
            t.ColorArgb = Groups[t.GroupIndex].ColorArgb;
            Triangles[i] = t;
        }
        foreach (var group in Groups) group.InvalidateColors();
    }

    /// <summary>Reverses the winding (and so the normal) of every face of the given groups.</summary>
    public void InvertGroupFaces(IEnumerable<int> groupIndices)
    {
        var groups = new HashSet<int>(groupIndices);
        for (int i = 0; i < Triangles.Count; i++)
        {
            var t = Triangles[i];
            if (!groups.Contains(t.GroupIndex)) continue;
            (t.V1, t.V2) = (t.V2, t.V1);
            Triangles[i] = t;
        }
        foreach (int g in groups)
            if (g >= 0 && g < Groups.Count) Groups[g].InvalidateMesh();
    }

    /// <summary>
    /// Shades every face: RenderColorArgb is ColorArgb scaled by ambient + (1 - ambient) * cos(angle between the
    /// face normal and the sun at the given azimuth and altitude, in degrees); twoSided lights both sides alike.
    /// </summary>
    public void UpdateRenderColorsFromSun(double azimuthDeg, double altitudeDeg, double ambient, bool twoSided)
    {
        for (int g = 0; g < Groups.Count; g++) UpdateGroupRenderColorsFromSun(g, azimuthDeg, altitudeDeg, ambient, twoSided);
    }

    public void UpdateGroupRenderColorsFromSun(int groupIndex, double azimuthDeg, double altitudeDeg, double ambient, bool twoSided)
    {
        if (groupIndex < 0 || groupIndex >= Groups.Count) return;
        var group = Groups[groupIndex];
        double az = azimuthDeg * Math.PI / 180, alt = altitudeDeg * Math.PI / 180;
        double sx = Math.Cos(alt) * Math.Sin(az), sy = Math.Cos(alt) * Math.Cos(az), sz = Math.Sin(alt);
        int end = Math.Min(Triangles.Count, group.StartIndex + group.Count);
        for (int i = Math.Max(0, group.StartIndex); i < end; i++)
        {
            var t = Triangles[i];
            if (t.GroupIndex != groupIndex) continue;
            Point3D a = Vertices[t.V0].Position, b = Vertices[t.V1].Position, c = Vertices[t.V2].Position;
            double ux = b.X - a.X, uy = b.Y - a.Y, uz = b.Z - a.Z, vx = c.X - a.X, vy = c.Y - a.Y, vz = c.Z - a.Z;
            double nx = uy * vz - uz * vy, ny = uz * vx - ux * vz, nz = ux * vy - uy * vx;
            double length = Math.Sqrt(nx * nx + ny * ny + nz * nz);
            double light = length > 0 ? (nx * sx + ny * sy + nz * sz) / length : 1;
            light = twoSided ? Math.Abs(light) : Math.Max(0, light);
            double factor = ambient + (1 - ambient) * light;
            var color = Color.FromArgb(t.ColorArgb);
            t.RenderColorArgb = Color.FromArgb(color.A, Scale(color.R, factor), Scale(color.G, factor), Scale(color.B, factor)).ToArgb();
            Triangles[i] = t;
        }
        group.InvalidateColors();
    }

    private static int Scale(byte channel, double factor) => (int)Math.Round(Math.Clamp(channel * factor, 0, 255));

    /// <summary>True when every edge of the group is shared by exactly two of its faces, once in each direction.</summary>
    public bool IsClosedVolume(TriangleGroup group)
    {
        int index = Groups.IndexOf(group);
        var edges = new Dictionary<(int, int), int>();
        bool any = false;
        foreach (var t in GetTrianglesOfGroup(index))
        {
            any = true;
            foreach (var (from, to) in new[] { (t.V0, t.V1), (t.V1, t.V2), (t.V2, t.V0) })
            {
                var key = from < to ? (from, to) : (to, from);
                edges.TryGetValue(key, out int balance);
                edges[key] = balance + (from < to ? 1 : 1000);
            }
        }
        return any && edges.Values.All(v => v == 1001);
    }
}
