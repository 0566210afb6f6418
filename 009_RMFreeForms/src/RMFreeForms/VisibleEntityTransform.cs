/*
 * Builds an undoable edit that applies one geometric transform to every visible, non-deleted group
 * of the chosen entity kinds in a project. The constructor computes each affected item's before
 * and after state up front and stores them as paired undo and redo closures. Execute runs the redo
 * closures in recording order. Undo runs the undo closures in reverse order. Both then invalidate
 * cached bounds for the touched triangle groups and recompute the project's 3D limits.
 */
using MelviLor;
using GarmeRen;

namespace RMFreeForms;

public sealed partial class VisibleEntityTransform : MelviLor.ModeloGeometria.IEditCommand
{
    private readonly ProyectoGeom project;
    /// <summary>
    /// Each entry pairs an undo closure with a redo closure. The order in which entries are
    /// recorded matters, because Undo walks this list backwards.
    /// </summary>
    private readonly List<(Action Undo, Action Redo)> edits = new();
    /// <summary>
    /// Triangle group indices whose cached bounds and mesh Refresh must invalidate after every
    /// Execute or Undo.
    /// </summary>
    private readonly List<int> meshGroups = new();

    public string Description { get; }
    public int GroupCount { get; }
    /// <summary>
    /// Counts changed list entries, capa units, triangles in selected groups, and one per sondeo
    /// and one per raster. Block origins and triangle re-indexing add nothing.
    /// </summary>
    public int ItemCount { get; private set; }

    /// <summary>
    /// A null types argument means every enum value, and the hash set drops duplicates. GroupIndex
    /// is the group's position in that kind's group list.
    /// </summary>
    public static EntityRef[] Scope(ProyectoGeom p, IEnumerable<TipoEntidad>? types = null)
    {
        var kinds = (types ?? Enum.GetValues<TipoEntidad>()).ToHashSet();
        var refs = new List<EntityRef>();
        foreach (var kind in kinds)
        {
            var groups = p.GetGroups(kind);
            for (int i = 0; i < groups.Count; i++)
                if (groups[i] is { Visible: true, Deleted: false }) refs.Add(new EntityRef { Tipo = kind, GroupIndex = i });
        }
        return refs.ToArray();
    }

    /// <summary>
    /// Divides by the largest absolute component so that squaring cannot overflow. For (3e200,
    /// 4e200, 0), m is 4e200, the ratios are 0.75 and 1, and the result is 1.25·m = 5e200, whereas
    /// direct squaring gives infinity. A zero vector returns 0 and avoids 0/0.
    /// </summary>
    private static double Length(Point3D p)
    {
        double m = Math.Max(Math.Abs(p.X), Math.Max(Math.Abs(p.Y), Math.Abs(p.Z)));
        return m == 0 ? 0 : m * Math.Sqrt(Math.Pow(p.X / m, 2) + Math.Pow(p.Y / m, 2) + Math.Pow(p.Z / m, 2));
    }

    private static Point3D Minus(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);

    /// <summary>
    /// Calls transform on each selected entry now and keeps the index with its before and after
    /// values. If nothing matches, no edit is recorded. The triangle re-indexing passes countItems
    /// as false so that those triangles are not counted twice.
    /// </summary>
    private void Patch<T>(IList<T> list, Func<T, bool> select, Func<T, T> transform, bool countItems = true)
    {
        var selected = new List<(int Index, T Before, T After)>();
        for (int i = 0; i < list.Count; i++)
            if (select(list[i])) selected.Add((i, list[i], transform(list[i])));
        if (selected.Count == 0) return;
        if (countItems) ItemCount += selected.Count;
        edits.Add((
            () => { foreach (var x in selected) list[x.Index] = x.Before; },
            () => { foreach (var x in selected) list[x.Index] = x.After; }));
    }

    /// <summary>Records one value's before and after states; Execute sets the after, Undo the before.</summary>
    private void Add<T>(T before, T after, Action<T> set) => edits.Add((() => set(before), () => set(after)));

