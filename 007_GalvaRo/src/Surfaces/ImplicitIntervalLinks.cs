/*
 * Builds solid bands that join two intervals of one lithology category in drillholes, and uses
 * them in modelling. ResolveContacts can first chain each linked interval with touching intervals
 * of the same hole and category, and it records whether each chain end meets another category.
 * Band then sweeps cross-sections from the first chain to the second, scaled so that the height at
 * the middle equals the link's thickness, and splits the swept solid into tetrahedra. The bands
 * are used for conflict detection against observations, for point containment and for extra
 * interpolation controls in Correlate; CountDisconnected checks that each link's Start and End lie
 * in one piece of a finished mesh. Unit and the Band constructor throw ArgumentException
 * "ImplicitLinkGeometry", and Conflicts and ContainsPoint catch that message to fall back to
 * ImplicitLocalEllipsoids when local ellipsoids are enabled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using GalvaRo.Blocks;
using GalvaRo.Lines;
using GarmeRen;

namespace GalvaRo.Surfaces;

public static class ImplicitIntervalLinks
{
    /// <summary>
    /// Linear interpolation from a (t = 0) to b (t = 1); t is not clamped, so values outside [0, 1]
    /// extrapolate along the line.
    /// </summary>
    public static Point3D At(Point3D a, Point3D b, double t) =>
        new(a.X + ((b.X - a.X) * t), a.Y + ((b.Y - a.Y) * t), a.Z + ((b.Z - a.Z) * t));

    private static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
    private static double Dot(Point3D a, Point3D b) => (a.X * b.X) + (a.Y * b.Y) + (a.Z * b.Z);

    /// <summary>
    /// Distance from p to the closed segment a–b: projects p onto the line, clamps the parameter to
    /// [0, 1] and measures to that point. A zero-length segment uses parameter 0, which gives the
    /// distance to a. Example: p (1,1,0), a at the origin, b (2,0,0): parameter 0.5, nearest point
    /// (1,0,0), distance 1.
    /// </summary>
    public static double Distance(Point3D p, Point3D a, Point3D b)
    {
        var d = Sub(b, a);
        var l2 = Dot(d, d);
        var q = At(a, b, l2 > 0 ? Math.Clamp(Dot(Sub(p, a), d) / l2, 0, 1) : 0);
        var r = Sub(p, q);
        return Math.Sqrt(Dot(r, r));
    }

    /// <summary>
    /// Shortest distance between segments a–b and c–d, with parameters s and t on each segment. It
    /// solves for the closest points of the infinite lines, clamps s and derives t from s. If t
    /// then leaves [0, 1], it clamps t and recomputes s for that end.
    /// </summary>
    public static double SegmentDistance(Point3D a, Point3D b, Point3D c, Point3D d)
    {
        var u = Sub(b, a);
        var v = Sub(d, c);
        var w0 = Sub(a, c);
        var aa = Dot(u, u);
        var bb = Dot(u, v);
        var cc = Dot(v, v);
        var dd = Dot(u, w0);
        var ee = Dot(v, w0);
        // A segment whose squared length is at most 1e-24 is treated as a point and handled by
        // Distance.
        if (aa <= 1e-24) return Distance(a, c, d);
        if (cc <= 1e-24) return Distance(c, a, b);
        var den = (aa * cc) - (bb * bb);
        // den is zero for parallel segments. Below the relative threshold, s is fixed at 0 and t
        // follows from it, which avoids dividing by a near-zero value.
        var s = den > 1e-14 * aa * cc ? Math.Clamp(((bb * ee) - (cc * dd)) / den, 0, 1) : 0;
        var t = ((bb * s) + ee) / cc;
        if (t < 0)
        {
            t = 0;
            s = Math.Clamp(-dd / aa, 0, 1);
        }
        else if (t > 1)
        {
            t = 1;
            s = Math.Clamp((bb - dd) / aa, 0, 1);
        }
        var r = Sub(At(a, b, s), At(c, d, t));
        return Math.Sqrt(Dot(r, r));
    }

    private static double Length(Point3D p) => Math.Sqrt(Dot(p, p));
    private static Point3D Cross(Point3D a, Point3D b) => new((a.Y * b.Z) - (a.Z * b.Y), (a.Z * b.X) - (a.X * b.Z), (a.X * b.Y) - (a.Y * b.X));
    /// <summary>
    /// Normalises p. It throws ArgumentException "ImplicitLinkGeometry" for a non-finite or
    /// near-zero length; the catch filters in Conflicts and ContainsPoint test for that message.
    /// </summary>
    private static Point3D Unit(Point3D p)
    {
        var l = Length(p);
        if (!double.IsFinite(l) || l < 1e-10) throw new ArgumentException("ImplicitLinkGeometry");
        return new(p.X / l, p.Y / l, p.Z / l);
    }

    private static Point3D Add(Point3D a, Point3D b, double scale = 1) => new(a.X + (scale * b.X), a.Y + (scale * b.Y), a.Z + (scale * b.Z));
    /// <summary>
    /// Sum of the segment lengths along a polyline; 0 for fewer than two points.
    /// </summary>
    private static double PathLength(IReadOnlyList<Point3D> path)
    {
        var total = 0.0;
        for (var i = 1; i < path.Count; i++) total += Length(Sub(path[i], path[i - 1]));
        return total;
    }

    /// <summary>
    /// Point at the given fraction of the polyline's arc length; fraction is clamped to [0, 1] and
    /// zero-length segments are skipped. Example: the path (0,0,0), (3,0,0), (3,4,0) has length 7.
    /// Fraction 0.5 gives 3.5, which passes the first segment with 0.5 left and yields (3, 0.5, 0).
    /// </summary>
    public static Point3D PathPoint(IReadOnlyList<Point3D> path, double fraction)
    {
        var total = PathLength(path);
        var remaining = Math.Clamp(fraction, 0, 1) * total;
        for (var i = 1; i < path.Count; i++)
        {
            var length = Length(Sub(path[i], path[i - 1]));
            if (remaining <= length && length > 0) return At(path[i - 1], path[i], remaining / length);
            remaining -= length;
        }
        // Reached when rounding leaves remaining just over the last segment, or when the total
        // length is zero.
        return path[^1];
    }

    /// <summary>
    /// Intervals are on one hole when their BoreholeKey values are equal; the Borehole values
    /// decide only when both keys are null.
    /// </summary>
    private static bool SameHole(LithologySegment a, LithologySegment b) =>
        a.BoreholeKey == b.BoreholeKey && (a.BoreholeKey != null || a.Borehole == b.Borehole);

    /// <summary>
    /// Throws ArgumentException unless all of these hold: LocalRange, if set, is finite and
    /// positive; Thickness is finite and not negative; both fractions lie strictly between 0 and 1;
    /// both intervals share a category, ignoring case; every path point (or interval endpoint when
    /// there is no path) is finite; Start and End are at least 1e-8 apart.
    /// </summary>
    public static void Validate(ImplicitIntervalLink link)
    {
        if (link.LocalRange is { } range && (!double.IsFinite(range) || range <= 0))
            throw new ArgumentException("ImplicitInvalidLinkRange");
        if (!double.IsFinite(link.Thickness) || link.Thickness < 0 ||
            !double.IsFinite(link.FirstFraction) || !double.IsFinite(link.SecondFraction) ||
            link.FirstFraction <= 0 || link.FirstFraction >= 1 || link.SecondFraction <= 0 || link.SecondFraction >= 1 ||
            !string.Equals(link.First.Category, link.Second.Category, StringComparison.OrdinalIgnoreCase))
            throw new ArgumentException("ImplicitInvalidLink");
        foreach (var p in (link.FirstPath ?? [link.First.A, link.First.B]).Concat(link.SecondPath ?? [link.Second.A, link.Second.B]))
            if (!double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z)) throw new ArgumentException("ImplicitInvalidLink");
        if (Length(Sub(link.Start, link.End)) < 1e-8) throw new ArgumentException("ImplicitInvalidLink");
    }

    /// <summary>
    /// Checks every link as Validate does. It also requires that the link's first interval has the
    /// requested category and that both its intervals still appear in source by Same; otherwise it
    /// throws "ImplicitLinkSourceChanged".
    /// </summary>
    public static void ValidateAnchors(IReadOnlyList<ImplicitIntervalLink> links, IReadOnlyList<LithologySegment> source, string category)
    {
        foreach (var link in links)
        {
            Validate(link);
            if (!string.Equals(link.First.Category, category, StringComparison.OrdinalIgnoreCase) ||
                source.Any(s => Same(link.First, s)) == false || source.Any(s => Same(link.Second, s)) == false)
                throw new ArgumentException("ImplicitLinkSourceChanged");
        }
    }

    /// <summary>
    /// Returns a copy of each link with both intervals expanded into chains and all four contact
    /// flags filled in.
    /// </summary>
    public static ImplicitIntervalLink[] ResolveContacts(IReadOnlyList<ImplicitIntervalLink> links, IReadOnlyList<LithologySegment> source) =>
        links.Select(link =>
        {
            (Point3D[] Path, bool Start, bool End) Walk(LithologySegment selected, double fraction)
            {
                // Candidate rows are intervals from the same hole and category as the linked
                // interval, including the linked interval itself.
                var rows = source.Where(s => SameHole(selected, s) && string.Equals(selected.Category, s.Category, StringComparison.OrdinalIgnoreCase)).ToList();
                var point = At(selected.A, selected.B, fraction);
                // The linked point must lie within 1e-6 of a candidate. The first such row in
                // source order seeds the chain.
                var start = rows.FindIndex(s => Distance(point, s.A, s.B) < 1e-6);
                if (start < 0) throw new ArgumentException("ImplicitLinkSourceChanged");
                var first = rows[start];
                // Used rows are removed, so each interval joins the chain once and the back
                // extension cannot reuse rows taken by the front one.
                rows.RemoveAt(start);
                var path = new LinkedList<Point3D>([first.A, first.B]);
                // Grows the chain by one point at one end. Every remaining row with an endpoint
                // within 1e-7 of that end is consumed, and their far endpoints must be a single
                // point. A fork (more than one distinct far point) or a loop (a far point already
                // on the chain) throws "ImplicitLinkGeometry". Returns false when nothing touches
                // the end.
                bool Extend(bool front)
                {
                    var end = front ? path.First!.Value : path.Last!.Value;
                    var connected = rows.Where(s => Length(Sub(s.A, end)) < 1e-7 || Length(Sub(s.B, end)) < 1e-7).ToArray();
                    if (connected.Length == 0) return false;
                    var next = connected.Select(s => Length(Sub(s.A, end)) < 1e-7 ? s.B : s.A).Distinct().ToArray();
                    if (next.Length != 1) throw new ArgumentException("ImplicitLinkGeometry");
                    foreach (var s in connected) rows.Remove(s);
                    if (path.Any(p => Length(Sub(p, next[0])) < 1e-7)) throw new ArgumentException("ImplicitLinkGeometry");
                    if (front) path.AddFirst(next[0]); else path.AddLast(next[0]);
                    return true;
                }
                // Grow the front until it stops, then the back.
                while (Extend(true)) { }
                while (Extend(false)) { }
                // A chain end counts as a contact when a row of the same hole but a different
                // category has an endpoint within 1e-7 of it.
                bool Branch(Point3D p) => source.Any(s => SameHole(selected, s) && !string.Equals(selected.Category, s.Category, StringComparison.OrdinalIgnoreCase) && (Length(Sub(s.A, p)) < 1e-7 || Length(Sub(s.B, p)) < 1e-7));
                return (path.ToArray(), Branch(path.First!.Value), Branch(path.Last!.Value));
            }
            var first = Walk(link.First, link.FirstFraction);
            var second = Walk(link.Second, link.SecondFraction);
            return link with { FirstPath = first.Path, SecondPath = second.Path, FirstStartContact = first.Start, FirstEndContact = first.End, SecondStartContact = second.Start, SecondEndContact = second.End };
        }).ToArray();

    /// <summary>
    /// Extent of the search ellipsoid along direction: 1/sqrt of the sum over the three axes of
    /// (direction·axis / radius)². Example: if direction equals axes[0] and is orthogonal to the
    /// other two axes, the sum is 1/radii[0]², so the result is radii[0].
    /// </summary>
    private static double Effective(LithologyModelParameters options, Point3D direction)
    {
        var axes = options.Axes();
        var radii = options.Radii();
        var sum = 0.0;
        for (var i = 0; i < 3; i++)
        {
            var c = Dot(direction, axes[i]) / radii[i];
            sum += c * c;
        }
        return 1 / Math.Sqrt(sum);
    }

    /// <summary>
    /// Preview sections, with at most 64 steps along the band.
    /// </summary>
    public static Section[] ContactSections(ImplicitIntervalLink link, LithologyModelParameters options) => new Band(link, options, 64).Sections;
    /// <summary>
    /// Full-resolution sections, with no cap on the number of steps.
    /// </summary>
    internal static Section[] SamplingSections(ImplicitIntervalLink link, LithologyModelParameters options) => new Band(link, options, 0).Sections;
    /// <summary>
    /// Smallest band height over all links. Min throws on an empty list, so callers need at least
    /// one link.
    /// </summary>
    public static double MinimumThickness(IReadOnlyList<ImplicitIntervalLink> links, LithologyModelParameters options) => links.Min(l => new Band(l, options).MinHeight);

    /// <summary>
    /// For fixed-grid sampling, requires the thinnest band to be at least four times the largest
    /// block size. Example: sizes 2, 2 and 5 need a minimum height of at least 20. The check is
    /// skipped when there are no links, when local ellipsoids are used or when sampling is
    /// adaptive.
    /// </summary>
    public static void ValidateResolution(IReadOnlyList<ImplicitIntervalLink> links, LithologyModelParameters options)
    {
        if (links.Count == 0 || options.UseLocalEllipsoids || options.ImplicitSampling == ImplicitSamplingMode.Adaptive) return;
        var min = MinimumThickness(links, options);
        if (min + 1e-10 < 4 * Math.Max(options.SizeX, Math.Max(options.SizeY, options.SizeZ))) throw new ArgumentException("ImplicitLinkResolution");
    }

    /// <summary>
    /// Returns observations of other categories whose interval passes through the interior of any
    /// band; intervals of category itself never count. Equal observations are returned once.
    /// </summary>
    public static LithologySegment[] Conflicts(IReadOnlyList<ImplicitIntervalLink> links, IReadOnlyList<LithologySegment> observations, string category, LithologyModelParameters? options = null, CancellationToken token = default)
    {
        options ??= new();
        Band[] bands;
        // With local ellipsoids the bands are built at thickness 0, so their cross-sections span
        // the full source chains. If that geometry fails, ImplicitLocalEllipsoids answers the
        // whole query instead.
        try { bands = links.Select(l => new Band(options.UseLocalEllipsoids ? l with { Thickness = 0 } : l, options)).ToArray(); }
        catch (ArgumentException ex) when (options.UseLocalEllipsoids && ex.Message == "ImplicitLinkGeometry") { return ImplicitLocalEllipsoids.Conflicts(links, observations, category); }
        var result = new List<LithologySegment>();
        foreach (var sample in observations)
        {
            token.ThrowIfCancellationRequested();
            if (!string.Equals(sample.Category, category, StringComparison.OrdinalIgnoreCase) && bands.Any(b => b.Intersects(sample.A, sample.B))) result.Add(sample);
        }
        return result.Distinct().ToArray();
    }

    /// <summary>
    /// True when the point lies strictly inside any band. Under local ellipsoids, a geometry
    /// failure switches to comparing the point's distance from each link's Start–End segment with
    /// that link's clearance.
    /// </summary>
    public static bool ContainsPoint(IReadOnlyList<ImplicitIntervalLink> links, Point3D point, LithologyModelParameters options)
    {
        try { return links.Any(l => new Band(options.UseLocalEllipsoids ? l with { Thickness = 0 } : l, options).Contains(point)); }
        catch (ArgumentException ex) when (options.UseLocalEllipsoids && ex.Message == "ImplicitLinkGeometry")
        { return links.Any(l => Distance(point, l.Start, l.End) < ImplicitLocalEllipsoids.LinkClearance(l)); }
    }

    /// <summary>
    /// Adds synthetic controls inside each band to the given observations and returns the merged
    /// set, with one control per position as rounded by Key. Observations seed the map, so a later
    /// observation at the same rounded position replaces an earlier one.
    /// </summary>
    internal static ImplicitControl[] Correlate(IReadOnlyList<ImplicitControl> observations, IReadOnlyList<ImplicitIntervalLink> links, LithologyModelParameters options, CancellationToken token)
    {
        if (links.Count == 0) return observations.ToArray();
        var bands = links.Select(l => new Band(l, options)).ToArray();
        var values = new Dictionary<(double, double, double), ImplicitControl>();
        foreach (var c in observations) values[Key(c.Position)] = c;
        // Cap on the number of stored controls: 250,000 or the memory budget divided by 512,
        // whichever is smaller.
        var limit = Math.Min(250_000L, LithologyModelMemory.BudgetBytes() / 512);
        for (var b = 0; b < bands.Length; b++)
        {
            var band = bands[b];
            var prefix = "Correlation:" + b;
            // Sections 0 and Steps are skipped because Make scales their width by sin(πt), which
            // is zero there.
            for (var i = 1; i < band.Steps; i++)
            {
                token.ThrowIfCancellationRequested();
                var u = (double)i / band.Steps;
                var section = band.Sections[i];
                var normal = Unit(Sub(section.Bottom, section.Top));
                var length = Length(Sub(section.Bottom, section.Top));
                // Points from top to bottom are spaced at most a third of the ellipsoid extent in
                // that direction, with at least 4 intervals. Example: length 30 with extent 15
                // gives 30/5 = 6 intervals, so 7 points per column.
                var density = Math.Max(4, (int)Math.Ceiling(length / (Effective(options, normal) / 3)));
                if (density > 10000) throw new ArgumentException("ImplicitTooDense");
                // Exterior controls sit just outside the band, offset by a third of the extent but
                // never by more than half the section length.
                var inset = Math.Min(length * 0.5, Effective(options, normal) / 3);
                // Three columns per section: the centre line and both lateral edges at ±Width
                // along Side.
                foreach (var offset in new[] { -1.0, 0, 1.0 })
                {
                    var shift = new Point3D(section.Side.X * section.Width * offset, section.Side.Y * section.Width * offset, section.Side.Z * section.Width * offset);
                    for (var v = 0; v <= density; v++)
                    {
                        // An end point of a column is a contact only when that side of the band
                        // meets another category at both linked intervals; all other points are
                        // interior.
                        var kind = (v == 0 && band.TopContact) || (v == density && band.BottomContact) ? ImplicitControlKind.Contact : ImplicitControlKind.Interior;
                        AddControl(new(Add(band.Point(u, (double)v / density), shift), kind, prefix, true, 0.001), b);
                    }
                    // Exterior points go beyond the top (against normal) and beyond the bottom
                    // (along normal), and only on sides that are contacts.
                    if (band.TopContact) AddControl(new(Add(Add(section.Top, normal, -inset), shift), ImplicitControlKind.Exterior, prefix, true, 0.001), b);
                    if (band.BottomContact) AddControl(new(Add(Add(section.Bottom, normal, inset), shift), ImplicitControlKind.Exterior, prefix, true, 0.001), b);
                }
            }
        }
        return values.Values.ToArray();
        // Merges one control into the map. An existing entry with Confidence of at least 1 is
        // never replaced. A point inside a band other than owner is interior there, so an exterior
        // control is dropped and any other kind is stored as interior. An existing entry with a
        // greater Kind wins. Throws "ImplicitTooDense" once the map exceeds limit.
        void AddControl(ImplicitControl c, int owner = -1)
        {
            token.ThrowIfCancellationRequested();
            var key = Key(c.Position);
            if (values.TryGetValue(key, out var old) && old.Confidence >= 1) return;
            if (bands.Where((b, i) => i != owner).Any(b => b.Contains(c.Position)))
            {
                if (c.Kind == ImplicitControlKind.Exterior) return;
                c = c with { Kind = ImplicitControlKind.Interior };
            }
            if (old is not null && old.Kind > c.Kind) return;
            values[key] = c;
            if (values.Count > limit) throw new ArgumentException("ImplicitTooDense");
        }
    }

    /// <summary>
    /// Turns the count from CountDisconnected into exceptions: a negative count means the mesh is
    /// too large to check, and a positive one means some link is not joined.
    /// </summary>
    internal static void CheckMesh(BlockEnvelopeResult mesh, IReadOnlyList<ImplicitIntervalLink> links, LithologyModelParameters options, CancellationToken token)
    {
        switch (CountDisconnected(mesh, links, token))
        {
            case < 0: throw new ArgumentException("ImplicitTooDense");
            case > 0: throw new ArgumentException("ImplicitLinkDisconnected");
        }
    }
    /// <summary>
    /// Counts the links whose Start and End do not fall inside the same closed component of the
    /// mesh. Returns 0 for no links, and -1 without checking when the estimated memory exceeds the
    /// budget.
    /// </summary>
    internal static int CountDisconnected(BlockEnvelopeResult mesh, IReadOnlyList<ImplicitIntervalLink> links, CancellationToken token)
    {
        if (links.Count == 0) return 0;
        // Estimate of 420 bytes per triangle plus 32 per vertex.
        if (mesh.Triangles.Count * 420L + mesh.Vertices.Count * 32L > LithologyModelMemory.BudgetBytes()) return -1;
        var all = ClosedMeshVolume.FromEvenClosedFaces(mesh.Triangles.Select(t => new ProjectionFace(mesh.Vertices[t.A], mesh.Vertices[t.B], mesh.Vertices[t.C])).ToArray(), token);
        // Union-find over triangles: triangles that share an edge (the same vertex index pair, in
        // either order) join one component.
        var parent = Enumerable.Range(0, mesh.Triangles.Count).ToArray();
        var edges = new Dictionary<(int, int), int>();
        for (var i = 0; i < mesh.Triangles.Count; i++)
        {
            token.ThrowIfCancellationRequested();
            var t = mesh.Triangles[i];
            foreach (var (A, B) in new[] { (t.A, t.B), (t.B, t.C), (t.C, t.A) })
            {
                var key = A < B ? (A, B) : (B, A);
                // An edge entry is removed once it is paired, so a third triangle on the same edge
                // starts a new entry and pairs with a fourth.
                if (edges.Remove(key, out var other)) parent[Find(i)] = Find(other); else edges[key] = i;
            }
        }
        // Find with path halving: each visited node is pointed at its grandparent.
        int Find(int i) { while (parent[i] != i) { parent[i] = parent[parent[i]]; i = parent[i]; } return i; }
        var origin = mesh.Vertices[0];
        var comps = new List<(int Key, double Abs, ProjectionFace[] Faces)>();
        foreach (var group in Enumerable.Range(0, parent.Length).GroupBy(Find))
        {
            token.ThrowIfCancellationRequested();
            var faces = group.Select(i => mesh.Triangles[i]).Select(t => new ProjectionFace(mesh.Vertices[t.A], mesh.Vertices[t.B], mesh.Vertices[t.C])).ToArray();
            // Signed volume of the component as the sum of tetrahedra from origin to each face.
            // Components whose volume is not positive are not kept, so no point is assigned to
            // them.
            double signed(ProjectionFace f) => Dot(Sub(f.A, origin), Cross(Sub(f.B, origin), Sub(f.C, origin))) / 6;
            var v = faces.Sum(signed);
            if (v > 0) comps.Add((group.Key, v, faces));
        }
        // Axis-aligned bounding box for each kept component, used to skip most containment tests.
        var boxes = comps.ToDictionary(c => c.Key, c => (Min: new Point3D(c.Faces.Min(f => Math.Min(f.A.X, Math.Min(f.B.X, f.C.X))), c.Faces.Min(f => Math.Min(f.A.Y, Math.Min(f.B.Y, f.C.Y))), c.Faces.Min(f => Math.Min(f.A.Z, Math.Min(f.B.Z, f.C.Z)))), Max: new Point3D(c.Faces.Max(f => Math.Max(f.A.X, Math.Max(f.B.X, f.C.X))), c.Faces.Max(f => Math.Max(f.A.Y, Math.Max(f.B.Y, f.C.Y))), c.Faces.Max(f => Math.Max(f.A.Z, Math.Max(f.B.Z, f.C.Z))))));
        // Smallest volume first, so a point inside nested components is assigned to the innermost
        // one.
        var ordered = comps.OrderBy(c => c.Abs).ToArray();
        var volumes = new Dictionary<int, ClosedMeshVolume>();
        var cache = new Dictionary<Point3D, int>();
        // Returns the key of the component containing p, or -1. The point must first be inside the
        // whole mesh. Then each component whose box, widened by the mesh's boundary tolerance,
        // holds p is tested, and a component's volume is built only on first use. Results are
        // cached per point.
        int locate(Point3D p)
        {
            if (cache.TryGetValue(p, out var cached)) return cached;
            if (all.Classify(p, token) != VolumeLocation.Inside) return cache[p] = -1;
            if (ordered.Length == 1) return cache[p] = ordered[0].Key;
            foreach (var c in ordered)
            {
                var box = boxes[c.Key];
                var tol = all.BoundaryTolerance;
                if (p.X < box.Min.X - tol || p.X > box.Max.X + tol || p.Y < box.Min.Y - tol || p.Y > box.Max.Y + tol || p.Z < box.Min.Z - tol || p.Z > box.Max.Z + tol) continue;
                if (!volumes.TryGetValue(c.Key, out var v)) volumes[c.Key] = v = ClosedMeshVolume.FromEvenClosedFaces(c.Faces, token);
                if (v.Classify(p, token) == VolumeLocation.Inside) return cache[p] = c.Key;
            }
            return cache[p] = -1;
        }
        var failed = 0;
        foreach (var link in links)
        {
            token.ThrowIfCancellationRequested();
            var first = locate(link.Start);
            var second = locate(link.End);
            // A link fails when either end is outside every kept component or when the ends fall
            // in different components.
            if (first < 0 || second < 0 || first != second) failed++;
        }
        return failed;
    }

    /// <summary>Joins the same two intervals, in either order (links between one pair of intervals exclude each other).</summary>
    public static bool Contradict(ImplicitIntervalLink a, ImplicitIntervalLink b) =>
        Same(a.First, b.First) && Same(a.Second, b.Second) || Same(a.First, b.Second) && Same(a.Second, b.First);
    /// <summary>The same link: the same intervals at the same fractions, in either order.</summary>
    public static bool Same(ImplicitIntervalLink a, ImplicitIntervalLink b) =>
        Same(a.First, b.First) && Same(a.Second, b.Second) && a.FirstFraction == b.FirstFraction && a.SecondFraction == b.SecondFraction ||
        Same(a.First, b.Second) && Same(a.Second, b.First) && a.FirstFraction == b.SecondFraction && a.SecondFraction == b.FirstFraction;
    /// <summary>
    /// Both endpoints equal exactly, the same hole, and the category equal ignoring case.
    /// </summary>
    internal static bool Same(LithologySegment a, LithologySegment b) => a.A.Equals(b.A) && a.B.Equals(b.B) && SameHole(a, b) && string.Equals(a.Category, b.Category, StringComparison.OrdinalIgnoreCase);
    /// <summary>
    /// Rounds to 8 decimal places, so positions that differ only beyond that share a key.
    /// </summary>
    internal static (double X, double Y, double Z) Key(Point3D p) => (Math.Round(p.X, 8), Math.Round(p.Y, 8), Math.Round(p.Z, 8));

    /// <summary>
    /// Cross-section of a band: the segment from Top to Bottom, widened by Width on each side along
    /// the unit vector Side.
    /// </summary>
    public sealed record Section(Point3D Top, Point3D Bottom, Point3D Side, double Width)
    {
        /// <summary>
        /// Corners in the order top −Side, top +Side, bottom +Side, bottom −Side; Band relies on
        /// this order for its faces and tetrahedra.
        /// </summary>
        public Point3D[] Corners() => [Add(Top, Side, -Width), Add(Top, Side, Width), Add(Bottom, Side, Width), Add(Bottom, Side, -Width)];
    }

    /// <summary>
    /// Solid swept from the first interval chain (a) to the second (b) in Steps slabs. Each section
    /// at t in [0, 1] interpolates between the chains. Its height is scaled so that at t = 0.5 it
    /// equals Thickness measured across direction, and its width tapers to zero at both ends. Each
    /// slab is split into six tetrahedra for the inside tests.
    /// </summary>
    private sealed class Band
    {
        private readonly Point3D[] a;
        private readonly Point3D[] b;
        private readonly ImplicitIntervalLink link;
        private readonly double[] lengthsA;
        private readonly double[] lengthsB;
        private readonly Point3D direction;
        /// <summary>
        /// The part of the vector from the midpoint of the chain starts to the midpoint of the
        /// chain ends that is perpendicular to direction; this is the unscaled band height at t =
        /// 0.5.
        /// </summary>
        private readonly double midHeight;
        public readonly int Steps;
        public readonly bool TopContact;
        public readonly bool BottomContact;
        public readonly Section[] Sections;
        public readonly double MinHeight;
        private readonly Point3D min;
        private readonly Point3D max;
        /// <summary>
        /// Holds only the four lateral faces of each slab, two triangles each. Faces between slabs
        /// are left out, so a point on a shared section is not treated as being on the boundary.
        /// </summary>
        private readonly List<ProjectionFace> boundary = [];
        /// <summary>
        /// For each tetrahedron: the origin corner, its three edge vectors and their triple product
        /// (six times the signed volume).
        /// </summary>
        private readonly (Point3D O, Point3D X, Point3D Y, Point3D Z, double V)[] tetra;

        public Band(ImplicitIntervalLink link, LithologyModelParameters options, int previewLimit = 0)
        {
            Validate(link);
            this.link = link;
            a = link.FirstPath ?? [link.First.A, link.First.B];
            b = link.SecondPath ?? [link.Second.A, link.Second.B];
            direction = Unit(Sub(link.End, link.Start));
            var orientedA = Sub(a[^1], a[0]);
            var orientedB = Sub(b[^1], b[0]);
            // Each chain's overall direction with its component along direction removed. If the
            // two point opposite ways, b is reversed so that s = 0 joins matching ends.
            var acrossA = Add(orientedA, direction, -Dot(orientedA, direction));
            var acrossB = Add(orientedB, direction, -Dot(orientedB, direction));
            var reversed = Dot(acrossA, acrossB) < 0;
            if (reversed) b = [.. b.Reverse()];
            lengthsA = Lengths(a);
            lengthsB = Lengths(b);
            // A side is a contact only if both chains end at a contact there; the second chain's
            // flags swap when it was reversed.
            TopContact = link.FirstStartContact && (reversed ? link.SecondEndContact : link.SecondStartContact);
            BottomContact = link.FirstEndContact && (reversed ? link.SecondStartContact : link.SecondEndContact);
            var middleA = a[^1];
            var middleB = b[^1];
            var sourceMiddle = Sub(At(middleA, middleB, .5), At(a[0], b[0], .5));
            // If sourceMiddle is parallel to direction, the cross product vanishes and Unit
            // throws.
            var compressionNormal = Unit(Cross(direction, sourceMiddle));
            midHeight = Math.Abs(Dot(sourceMiddle, Unit(Cross(compressionNormal, direction))));
            if (midHeight < 1e-8) throw new ArgumentException("ImplicitLinkGeometry");
            var effective = Effective(options, direction);
            // Steps along Start–End are spaced at most a third of the ellipsoid extent along
            // direction, with at least 6 steps; more than 50,000 throws. A positive previewLimit
            // caps the count.
            var density = Math.Ceiling(Length(Sub(link.Start, link.End)) / (effective / 3));
            if (!double.IsFinite(density) || density > 50_000) throw new ArgumentException("ImplicitTooDense");
            Steps = Math.Max(6, (int)density);
            if (previewLimit > 0) Steps = Math.Min(Steps, previewLimit);
            // Steps + 1 sections at t = i/Steps, so the first and last lie on the two chains.
            Sections = Enumerable.Range(0, Steps + 1).Select(i => Make((double)i / Steps, options)).ToArray();
            // Band height of each section, measured perpendicular to direction.
            MinHeight = Sections.Min(s => Math.Abs(Dot(Sub(s.Bottom, s.Top), Unit(Cross(s.Side, direction)))));
            var corners = Sections.SelectMany(s => s.Corners()).ToArray();
            min = new(corners.Min(p => p.X), corners.Min(p => p.Y), corners.Min(p => p.Z));
            max = new(corners.Max(p => p.X), corners.Max(p => p.Y), corners.Max(p => p.Z));
            // Throws when a section collapses in height or when its Side turns 90° or more from
            // the first section's Side, which would fold the band over.
            if (MinHeight < 1e-8 || Sections.Any(s => Dot(s.Side, Sections[0].Side) <= 0)) throw new ArgumentException("ImplicitLinkGeometry");
            var pieces = new List<(Point3D A, Point3D Ab, Point3D Ac, Point3D Ad, double V)>();
            (int A, int B, int C, int D)[] paths = [(0, 1, 2, 6), (0, 2, 3, 6), (0, 3, 7, 6), (0, 7, 4, 6), (0, 4, 5, 6), (0, 5, 1, 6)];
            for (var i = 0; i < Steps; i++)
            {
                var v = Sections[i].Corners().Concat(Sections[i + 1].Corners()).ToArray();
                // Triangles of the slab's top, bottom, −Side and +Side faces.
                foreach (var (A0, B, C) in new (int, int, int)[] { (0, 1, 5), (0, 5, 4), (2, 3, 6), (3, 7, 6), (0, 3, 7), (0, 7, 4), (1, 2, 6), (1, 6, 5) })
                    boundary.Add(new(v[A0], v[B], v[C]));
                foreach (var (A0, B, C, D) in paths)
                {
                    var o = v[A0];
                    var x = Sub(v[B], o);
                    var y = Sub(v[C], o);
                    var z = Sub(v[D], o);
                    var volume = Dot(x, Cross(y, z));
                    if (Math.Abs(volume) > 1e-15) pieces.Add((o, x, y, z, volume));
                }
            }
            tetra = [.. pieces];
        }
        /// <summary>
        /// Cumulative arc length at each vertex, starting at 0.
        /// </summary>
        private static double[] Lengths(Point3D[] path)
        {
            var result = new double[path.Length];
            for (var i = 1; i < path.Length; i++) result[i] = result[i - 1] + Length(Sub(path[i], path[i - 1]));
            return result;
        }

        /// <summary>
        /// Point at a fraction of arc length, found by binary search on the cumulative lengths. An
        /// exact hit returns that vertex; otherwise the complement of the result gives the segment
        /// to interpolate. Example: lengths 0, 3, 7 and fraction 0.5 give d = 3.5; the search
        /// returns ~2, and the point is 0.125 along the second segment.
        /// </summary>
        private static Point3D Sample(Point3D[] path, double[] lengths, double fraction)
        {
            var d = Math.Clamp(fraction, 0, 1) * lengths[^1];
            var i = Array.BinarySearch(lengths, d);
            if (i >= 0) return path[i];
            i = Math.Clamp(~i, 1, path.Length - 1);
            return At(path[i - 1], path[i], (d - lengths[i - 1]) / (lengths[i] - lengths[i - 1]));
        }

        /// <summary>
        /// t runs from chain a (0) to chain b (1), and s from the chains' start (0, top) to their
        /// end (1, bottom). The result is the centre-line point plus the scaled offset towards the
        /// edge point. The scale is (Thickness / midHeight) raised to 16t²(1−t)², which is 1 at
        /// both ends and Thickness / midHeight at t = 0.5; a thickness of 0 means no scaling.
        /// Example: Thickness 5 and midHeight 20 give 0.25 at t = 0.5 and about 0.46 at t = 0.25.
        /// </summary>
        public Point3D Point(double t, double s)
        {
            var middle = At(Sample(a, lengthsA, .5), Sample(b, lengthsB, .5), t);
            var edge = At(Sample(a, lengthsA, s), Sample(b, lengthsB, s), t);
            var p = 16 * t * t * (1 - t) * (1 - t);
            var height = link.Thickness == 0 ? 1 : Math.Exp(p * Math.Log(link.Thickness / midHeight));
            return Add(middle, Sub(edge, middle), height);
        }
        /// <summary>
        /// Side is perpendicular to both direction and the section. The half-width is 0.45 of the
        /// ellipsoid extent along Side times sin(πt), so it is zero at t = 0 and t = 1.
        /// </summary>
        private Section Make(double t, LithologyModelParameters options)
        {
            var top = Point(t, 0);
            var bottom = Point(t, 1);
            var normal = Unit(Cross(direction, Sub(bottom, top)));
            return new(top, bottom, normal, Effective(options, normal) * .45 * Math.Sin(Math.PI * t));
        }
        /// <summary>
        /// Barycentric coordinates of p in the tetrahedron by Cramer's rule. All four are at least
        /// 0 exactly when p is inside, whatever the sign of V.
        /// </summary>
        private double[] Bary(Point3D p, (Point3D O, Point3D X, Point3D Y, Point3D Z, double V) t)
        {
            var d = Sub(p, t.O);
            var x = Dot(d, Cross(t.Y, t.Z)) / t.V;
            var y = Dot(t.X, Cross(d, t.Z)) / t.V;
            var z = Dot(t.X, Cross(t.Y, d)) / t.V;
            return [1 - x - y - z, x, y, z];
        }
        /// <summary>
        /// True when p lies within 1e-8 of a lateral face's plane and, within a small tolerance,
        /// inside that triangle. Degenerate faces are skipped.
        /// </summary>
        private bool OnBoundary(Point3D p)
        {
            foreach (var f in boundary)
            {
                var x = Sub(f.B, f.A);
                var y = Sub(f.C, f.A);
                var d = Sub(p, f.A);
                var n = Cross(x, y);
                var q = Dot(n, n);
                if (q < 1e-24 || Math.Pow(Dot(d, n), 2) > 1e-16 * q) continue;
                var xx = Dot(x, x);
                var xy = Dot(x, y);
                var yy = Dot(y, y);
                var dx = Dot(x, d);
                var dy = Dot(y, d);
                var den = xx * yy - xy * xy;
                if (den <= 0) continue;
                var xs = (yy * dx - xy * dy) / den;
                var ys = (xx * dy - xy * dx) / den;
                if (xs >= -1e-9 && ys >= -1e-9 && xs + ys <= 1.000000001) return true;
            }
            return false;
        }
        /// <summary>
        /// True when segment first–last passes through the band's interior. After a bounding-box
        /// reject, each tetrahedron clips the segment's parameter range [lo, hi] against its four
        /// barycentric half-spaces. A coordinate that stays constant along the segment and is
        /// negative empties the range. A hit needs a clipped part longer than 1e-10 whose midpoint
        /// is not on the lateral boundary, so segments that only touch the band surface or run
        /// along it don't count.
        /// </summary>
        public bool Intersects(Point3D first, Point3D last)
        {
            if (Math.Max(first.X, last.X) < min.X || Math.Min(first.X, last.X) > max.X ||
                Math.Max(first.Y, last.Y) < min.Y || Math.Min(first.Y, last.Y) > max.Y ||
                Math.Max(first.Z, last.Z) < min.Z || Math.Min(first.Z, last.Z) > max.Z) return false;
            foreach (var t in tetra)
            {
                var x0 = Bary(first, t);
                var x1 = Bary(last, t);
                var lo = 0.0;
                var hi = 1.0;
                for (var i = 0; i < 4 && hi >= lo; i++)
                {
                    var delta = x1[i] - x0[i];
                    if (Math.Abs(delta) < 1e-14) { if (x0[i] < -1e-9) hi = -1; continue; }
                    if (delta > 0) lo = Math.Max(lo, (-1e-9 - x0[i]) / delta); else hi = Math.Min(hi, (-1e-9 - x0[i]) / delta);
                }
                if (hi > lo + 1e-10 && hi >= 0 && lo <= 1 && !OnBoundary(At(first, last, (Math.Max(0, lo) + Math.Min(1, hi)) / 2))) return true;
            }
            return false;
        }
        /// <summary>
        /// Inside test with a tolerance of 1e-9 on each barycentric coordinate; points on a lateral
        /// face are excluded.
        /// </summary>
        public bool Contains(Point3D p) => p.X >= min.X && p.X <= max.X && p.Y >= min.Y && p.Y <= max.Y && p.Z >= min.Z && p.Z <= max.Z &&
            tetra.Any(t => Bary(p, t).All(x => x >= -1e-9)) && !OnBoundary(p);
    }
}