    /// <summary>
    /// Accepts only finite, positive values that fit in a float.
    /// </summary>
    private static float Size(double v)
    {
        if (!double.IsFinite(v) || v <= 0 || v > float.MaxValue) throw new ArgumentException("InvalidResult");
        return (float)v;
    }

    public VisibleEntityTransform(ProyectoGeom p, EntityTransformParameters parameters, IEnumerable<TipoEntidad>? types = null, string description = "Transform visible entities")
    {
        project = p;
        Description = description;
        // Validation runs before scoping, so bad parameters throw before any edit is recorded.
        parameters.Validate();
        var refs = Scope(p, types ?? parameters.Types());
        GroupCount = refs.Length;
        // With an identity transform or an empty scope, edits stays empty, and Execute and Undo
        // only refresh.
        if (parameters.IsIdentity || GroupCount == 0) return;

        // Maps each entity kind to the set of selected group indexes. The local Selected function
        // below reads this map.
        var groups = refs.GroupBy(k => k.Tipo).ToDictionary(g => g.Key, g => g.Select(k => k.GroupIndex).ToHashSet());
        Patch(p.Lineas.Segments, x => Selected(TipoEntidad.Linea, x.GroupIndex), x => { x.StartPoint = parameters.Apply(x.StartPoint); x.EndPoint = parameters.Apply(x.EndPoint); return x; });
        Patch(p.Superficies.Segments, x => Selected(TipoEntidad.Superficie, x.GroupIndex), x => { x.StartPoint = parameters.Apply(x.StartPoint); x.EndPoint = parameters.Apply(x.EndPoint); return x; });
        Patch(p.Puntos.Points, x => Selected(TipoEntidad.Punto, x.GroupIndex), x => { x.Position = parameters.Apply(x.Position); return x; });
        // Font size is scaled only when both ScaleSizes and Scale are set, then clamped to
        // 1..10000. For example, 12 × 0.05 = 0.6 becomes 1.
        Patch(p.Notas.Notes, x => Selected(TipoEntidad.Nota, x.GroupIndex), x => { x.Position = parameters.Apply(x.Position); if (parameters.ScaleSizes && parameters.Scale) x.FontSize = Math.Clamp(x.FontSize * parameters.Factor, 1, 10000); return x; });

        var poses = new Dictionary<BlockPose, BlockPose>();
        // The poses cache transforms equal poses only once, and a missing pose is treated as a
        // default BlockPose. After the new pose is assigned, every block corner must be finite.
        Patch(p.Bloques.Blocks, x => Selected(TipoEntidad.Bloque, x.GroupIndex), x => { x.Center = parameters.Apply(x.Center); var pose = x.Pose ?? new BlockPose(); if (!poses.TryGetValue(pose, out var next)) poses[pose] = next = pose.Transform(parameters); x.Pose = next; foreach (var q in BlockSolid.Corners(x)) if (!double.IsFinite(q.X) || !double.IsFinite(q.Y) || !double.IsFinite(q.Z)) throw new ArgumentException("InvalidResult"); return x; });
        foreach (var b in refs.Where(k => k.Tipo == TipoEntidad.Bloque))
        {
            var g = p.Bloques.Groups[b.GroupIndex];
            var before = new Point3D(g.OriginX, g.OriginY, g.OriginZ);
            var after = parameters.Apply(before);
            // Origins are written back as floats, so any transformed coordinate beyond the float
            // range is rejected.
            if (new[] { after.X, after.Y, after.Z }.Any(v => Math.Abs(v) > float.MaxValue)) throw new ArgumentException("InvalidResult");
            Add(before, after, q => { g.OriginX = (float)q.X; g.OriginY = (float)q.Y; g.OriginZ = (float)q.Z; });
        }

        // A missing triangle entry yields an empty set, and PrepareMesh then returns at once.
        PrepareMesh(parameters, groups.GetValueOrDefault(TipoEntidad.Triangulo, new HashSet<int>()));
        foreach (var c in refs.Where(k => k.Tipo == TipoEntidad.Capa))
        {
            var g = p.Capas.Groups[c.GroupIndex];
            // With ScaleSizes, normals go through Vector and may change length; otherwise they are
            // only rotated. Each normal is renormalized and its thickness is multiplied by the
            // length, so a normal stretched to length 2 doubles its thickness. A zero or
            // non-finite length throws.
            var vertices = g.Vertices.Select(v => { var n = parameters.ScaleSizes ? parameters.Vector(v.Normal) : parameters.Rotate(v.Normal); double l = Length(n); if (!double.IsFinite(l) || l <= 0) throw new ArgumentException("InvalidResult"); return new CapaVertex(v.Id, parameters.Apply(v.Center), new Point3D(n.X / l, n.Y / l, n.Z / l), v.Thickness * l); }).ToList();
            // Area is half the length of the cross product of the transformed edges. For centers
            // (0,0,0), (2,0,0), (0,3,0), the edges are v=(2,0,0) and w=(0,3,0), the cross product
            // is (0,0,6), and the area is 3.
            var units = g.Units.Select(u => { var a = vertices[u.V0]; var b = vertices[u.V1]; var d = vertices[u.V2]; var v = Minus(b.Center, a.Center); var w = Minus(d.Center, a.Center); double area = Length(new Point3D(v.Y * w.Z - v.Z * w.Y, v.Z * w.X - v.X * w.Z, v.X * w.Y - v.Y * w.X)) / 2; if (!double.IsFinite(area) || !double.IsFinite(a.Thickness + b.Thickness + d.Thickness)) throw new ArgumentException("InvalidResult"); return new CapaEntity { IdPP = u.IdPP, V0 = u.V0, V1 = u.V1, V2 = u.V2, Active = u.Active, ColorArgb = u.ColorArgb, Values = u.Values, Area = area, AverageThickness = (a.Thickness + b.Thickness + d.Thickness) / 3, Density = u.Density }; }).ToList();
            // Whole lists are swapped, so Undo puts the original list objects back.
            Add(g.Vertices, vertices, v => g.Vertices = v); Add(g.Units, units, v => g.Units = v); ItemCount += units.Count;
        }

        foreach (var h in p.Sondeos.Sondeos.Where(h => Selected(TipoEntidad.Sondeo, h.GroupIndex)))
        {
            var pos = parameters.Apply(new Point3D(h.X0, h.Y0, h.Z0));
            var oldPoints = h.Puntos3D.ToList(); var newPoints = oldPoints.Select(parameters.Apply).ToList();
            Add(new Point3D(h.X0, h.Y0, h.Z0), pos, v => { h.X0 = v.X; h.Y0 = v.Y; h.Z0 = v.Z; });
            // Cumulative along-hole distance at each station, before and after the transform.
            // Index 0 stays 0.
            var oldDepth = new double[oldPoints.Count]; var newDepth = new double[newPoints.Count]; for (int i = 1; i < newPoints.Count; i++) { oldDepth[i] = oldDepth[i - 1] + Length(Minus(h.Puntos3D[i], h.Puntos3D[i - 1])); newDepth[i] = newDepth[i - 1] + Length(Minus(newPoints[i], newPoints[i - 1])); }
            // Maps an old depth to a new depth by linear interpolation between stations. With old
            // {0,10,20} and new {0,20,40}, d=15 gives ~2, so i=2 and the result is 20 + 5·20/10 =
            // 30. Depths beyond the ends extrapolate from the first or last segment. Fewer than
            // two stations, or zero total length, returns d unchanged.
            double Depth(double d) { if (oldDepth.Length < 2 || oldDepth[^1] <= 0) return d; int i = Array.BinarySearch(oldDepth, d); if (i >= 0) return newDepth[i]; i = Math.Clamp(~i, 1, oldDepth.Length - 1); double span = oldDepth[i] - oldDepth[i - 1]; return span <= 0 ? newDepth[i] : newDepth[i - 1] + (d - oldDepth[i - 1]) * (newDepth[i] - newDepth[i - 1]) / span; }
            SondeoDesviacion Dir(SondeoDesviacion s)
            {
                static double Clamp(double v) => Math.Clamp(v, -1, 1);
                // Azimut is measured from Y toward X, and Inclinacion is positive toward +Z. The
                // transformed vector is converted back using atan2 with +360 % 360 to stay within
                // 0..360. The clamp keeps rounding from pushing Asin's argument past ±1.
                double az = s.Azimut * Math.PI / 180, dip = s.Inclinacion * Math.PI / 180;
                var v = parameters.Vector(new Point3D(Math.Sin(az) * Math.Cos(dip), Math.Cos(az) * Math.Cos(dip), Math.Sin(dip))); double n = Length(v);
                return new SondeoDesviacion { Distancia = Depth(s.Distancia), Azimut = (Math.Atan2(v.X, v.Y) * 180 / Math.PI + 360) % 360, Inclinacion = Math.Asin(Clamp(v.Z / n)) * 180 / Math.PI };
            }
            Add(oldPoints, newPoints, v => h.Puntos3D = v); Add(h.Desviaciones, h.Desviaciones.Select(Dir).ToList(), v => h.Desviaciones = v); Add(h.LongitudTotal, Depth(h.LongitudTotal), v => h.LongitudTotal = v);
            // Distinct records an interval once even when it appears in both lithologies and
            // zones.
            foreach (var interval in h.Lithologias.Concat(h.Zonas).Distinct())
            {
                Add(interval.PuntoInicio, parameters.Apply(interval.PuntoInicio), v => interval.PuntoInicio = v);
                Add(interval.PuntoFin, parameters.Apply(interval.PuntoFin), v => interval.PuntoFin = v);
                Add(interval.Desde, Depth(interval.Desde), v => interval.Desde = v); Add(interval.Hasta, Depth(interval.Hasta), v => interval.Hasta = v);
            }
            foreach (var interval in h.Assays)
            {
                Add(interval.PuntoInicio, parameters.Apply(interval.PuntoInicio), v => interval.PuntoInicio = v);
                Add(interval.PuntoFin, parameters.Apply(interval.PuntoFin), v => interval.PuntoFin = v);
                Add(interval.Desde, Depth(interval.Desde), v => interval.Desde = v); Add(interval.Hasta, Depth(interval.Hasta), v => interval.Hasta = v);
            }
            ItemCount++;
        }
        foreach (var raster in p.Rasters.Images.Where(r => Selected(TipoEntidad.Imagen, r.GroupIndex) && r.Visible))
        {
            // Transforms the world positions of the pixel origin and of one step along each pixel
            // axis, then rebuilds the geotransform from them. GT0 and GT3 are the origin, GT1 and
            // GT4 the column step, and GT2 and GT5 the row step. All three points must stay within
            // 1e-8 of z=0, or RasterPlane is thrown.
            var o = parameters.Apply(raster.PixelToWorld(0, 0)); var e = parameters.Apply(raster.PixelToWorld(1, 0)); var s = parameters.Apply(raster.PixelToWorld(0, 1));
            if (new[] { o.Z, e.Z, s.Z }.Any(z => Math.Abs(z) > 1e-8)) throw new ArgumentException("RasterPlane");
            Add(new double[] { raster.GT0, raster.GT1, raster.GT2, raster.GT3, raster.GT4, raster.GT5 }, new[] { o.X, e.X - o.X, s.X - o.X, o.Y, e.Y - o.Y, s.Y - o.Y }, v => { raster.GT0 = v[0]; raster.GT1 = v[1]; raster.GT2 = v[2]; raster.GT3 = v[3]; raster.GT4 = v[4]; raster.GT5 = v[5]; }); ItemCount++;
        }

        bool Selected(TipoEntidad type, int index) => groups.TryGetValue(type, out var set) && set.Contains(index);
    }

    /// <summary>
    /// Vertices used only by selected groups are moved in place. A vertex also used by an
    /// unselected triangle is duplicated instead: the moved copy is appended and the selected
    /// triangles are re-pointed to it. For example, with oldCount 100 and shared vertices 5 and 9,
    /// split becomes {5→100, 9→101}.
    /// </summary>
    private void PrepareMesh(EntityTransformParameters t, HashSet<int> selected)
    {
        if (selected.Count == 0) return;
        meshGroups.AddRange(selected);
        var mesh = project.Triangulos;
        int oldCount = mesh.Vertices.Count;
        var selectedVertices = new System.Collections.BitArray(oldCount);
        var sharedVertices = new System.Collections.BitArray(oldCount);
        foreach (var f in mesh.Triangles)
        {
            var target = selected.Contains(f.GroupIndex) ? selectedVertices : sharedVertices;
            target[f.V0] = target[f.V1] = target[f.V2] = true;
        }
        var split = new Dictionary<int, int>(); var extra = new List<TriVertex>();
        var vertices = new List<(int Index, TriVertex Before, TriVertex After)>();
        for (int i = 0; i < oldCount; i++)
        {
            if (!selectedVertices[i]) continue;
            var oldVertex = mesh.Vertices[i]; var v = oldVertex; v.Position = t.Apply(v.Position);
            if (sharedVertices[i]) { split[i] = oldCount + extra.Count; extra.Add(v); }
            else vertices.Add((i, oldVertex, v));
        }
        // Redo appends the copies before anything points at them. The triangle patch is recorded
        // after this entry, so Undo reverts the triangles first and then removes the range
        // starting at oldCount.
        edits.Add((
            () => { foreach (var x in vertices) mesh.Vertices[x.Index] = x.Before; if (extra.Count > 0) mesh.Vertices.RemoveRange(oldCount, extra.Count); },
            () => { mesh.Vertices.AddRange(extra); foreach (var x in vertices) mesh.Vertices[x.Index] = x.After; }));
        ItemCount += mesh.Triangles.Count(f => selected.Contains(f.GroupIndex));
        if (split.Count > 0)
            Patch(mesh.Triangles, f => selected.Contains(f.GroupIndex) && (split.ContainsKey(f.V0) || split.ContainsKey(f.V1) || split.ContainsKey(f.V2)), f => { f.V0 = split.GetValueOrDefault(f.V0, f.V0); f.V1 = split.GetValueOrDefault(f.V1, f.V1); f.V2 = split.GetValueOrDefault(f.V2, f.V2); return f; }, false);
        foreach (var index in selected)
        {
            var g = mesh.Groups[index];
            // Ellipsoids of selected groups are transformed as a whole value and swapped in place.
            if (g.Ellipsoid != null) Add(g.Ellipsoid, EntityTransformEllipsoid.Apply(g.Ellipsoid, t), v => g.Ellipsoid = v);
        }
    }

    private void Refresh()
    {
        foreach (var i in meshGroups)
        {
            // Clearing HasBounds forces this group's bounds to be rebuilt before the project-wide
            // limits are recomputed.
            project.Triangulos.Groups[i].HasBounds = false;
            project.Triangulos.Groups[i].InvalidateMesh();
        }
        project.RecalcularLimites3D();
    }

    public void Execute() { foreach (var edit in edits) edit.Redo(); Refresh(); }
    /// <summary>
    /// Reverse order is needed because later entries depend on earlier ones, such as triangle
    /// indexes that rely on appended vertices.
    /// </summary>
    public void Undo() { for (int i = edits.Count - 1; i >= 0; i--) edits[i].Undo(); Refresh(); }
}
