/*
 * Builds a triangle mesh lofted through 2 to 100 contour sections. Each section is read into a
 * planar or straight ring, all rings are turned to one shared normal and sorted along it, and each
 * ring is phase-aligned to the ring before it. They are then resampled at common parameters
 * through per-ring guide maps (or kept as authored in the spatial mode) and joined by triangle
 * bands, with optional flat or curved end caps. The mesh is checked for self-intersection and edge
 * topology, and a closed result gets positive signed volume. GenerateWithCompatibleClosures reruns
 * Generate, omitting each end closure that an error names through the "LoftEnd" data key.
 */
using GarmeRen;

namespace GalvaRo.Lines;

public static class SectionLoft
{
    /// <summary>Validates ordering and returns exactly one reusable profile per input contour.</summary>
    public static LoftProfile[] Inspect(IReadOnlyList<LoftSection> sections, CancellationToken token = default)
    {
        // The profiles come back in the order sorted along the shared normal, not in input order.
        // Each one carries its input position, found with Array.IndexOf in the snapshot taken
        // before sorting. Its points already have the reversal that Prepare applies when a ring's
        // normal opposes the shared one.
        var (original, rings, _) = Prepare(sections, token);
        return rings.Select(r => new LoftProfile(Array.IndexOf(original, r), r.Name, [.. r.Points], r.Center, r.Closed)).ToArray();
    }

    private static (Ring[] Original, Ring[] Ordered, Point3D Normal) Prepare(IReadOnlyList<LoftSection> sections, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        if (sections.Count < 2 || sections.Count > 100) throw new ArgumentException("NeedSections");
        // Read wraps each failure as "message|name", so the caller can tell which section was
        // rejected.
        var rings = sections.Select(s => Read(s, token)).ToArray();
        // Reuse one authored sense when available; only straight sections need an estimate.
        var reference = rings.FirstOrDefault(r => Squared(r.Normal) > 0)?.Normal ?? default;
        // Each planar normal is flipped to agree with the first nonzero one before summing, so
        // normals (0,0,1) and (0,0,-1) both add (0,0,1). Only when every ring is straight, and has
        // a zero normal, is the direction inferred.
        var n = Squared(reference) > 0
            ? Unit(rings.Select(r => Dot(r.Normal, reference) < 0 ? Mul(r.Normal, -1) : r.Normal).Aggregate(Add))
            : InferStraightSectionNormal(rings);
        // Makes the sign canonical: the component of largest magnitude is made positive, so
        // (0.1,-0.9,0) becomes (-0.1,0.9,0). On a tie the earlier of X, Y and Z decides, because
        // the ordering is stable.
        if (new[] { n.X, n.Y, n.Z }.OrderByDescending(Math.Abs).First() < 0) n = Mul(n, -1);
        foreach (var r in rings)
        {
            token.ThrowIfCancellationRequested();
            // A planar ring must be within 20 degrees of the shared normal (|cos| at least about
            // 0.94), whichever way it faces.
            if (Squared(r.Normal) > 0 && Math.Abs(Dot(r.Normal, n)) < Math.Cos(20 * Math.PI / 180)) throw new ArgumentException("ParallelSections");
            // A straight ring has no normal of its own, so every point must lie within 1e-6 of the
            // plane through its center perpendicular to the shared normal.
            if (Squared(r.Normal) == 0 && r.Points.Any(p => Math.Abs(Dot(Sub(p, r.Center), n)) > 1e-6))
                throw new ArgumentException("ParallelSections");
            // Only the point order is reversed; the stored Normal keeps its authored sense. That
            // is why later steps test Dot(ring.Normal, n) again. Straight rings give a dot of 0
            // and are never reversed here.
            if (Dot(r.Normal, n) < 0) r.Points.Reverse();
        }
        // Snapshot of the input order. Guides and SourceIndices refer to sections by this order,
        // while every later step uses the sorted array.
        var original = rings.ToArray();
        // Sorts by signed depth along n, measured from the first input section's center.
        rings = [.. rings.OrderBy(r => Dot(Sub(r.Center, original[0].Center), n))];
        // Consecutive depths must grow by more than 1e-6, so two sections at the same depth are
        // rejected even if they do not touch.
        for (var i = 1; i < rings.Length; i++)
            if (Dot(Sub(rings[i].Center, rings[i - 1].Center), n) <= 1e-6) throw new ArgumentException("OverlappingSections");
        return (original, rings, n);
    }

    public static SectionLoftResult Generate(IReadOnlyList<LoftSection> sections, SectionLoftParameters options, CancellationToken token = default)
    {
        token.ThrowIfCancellationRequested();
        if (sections.Count < 2 || sections.Count > 100) throw new ArgumentException("NeedSections");
        // Parameters are validated before any section is read.
        options.Validate();
        var (original, rings, n) = Prepare(sections, token);
        // Cyclic only when every ring is closed. One open ring makes the whole loft use open
        // parameter ranges, which include both 0 and 1.
        var cyclic = rings.All(r => r.Closed);
        // The helper axis is Z unless n is within about 25 degrees of Z, and then Y, so the cross
        // product stays well away from zero. Because n and u are unit and perpendicular, v is unit
        // as well, and u and v span the section plane.
        var u = Unit(Cross(n, Math.Abs(n.Z) < .9 ? new Point3D(0, 0, 1) : new Point3D(0, 1, 0)));
        var v = Cross(n, u);
        foreach (var r in rings)
        {
            if (!r.Closed)
            {
                var reference = Sub(r.Points[^1], r.Points[0]);
                // An open ring is oriented so that its chord points along +u. If the chord is
                // perpendicular to u, +v decides.
                if (Dot(reference, u) < -1e-8 || (Math.Abs(Dot(reference, u)) <= 1e-8 && Dot(reference, v) < 0)) r.Points.Reverse();
            }
            else
            {
                // Anchor every closed ring at its extreme point along the shared u, then v axis.
                var i = Enumerable.Range(0, r.Points.Count).OrderByDescending(index => Dot(Sub(r.Points[index], r.Center), u)).ThenByDescending(index => Dot(Sub(r.Points[index], r.Center), v)).First();
                // The chosen vertex becomes index 0. This gives every closed ring the same
                // starting direction before the finer twist search below.
                Rotate(r.Points, i);
            }
        }
        // Each ring is aligned to the ring before it, which is already aligned, so the alignment
        // spreads outward from the first sorted ring.
        for (var k = 1; k < rings.Length; k++)
        {
            var a = rings[k - 1]; var r = rings[k];
            var best = double.PositiveInfinity; var start = 0;
            var fa = Fractions(a.Points, a.Closed);
            var fb = Fractions(r.Points, r.Closed);
            // The previous ring gets 32 stations, taken relative to its center so that the offset
            // between centers does not affect the match. When cyclic, the step is 1/32 so a
            // station does not repeat at 0 and 1; otherwise it is 1/31 so the stations cover 0
            // through 1.
            var anchor = Enumerable.Range(0, 32).Select(s => Sub(Sample(a.Points, s / (cyclic ? 32d : 31d), fa), a.Center)).ToArray();
            if (!r.Closed)
            {
                // An open profile's endpoints can be exchanged; choose the sense that
                // keeps its stations closest to the previous profile at the same span.
                double forward = 0, backward = 0;
                for (var fi = 0; fi < anchor.Length; fi++)
                {
                    var f = fi / 31d;
                    forward += Squared(Sub(anchor[fi], Sub(Sample(r.Points, f, fb), r.Center)));
                    backward += Squared(Sub(anchor[fi], Sub(Sample(r.Points, 1 - f, fb), r.Center)));
                }
                if (backward < forward) r.Points.Reverse();
                continue;
            }
            // Only existing vertices are tried as the new start, so the seam always stays on an
            // authored vertex. The cost grows with vertex count times 32 samples.
            for (var i = 0; i < r.Points.Count; i++)
            {
                token.ThrowIfCancellationRequested();
                var score = 0d;
                for (var k2 = 0; k2 < anchor.Length; k2++)
                    score += Squared(Sub(anchor[k2], Sub(Sample(r.Points, (fb[i] + k2 / (cyclic ? 32d : 31d)) % 1, fb), r.Center)));
                if (score < best) { best = score; start = i; }
            }
            Rotate(r.Points, start);
        }
        // This may reverse open rings whose guides conflict in the current direction, so it must
        // run after the alignment above and before fractions are read again.
        var maps = BuildGuideMaps(original, rings, options.Guides, token);
        // Every vertex of every ring is mapped back to a common parameter with Inverse, so each
        // ring's corners become parameter levels shared by all rings. For cyclic rings the
        // duplicate end fraction 1 is skipped; 0, and 1 in the open case, are always added.
        var levels = rings.SelectMany((r, i) => (cyclic ? Fractions(r.Points, r.Closed).SkipLast(1) : Fractions(r.Points, r.Closed)).Select(f => maps[i].Inverse(f)))
            .Concat(cyclic ? new[] { 0d } : new[] { 0d, 1d }).Order().ToList();
        var unique = new List<double>();
        // Merges levels that lie within 1e-10 of the last kept one; 0, 0.5, 0.5+1e-14 and 1 become
        // 0, 0.5 and 1.
        foreach (var value in levels) if (unique.Count == 0 || value - unique[^1] > 1e-10) unique.Add(value);
        // Rough vertex budget, with the product taken in long. For example 500 levels × (10 rings
        // + 2×8 end steps) = 13,000 passes the limit, while 2,500 × 26 = 65,000 fails.
        if ((long)unique.Count * (rings.Length + options.EndSteps * 2) > 60_000)
            throw new ArgumentException("TooComplex");
        var mesh = new LinearGeometryResult();
        var capOwners = new Dictionary<int, int>();
        // The spatial mode applies when there are no guides, every ring is closed and some ring
        // has a point more than 1e-6 off its mean plane. Rings then keep their own vertices and
        // are joined by ConnectSpatialContours instead of being resampled.
        var automatic = options.Guides.Count == 0 & cyclic && rings.Any(r => r.Points.Any(p => Math.Abs(Dot(Sub(p, r.Center), r.Normal)) > 1e-6));
        var loops = rings.Select((r, i) =>
        {
            var f = Fractions(r.Points, r.Closed);
            // In the resampled mode every loop has exactly one point per level, so index i matches
            // across all rings. That is the precondition for the quad bands in Connect.
            return automatic ? r.Points.ToList() : unique.Select(t => Sample(r.Points, maps[i].Value(t), f)).ToList();
        }).ToList();
        // In a non-cyclic loft a closed ring's sample at level 1 repeats its first point. That
        // duplicate is dropped before the crossing check.
        for (var i = 0; i < loops.Count; i++) ValidatePolygon(rings[i].Closed && !cyclic ? loops[i].SkipLast(1).ToList() : loops[i], n, token, rings[i].Closed);
        var count = unique.Count;
        var loopIds = loops.Select((loop, i) => EmitLoop(loop, rings[i].Closed)).ToArray();

        int[] EmitLoop(List<Point3D> loop, bool closedLoop)
        {
            var ids = new int[loop.Count];
            for (var i = 0; i < loop.Count; i++)
            {
                // That repeated closing sample reuses the id of the first vertex, so the band
                // closes on itself and no coincident vertex is added.
                if (!cyclic & closedLoop && i == loop.Count - 1) ids[i] = ids[0];
                else { ids[i] = mesh.Vertices.Count; mesh.Vertices.Add(loop[i]); }
            }
            return ids;
        }
        void Tri(int a, int b, int c) => mesh.Triangles.Add(new Triangle { V0 = a, V1 = b, V2 = c, GroupIndex = -1 });
        void Connect(int[] a, int[] b)
        {
            if (automatic) { ConnectSpatialContours(mesh, a, b, n, token); return; }
            // One quad per level interval, split into two triangles. A cyclic loft wraps the last
            // level back to the first, and an open one stops one short. Which side faces outward
            // depends on the order of a and b, which callers swap for the first end.
            for (var i = 0; i < (cyclic ? count : count - 1); i++)
            {
                var next = (i + 1) % count;
                Tri(a[i], a[next], b[next]);
                Tri(a[i], b[next], b[i]);
            }
        }
        void EmitCap(int[] ids, List<Point3D> loop, Ring ring, LoftEnd end, int sign)
        {
            // An omitted end adds nothing, so its loop stays a boundary and the mesh is reported
            // open.
            if (end.Omit) return;
            var outline = ring.Closed && !cyclic ? loop.SkipLast(1).ToList() : loop;
            // Spatial rings are not planar, so the shared normal stands in for the cap plane. The
            // ring normal is flipped to agree with n because Prepare reversed the points but not
            // Normal.
            var normal = automatic ? n : ring.Normal;
            if (Dot(normal, n) < 0) normal = Mul(normal, -1);
            if (!end.Curved)
            {
                // A straight ring has a zero normal, so its flat cap is silently skipped rather
                // than failing.
                if (Squared(normal) == 0) return;
                ValidatePolygon(outline, normal, token);
                foreach (var (a, b, c) in Triangulate(outline, normal, token))
                {
                    // The first end gets reversed winding so that its cap faces the opposite way
                    // from the last end's cap.
                    if (sign < 0) Tri(ids[c], ids[b], ids[a]);
                    else Tri(ids[a], ids[b], ids[c]);
                }
                return;
            }
            var center = ring.Center;
            // A curved end requires the center to lie on the inner side of every outline edge,
            // within 1e-8, as seen along the normal; otherwise it fails with "CurvedConcave".
            if (Squared(normal) > 0)
                for (var k = 0; k < outline.Count; k++)
                    if (Dot(Cross(Sub(outline[(k + 1) % outline.Count], outline[k]), Sub(center, outline[k])), normal) < -1e-8)
                        throw new ArgumentException("CurvedConcave");
            // The first end (sign -1) bulges against n and the last along n, so both extend away
            // from the loft body.
            var direction = Squared(ring.Normal) > 0 ? Mul(ring.Normal, Dot(ring.Normal, n) < 0 ? -sign : sign) : Mul(n, sign);
            var previous = ids;
            // Adds EndSteps−1 intermediate loops along a quarter turn. With EndSteps 4 at step 2,
            // angle 45° and roundness 1 give scale ≈0.707 and extension ≈0.707×Length. Roundness 0
            // keeps scale 1, which gives a straight extrusion ending in a fan.
            for (var step = 1; step < options.EndSteps; step++)
            {
                token.ThrowIfCancellationRequested();
                var angle = Math.PI / 2 * step / options.EndSteps;
                var scale = Math.Pow(Math.Cos(angle), end.Roundness);
                var extension = end.Length * Math.Sin(angle);
                var next = EmitLoop(loop.Select(p => Add(Add(center, Mul(Sub(p, center), scale)), Mul(direction, extension))).ToList(), ring.Closed);
                // Swapping the arguments for the first end keeps band winding consistent with the
                // reversed flat-cap winding.
                if (sign < 0) Connect(next, previous);
                else Connect(previous, next);
                previous = next;
            }
            // A single tip vertex at the full length closes the curved end with a fan over the
            // last loop; a non-cyclic loft leaves out the wrap-around triangle.
            var tip = mesh.Vertices.Count;
            mesh.Vertices.Add(Add(center, Mul(direction, end.Length)));
            var size = previous.Length;
            for (var q = 0; q < (cyclic ? size : size - 1); q++)
            {
                if (sign < 0) Tri(previous[(q + 1) % size], previous[q], tip);
                else Tri(previous[q], previous[(q + 1) % size], tip);
            }
        }
        void Cap(int end)
        {
            // Records where this cap's triangles begin so that they can be tagged as belonging to
            // this end afterward.
            var i = end == 0 ? 0 : rings.Length - 1; var first = mesh.Triangles.Count;
            try { EmitCap(loopIds[i], loops[i], rings[i], end == 0 ? options.First : options.Last, end == 0 ? -1 : 1); }
            catch (ArgumentException error) { error.Data["LoftEnd"] = end; throw; }
            // Maps each cap triangle index to its end, so a later self-intersection can be traced
            // back to a cap.
            for (var t = first; t < mesh.Triangles.Count; t++) capOwners.Add(t, end);
        }

        try
        {
            // In the spatial mode, flat caps are emitted before the bands so that the band search
            // tests its candidate triangles against them. Curved caps always come after the bands.
            if (automatic) { if (!options.First.Curved) Cap(0); if (!options.Last.Curved) Cap(1); }
            for (var k = 1; k < loops.Count; k++) Connect(loopIds[k - 1], loopIds[k]);
            if (!automatic || options.First.Curved) Cap(0);
            if (!automatic || options.Last.Curved) Cap(1);
            ValidateMesh(mesh, token);
        }
        catch (ArgumentException error) when (error.Message == "SelfIntersection")
        {
            // The first reported face that belongs to a cap names the end. If no cap face is
            // involved, the error goes on without "LoftEnd" and is not treated as a closure
            // failure.
            foreach (var key in new[] { "FaceA", "FaceB", "ExistingFaceA", "ExistingFaceB" })
                if (error.Data[key] is int face && capOwners.TryGetValue(face, out var end))
                {
                    error.Data["LoftEnd"] = end;
                    break;
                }
            throw;
        }
        // This throws on non-manifold edges or inconsistent winding and otherwise returns the
        // number of edges used once. The mesh counts as closed only when that number is zero.
        var boundary = ValidateTopology(mesh);
        var closed = boundary == 0;
        // The volume integral is translation-invariant; a negative value marks an
        // inverted closed solid, whose faces are then flipped.
        var fallback = mesh.Vertices[0]; double volume = 0, area = 0;
        foreach (var f in mesh.Triangles)
        {
            var a = mesh.Vertices[f.V0]; var b = mesh.Vertices[f.V1]; var c = mesh.Vertices[f.V2];
            // Each triangle's area is half the length of its edge cross product.
            area += Math.Sqrt(Squared(Cross(Sub(b, a), Sub(c, a)))) / 2;
            // Signed volume of the tetrahedron from the first vertex to the face. For a closed
            // mesh, the sum is the enclosed volume with a sign set by winding.
            volume += Dot(Sub(a, fallback), Cross(Sub(b, fallback), Sub(c, fallback))) / 6;
        }
        // Swapping V1 and V2 on every face reverses all windings at once, making the signed volume
        // positive.
        if (closed && volume < 0)
            for (var i = 0; i < mesh.Triangles.Count; i++) { var f = mesh.Triangles[i]; (f.V1, f.V2) = (f.V2, f.V1); mesh.Triangles[i] = f; }
        if(closed)
        {
            new ClosedMeshVolume(mesh.Vertices, mesh.Triangles.Select(f => (f.V0, f.V1, f.V2)), true, false, token);
        }
        // Names, centers and SourceIndices follow the sorted order. Volume is NaN when the mesh
        // has boundary edges.
        return new SectionLoftResult(mesh, rings.Select(r => r.Name).ToArray(), rings.Select(r => r.Center).ToArray(), closed ? Math.Abs(volume) : double.NaN) { SourceIndices = rings.Select(r => Array.IndexOf(original, r)).ToArray(), IsClosed = closed, Area = area, BoundaryEdges = boundary };
    }

    /// <summary>
    /// Joins two spatial contours whose vertex counts may differ. Heights are measured along the
    /// normal from the first vertex of a.
    /// </summary>
    private static void ConnectSpatialContours(LinearGeometryResult mesh, int[] a, int[] b, Point3D normal, CancellationToken token)
    {
        var origin = mesh.Vertices[a[0]];
        double Height(int index) => Dot(Sub(mesh.Vertices[index], origin), normal);
        var top = a.Max(Height);
        var bottom = b.Min(Height);
        // A positive spacing means all of b lies above all of a; only then are the contours pushed
        // apart by flattening bands.
        var spacing = bottom - top;
        if (spacing > 1e-6)
        {
            // Each source vertex gets a copy shifted along the normal onto the plane at the given
            // depth, and a quad band joins the copy to the source. The first flag picks the
            // winding so both bands face the same way as the main strip.
            int[] StartCap(int[] source, double depth, bool first)
            {
                // Copy the contour to the given depth and join the copy with a band.
                var copy = source.Select(index =>
                {
                    // Shift by the signed height (not a straight translation along the
                    // normal): on a sheared/angled section a straight translation changes
                    // the plane depth by less than the shift, collapsing the laddering.
                    var point = Add(mesh.Vertices[index], Mul(normal, depth - Height(index)));
                    var vertex = mesh.Vertices.Count; mesh.Vertices.Add(point); return vertex;
                }).ToArray();
                for (var i = 0; i < source.Length; i++)
                {
                    var next = (i + 1) % source.Length;
                    var v0 = first ? source[i] : copy[i]; var v1 = first ? source[next] : copy[next];
                    var v2 = first ? copy[next] : source[next]; var v3 = first ? copy[i] : source[i];
                    mesh.Triangles.Add(new Triangle { V0 = v0, V1 = v1, V2 = v2, GroupIndex = -1 });
                    mesh.Triangles.Add(new Triangle { V0 = v0, V1 = v2, V2 = v3, GroupIndex = -1 });
                }
                return copy;
            }
            // With top 0 and bottom 10, a's copy lies flat at height 1 and b's at height 9. The
            // strip search below then joins two planar copies instead of the raw contours.
            a = StartCap(a, top + spacing * .1, true);
            b = StartCap(b, bottom - spacing * .1, false);
        }
        // Reject a mesh that already intersects itself before connecting.
        var globalHits = FindIntersections(mesh.Vertices, mesh.Triangles, token, 1);
        if (globalHits.Count > 0)
        {
            var (faceA, faceB) = globalHits[0];
            var error = new ArgumentException("SelfIntersection");
            // These keys differ from ValidateMesh's FaceA and FaceB; Generate checks both sets
            // when it traces a failure to a cap.
            error.Data["ExistingFaceA"] = faceA; error.Data["ExistingFaceB"] = faceB;
            error.Data["TriangleA"] = new[] { mesh.Vertices[mesh.Triangles[faceA].V0], mesh.Vertices[mesh.Triangles[faceA].V1], mesh.Vertices[mesh.Triangles[faceA].V2] };
            error.Data["TriangleB"] = new[] { mesh.Vertices[mesh.Triangles[faceB].V0], mesh.Vertices[mesh.Triangles[faceB].V1], mesh.Vertices[mesh.Triangles[faceB].V2] };
            throw error;
        }
        // Each cyclic rotation of b is tried as the starting match for a[0], and the first one
        // that gives a strip without intersections is kept.
        for (var first = 0; first < b.Length; first++)
        {
            var reference = b.Skip(first).Concat(b.Take(first)).ToArray();
            if (TryConnectSpatialContours(mesh, a, reference, token)) return;
        }
        throw new ArgumentException("SelfIntersection");
    }

    /// <summary>Connects two contours by the cheapest monotone path over non-degenerate
    /// triangles. When a path intersects the mesh, its crossing edges are banned and
    /// the path is searched again.</summary>
    private static bool TryConnectSpatialContours(LinearGeometryResult mesh, int[] a, int[] b, CancellationToken token)
    {
        // The search is dynamic programming over an (m+1)×(k+1) grid, where x counts steps along a
        // and y along b. Indices are taken modulo the lengths, so the path from (0,0) to (m,k)
        // ends back at the first pair and closes the strip.
        var m = a.Length; var k = b.Length;
        var existing = mesh.Triangles.Count;
        // Each queued candidate holds a set of banned steps and the strip path found with those
        // bans. Steps are keyed by (x, y, came along a).
        var queue = new PriorityQueue<(HashSet<(int, int, bool)> Banned, List<(Triangle Triangle, (int, int, bool) State)> Edges), double>();
        var seen = new HashSet<string>();
        // Rejects near-degenerate triangles, those whose squared doubled area is below 1e-24.
        bool Clear(int v0, int v1, int v2) =>
            Squared(Cross(Sub(mesh.Vertices[v1], mesh.Vertices[v0]), Sub(mesh.Vertices[v2], mesh.Vertices[v0]))) >= 1e-24;
        void Push(HashSet<(int, int, bool)> banned)
        {
            // A ban set is turned into a sorted string key so the same set is never searched
            // twice.
            var key = string.Join(";", banned.OrderBy(s => s.Item1).ThenBy(s => s.Item2).ThenBy(s => s.Item3));
            if (!seen.Add(key)) return;
            var score = new double[m + 1, k + 1];
            var fromA = new bool[m + 1, k + 1];
            for (var x = 0; x <= m; x++) for (var y = 0; y <= k; y++) score[x, y] = double.PositiveInfinity;
            score[0, 0] = 0;
            for (var x = 0; x <= m; x++)
            {
                token.ThrowIfCancellationRequested();
                for (var y = 0; y <= k; y++)
                {
                    // The cost of reaching (x,y) is the squared distance of the vertex pair there,
                    // so the path prefers short rungs.
                    var cost = Squared(Sub(mesh.Vertices[a[x % m]], mesh.Vertices[b[y % k]]));
                    // A step along a adds the triangle (a[x-1], a[x], b[y]) and is allowed only if
                    // that step is not banned and the triangle is not degenerate.
                    if (x > 0 && !banned.Contains((x, y, true)) && score[x - 1, y] + cost < score[x, y] && Clear(a[(x - 1) % m], a[x % m], b[y % k]))
                    {
                        score[x, y] = score[x - 1, y] + cost;
                        fromA[x, y] = true;
                    }
                    // A step along b adds the triangle (a[x], b[y], b[y-1]) under the same
                    // conditions.
                    if (y > 0 && !banned.Contains((x, y, false)) && score[x, y - 1] + cost < score[x, y] && Clear(a[x % m], b[y % k], b[(y - 1) % k]))
                    {
                        score[x, y] = score[x, y - 1] + cost;
                        fromA[x, y] = false;
                    }
                }
            }
            // If the bans and degeneracy rules leave no path to the end, nothing is queued for
            // this ban set.
            if (!double.IsFinite(score[m, k])) return;
            var edges = new List<(Triangle Triangle, (int, int, bool) State)>();
            // Walks back from (m,k) to (0,0) along the recorded choices, building one triangle per
            // step together with the step's key.
            for (int x = m, y = k; x > 0 || y > 0;)
            {
                var alongA = fromA[x, y];
                edges.Add((alongA
                    ? new Triangle { V0 = a[(x - 1) % m], V1 = a[x % m], V2 = b[y % k], GroupIndex = -1 }
                    : new Triangle { V0 = a[x % m], V1 = b[y % k], V2 = b[(y - 1) % k], GroupIndex = -1 }, (x, y, alongA)));
                if (alongA) x--; else y--;
            }
            edges.Reverse();
            // Dividing by the number of bans plus one gives candidates with more bans a lower
            // priority value, so they are tried sooner than their raw cost alone would place them.
            queue.Enqueue((banned, edges), score[m, k] / (1 + banned.Count));
        }
        Push(new HashSet<(int, int, bool)>());
        // At most 64 candidates are tested against the whole mesh; if all fail, the caller tries
        // the next rotation of b.
        for (var attempt = 0; attempt < 64 && queue.Count > 0; attempt++)
        {
            token.ThrowIfCancellationRequested();
            var candidate = queue.Dequeue();
            var triangles = mesh.Triangles.Concat(candidate.Edges.Select(e => e.Triangle)).ToArray();
            var hits = FindIntersections(mesh.Vertices, triangles, token, 1);
            if (hits.Count == 0)
            {
                mesh.Triangles.AddRange(candidate.Edges.Select(e => e.Triangle));
                return true;
            }
            var (faceA, faceB) = hits[0];
            // Only hit faces from the candidate strip, those at index existing or above, can be
            // banned. Face minus existing gives the position in Edges because the candidate
            // triangles were appended in path order.
            foreach (var face in new[] { faceA, faceB }.Where(index => index >= existing))
                Push(new HashSet<(int, int, bool)>(candidate.Banned) { candidate.Edges[face - existing].State });
        }
        return false;
    }

    /// <summary>
    /// Generate, with an end closure that cannot be built left open instead of failing the loft: the closure of
    /// an open end profile ("OpenProfile") and a cap that Generate rejects for its end (the error's message as
    /// the reason). The omissions are listed in OmittedClosures; the options passed in are not changed.
    /// </summary>
    public static SectionLoftResult GenerateWithCompatibleClosures(IReadOnlyList<LoftSection> sections, SectionLoftParameters options, CancellationToken token = default)
    {
        // Inspect shows which end profiles are open without building any mesh.
        var profiles = Inspect(sections, token);
        // The ends are cloned so setting Omit does not change the caller's options; the guide list
        // itself is shared.
        var work = new SectionLoftParameters { First = Clone(options.First), Last = Clone(options.Last), EndSteps = options.EndSteps, Guides = options.Guides };
        var notes = new List<LoftClosureOmission>();
        for (var end = 0; end < 2; end++)
            if (!(end == 0 ? work.First : work.Last).Omit && !(end == 0 ? profiles[0] : profiles[^1]).Closed)
                Closure(end, "OpenProfile", work, notes, profiles);
        // Each caught failure omits an end that was not yet omitted, so there are at most three
        // Generate calls. Any other error, or one naming an end already omitted, propagates.
        while (true)
        {
            try
            {
                return Generate(sections, work, token) with { OmittedClosures = notes.ToArray() };
            }
            catch (ArgumentException error) when (error.Data["LoftEnd"] is int end && !(end == 0 ? work.First : work.Last).Omit)
            {
                Closure(end, error.Message, work, notes, profiles);
            }
        }
    }

    internal static LoftEnd Clone(LoftEnd end) => new() { Omit = end.Omit, Curved = end.Curved, Length = end.Length, Roundness = end.Roundness };

    /// <summary>
    /// Marks the end as omitted on the working copy and records a note with whether it is the first
    /// end, the end profile's name and the reason.
    /// </summary>
    private static void Closure(int end, string reason, SectionLoftParameters options, List<LoftClosureOmission> notes, LoftProfile[] profiles)
    {
        (end == 0 ? options.First : options.Last).Omit = true;
        notes.Add(new(end == 0, end == 0 ? profiles[0].Name : profiles[^1].Name, reason));
    }

    /// <summary>
    /// Points is a mutable list that Prepare, Generate and BuildGuideMaps reverse or rotate in
    /// place. Normal is zero for straight contours.
    /// </summary>
    private sealed record Ring(string Name, List<Point3D> Points, Point3D Center, Point3D Normal, bool Closed);

    /// <summary>
    /// Builds, for each sorted ring, a piecewise-linear map from the common parameter in [0,1] to
    /// that ring's arc-length fraction. The first ring's map is the identity.
    /// </summary>
    private static GuideMap[] BuildGuideMaps(Ring[] original, Ring[] rings, IReadOnlyList<LoftGuide> guides, CancellationToken token)
    {
        // Guides are endpoint associations, not interpolation weights. Each pair
        // maps parameter-for-parameter between two adjacent ordered contours.
        var pairs = new Dictionary<int, List<(Point3D First, Point3D Second)>>();
        foreach (var guide in guides)
        {
            token.ThrowIfCancellationRequested();
            if (guide is null || guide.FirstSection < 0 || guide.SecondSection < 0
                || guide.FirstSection >= original.Length || guide.SecondSection >= original.Length)
                throw new ArgumentException("InvalidGuides");
            // Guide section indices refer to input order and are translated to positions in the
            // sorted order.
            var first = Array.IndexOf(rings, original[guide.FirstSection]);
            var second = Array.IndexOf(rings, original[guide.SecondSection]);
            var firstVertex = guide.FirstVertex;
            var secondVertex = guide.SecondVertex;
            // The pair is stored with the lower sorted ring first, and its vertices are swapped to
            // match.
            if (first > second) { (first, second, firstVertex, secondVertex) = (second, first, secondVertex, firstVertex); }
            if (second != first + 1) throw new ArgumentException("GuideAdjacent");
            // Pairs are keyed by the later ring of the two.
            if (!pairs.TryGetValue(second, out var values)) pairs.Add(second, values = []);
            values.Add((firstVertex, secondVertex));
        }

        var maps = new GuideMap[rings.Length];
        maps[0] = new GuideMap(rings[0].Closed, [(0, 0), (1, 1)]);
        for (var index = 1; index < rings.Length; index++)
        {
            token.ThrowIfCancellationRequested();
            if (!pairs.TryGetValue(index, out var pair))
            {
                // An unguided profile reuses the previous correspondence; an open
                // profile shifts it so that its first knot starts at fraction 0.
                var shift = rings[index].Closed ? 0d : maps[index - 1].Knots[0].Fraction;
                maps[index] = new GuideMap(rings[index].Closed, [.. maps[index - 1].Knots.Select(k => (k.Parameter, k.Fraction - shift))]);
                continue;
            }
            // Open contours are directionless: on a conflict the open profile is
            // retried reversed, while a closed profile still fails.
            GuideMap Build()
            {
                double Fraction(Ring ring, Point3D p)
                {
                    // A guide vertex must match a ring point within 1e-6; it is not projected onto
                    // edges.
                    var i = ring.Points.FindIndex(point => Squared(Sub(point, p)) <= 1e-12);
                    if (i < 0) throw new ArgumentException("GuideVertex");
                    return Fractions(ring.Points, ring.Closed)[i];
                }
                var raw = new List<(double Parameter, double Fraction)>();
                foreach (var endpoints in pair)
                {
                    // The guide point on the previous ring is mapped back to the common parameter,
                    // so the knot pairs that parameter with the guide's fraction on this ring.
                    var parameter = maps[index - 1].Inverse(Fraction(rings[index - 1], endpoints.First));
                    var target = Fraction(rings[index], endpoints.Second);
                    // An exact duplicate is ignored. Another knot with the same parameter or the
                    // same fraction but a different partner is a conflict.
                    if (!raw.Any(k => Math.Abs(k.Parameter - parameter) < 1e-9 && Math.Abs(k.Fraction - target) < 1e-9))
                    {
                        if (raw.Any(k => Math.Abs(k.Parameter - parameter) < 1e-9 || Math.Abs(k.Fraction - target) < 1e-9))
                            throw new ArgumentException("GuideConflict");
                        raw.Add((parameter, target));
                    }
                }
                raw.Sort((a, b) => a.Parameter.CompareTo(b.Parameter));
                if (rings[index].Closed)
                {
                    // Cyclic target fractions are representative values; unwrap them in
                    // knot order. Guides that span a full turn or more are conflicting.
                    for (var i = 1; i < raw.Count; i++)
                        while (raw[i].Fraction <= raw[i - 1].Fraction + 1e-10) raw[i] = (raw[i].Parameter, raw[i].Fraction + 1);
                    // After unwrapping, each knot's fraction is raised by whole turns until it
                    // exceeds the one before it.
                    if (raw[^1].Fraction - raw[0].Fraction >= 1 - 1e-9) throw new ArgumentException("GuideConflict");
                    var leading = raw[0]; var trailing = raw[^1];
                    // Interpolates linearly across the wrap from the last knot to the first knot
                    // shifted by one turn to find the fraction at parameter 0. With knots (0.25,
                    // 0.3) and (0.75, 0.9): −0.1 + 0.25/0.5 × 0.4 = 0.1, giving the knots (0, 0.1)
                    // … (1, 1.1) with equal slopes at both ends.
                    var phaseNine = trailing.Fraction - 1 + (1 - trailing.Parameter) / (leading.Parameter + 1 - trailing.Parameter) * (leading.Fraction - trailing.Fraction + 1);
                    return new GuideMap(true,
                        [(0, phaseNine), .. raw.Where(k => k.Parameter > 1e-10 && k.Parameter < 1 - 1e-10), (1, phaseNine + 1)]);
                }
                // On an open ring, a knot at parameter 0 must sit at fraction 0 and a knot at
                // parameter 1 at fraction 1, since the endpoints are fixed.
                if (raw.Any(k => k.Parameter < 1e-9 && Math.Abs(k.Fraction) > 1e-9 || k.Parameter > 1 - 1e-9 && Math.Abs(k.Fraction - 1) > 1e-9))
                    throw new ArgumentException("GuideConflict");
                var open = new List<(double Parameter, double Fraction)> { (0, 0) };
                open.AddRange(raw.Where(k => k.Parameter > 1e-9 && k.Parameter < 1 - 1e-9));
                open.Add((1, 1));
                // Fractions must strictly increase with parameter, or the map would fold back.
                for (var i = 1; i < open.Count; i++) if (open[i].Fraction - open[i - 1].Fraction <= 1e-9) throw new ArgumentException("GuideConflict");
                return new GuideMap(false, [.. open]);
            }
            try { maps[index] = Build(); }
            catch (ArgumentException error) when (error.Message == "GuideConflict" && !rings[index].Closed)
            {
                // Only open profiles have endpoints that can be exchanged. Closed
                // contour fractions are cyclic and retain their existing direction.
                rings[index].Points.Reverse();
                // If the reversed build also fails, the reversal is undone before the error is
                // rethrown, so the ring keeps its incoming direction.
                try { maps[index] = Build(); }
                catch { rings[index].Points.Reverse(); throw; }
            }
        }
        return maps;
    }

    private static Ring Read(LoftSection source, CancellationToken token)
    {
        try
        {
            // A section must have 1 to 1000 segments, and the split must yield exactly one run.
            if (source.Segments.Count is < 1 or > 1000) throw new ArgumentException("InvalidContour");
            var runs = LineEditingAlgorithms.SplitContinuous(source.Segments, 1e-6);
            if (runs.Count != 1) throw new ArgumentException("InvalidContour");
            var a = runs[0];
            // The contour is closed when its last end meets its first start within 1e-6.
            var closed = Squared(Sub(a[0].StartPoint, a[^1].EndPoint)) <= 1e-12;
            // The points are each segment's start, plus the final end for an open contour, so a
            // closed contour has no repeated point.
            var points = a.Select(s => s.StartPoint).ToList();
            if (!closed) points.Add(a[^1].EndPoint);
            var anchor = points[0];
            var longest = points.Select(p => Sub(p, anchor)).OrderByDescending(Squared).First();
            var crossVector = points.Select(p => Cross(Sub(p, anchor), longest)).OrderByDescending(Squared).First();
            var length = Math.Sqrt(Squared(longest));
            // Straightness test: the largest cross product against the longest chord must stay
            // within length×max(1e-6, length×1e-8). A 10-unit chord allows 1e-5; a 1000-unit chord
            // allows 0.01.
            var straight = Math.Sqrt(Squared(crossVector)) <= length * Math.Max(1e-6, length * 1e-8);
            var normal = straight ? default : PolygonNormal(points);
            // A closed contour needs a nonzero normal, so a closed straight one is invalid.
            if (closed && Squared(normal) == 0) throw new ArgumentException("InvalidContour");
            // An open curved contour whose fan sum cancels falls back to the direction of its
            // largest cross vector.
            if (!straight && Squared(normal) == 0) normal = Unit(crossVector);
            // The center is the mean of the points, summed relative to the anchor.
            var center = Add(anchor, Mul(points.Select(p => Sub(p, anchor)).Aggregate(Add), 1.0 / points.Count));
            if (!straight)
            {
                var mean = MeanPlaneNormal(points, center);
                // The least-squares plane normal replaces the fan normal but keeps its sign, so
                // the winding sense survives.
                normal = Dot(mean, normal) < 0 ? Mul(mean, -1) : mean;
            }
            ValidatePolygon(points, normal, token, closed);
            return new Ring(source.Name, points, center, normal, closed);
        }
        catch (ArgumentException error)
        {
            throw new ArgumentException(error.Message + "|" + source.Name, error);
        }
    }

    /// <summary>
    /// Returns cumulative arc length divided by the total, starting at 0 and ending at 1. A closed
    /// ring gets one extra entry for its closing edge, so it has one more entry than points. The
    /// total must be nonzero.
    /// </summary>
    private static double[] Fractions(List<Point3D> points, bool closed = true)
    {
        var result = new double[points.Count + (closed ? 1 : 0)];
        for (var i = 0; i < result.Length - 1; i++)
            result[i + 1] = result[i] + Math.Sqrt(Squared(Sub(points[(i + 1) % points.Count], points[i])));
        var total = result[^1];
        for (var i = 1; i < result.Length; i++) result[i] /= total;
        return result;
    }

    private static Point3D Sample(List<Point3D> points, double fraction, double[] f)
    {
        // An exact hit returns that point. The index is taken modulo the count because fraction 1
        // on a closed ring maps back to point 0.
        var i = Array.BinarySearch(f, fraction);
        if (i >= 0) return points[i % points.Count];
        i = Math.Clamp(~i - 1, 0, points.Count - 1);
        // Between entries the point is interpolated linearly. With f = [0, 0.25, 0.5, 1] and
        // fraction 0.75, i = 2 and t = 0.5, the midpoint of points 2 and 3 (wrapping to point 0
        // when 3 is past the end).
        var t = (fraction - f[i]) / (f[i + 1] - f[i]);
        // Values of t within 1e-9 of either end snap to the existing vertex, so resampling does
        // not create near-duplicate vertices.
        if (t < 1e-9) return points[i];
        if (t > .999999999) return points[(i + 1) % points.Count];
        return Add(points[i], Mul(Sub(points[(i + 1) % points.Count], points[i]), t));
    }

    private static void Rotate(List<Point3D> points, int start)
    {
        // Moves the point at start to index 0 while keeping the cyclic order.
        var rotated = points.Skip(start).Concat(points.Take(start)).ToArray();
        points.Clear(); points.AddRange(rotated);
    }

    private static Point3D PolygonNormal(List<Point3D> points)
    {
        var n = default(Point3D);
        for (var i = 0; i < points.Count; i++)
            n = Add(n, Cross(Sub(points[i], points[0]), Sub(points[(i + 1) % points.Count], points[0])));
        return Squared(n) > 1e-20 ? Unit(n) : default;
    }

    /// <summary>
    /// The unit eigenvector of the point covariance with the smallest eigenvalue is the direction
    /// of least spread, which is the best-fit plane normal.
    /// </summary>
    private static Point3D MeanPlaneNormal(List<Point3D> points, Point3D center)
    {
        var a = new double[3, 3]; var v = new double[3, 3];
        // Scaling by the largest distance from the center keeps the covariance entries at most 1,
        // so the fixed 1e-15 threshold is independent of units.
        var scale = points.Max(p => Math.Sqrt(Squared(Sub(p, center))));
        for (var i = 0; i < 3; i++) v[i, i] = 1;
        foreach (var point in points)
        {
            var p = Mul(Sub(point, center), 1 / scale);
            var value = new double[] { p.X, p.Y, p.Z };
            for (var i = 0; i < 3; i++) for (var k = 0; k < 3; k++) a[i, k] += value[i] * value[k] / points.Count;
        }
        for (var sweep = 0; sweep < 32; sweep++)
        {
            var p = 0;
            var q = 1;
            // Pick the largest of the three fixed off-diagonal terms.
            foreach (var candidate in new[] { (0, 2), (1, 2) })
                if (Math.Abs(a[candidate.Item1, candidate.Item2]) > Math.Abs(a[p, q]))
                    (p, q) = candidate;
            if (Math.Abs(a[p, q]) < 1e-15) break;
            // Jacobi rotation angle that zeroes a[p,q]; v accumulates the rotations, so its
            // columns become the eigenvectors.
            var phi = .5 * Math.Atan2(2 * a[p, q], a[q, q] - a[p, p]);
            var c = Math.Cos(phi); var s = Math.Sin(phi);
            var app = a[p, p]; var aqq = a[q, q]; var apq = a[p, q];
            a[p, p] = c * c * app - 2 * s * c * apq + s * s * aqq; a[q, q] = s * s * app + 2 * s * c * apq + c * c * aqq;
            a[q, p] = a[p, q] = 0;
            for (var i = 0; i < 3; i++) if (i != p && i != q)
                {
                    var aip = a[i, p]; var aiq = a[i, q]; a[p, i] = a[i, p] = c * aip - s * aiq; a[q, i] = a[i, q] = s * aip + c * aiq;
                }
            for (var i = 0; i < 3; i++) { var vip = v[i, p]; var viq = v[i, q]; v[i, p] = c * vip - s * viq; v[i, q] = s * vip + c * viq; }
        }
        // The smallest remaining diagonal entry picks the least-spread eigenvector.
        var index = Enumerable.Range(0, 3).MinBy(i => a[i, i]);
        return Unit(new Point3D(v[0, index], v[1, index], v[2, index]));
    }

    private static Point3D InferStraightSectionNormal(Ring[] rings)
    {
        // The first profile's chord is an in-plane direction; the depth direction is
        // the largest offset between section centers with that chord removed.
        var start = rings[0].Points;
        var u = Unit(Sub(start[^1], rings[0].Points[0]));
        // For example, with the chord along x and the widest center offset (3,0,5), removing the
        // chord component leaves (0,0,5), so the normal is +z.
        var longest = (from a in rings from b in rings select Sub(b.Center, a.Center)).OrderByDescending(Squared).First();
        var normal = Sub(longest, Mul(u, Dot(longest, u)));
        if (Squared(normal) <= 1e-12) throw new ArgumentException("ParallelSections");
        return Unit(normal);
    }

    /// <summary>
    /// Counts the uses of each undirected edge and sums its direction, +1 for low to high and −1
    /// for high to low.
    /// </summary>
    private static int ValidateTopology(LinearGeometryResult mesh)
    {
        var edges = new Dictionary<(int, int), (int Uses, int Direction)>();
        foreach (var f in mesh.Triangles)
            foreach (var e in new[] { (f.V0, f.V1), (f.V1, f.V2), (f.V2, f.V0) })
            {
                var (a, b) = e;
                if (a == b) throw new ArgumentException("CapFailed");
                var key = (Math.Min(a, b), Math.Max(a, b));
                var use = edges.GetValueOrDefault(key);
                edges[key] = (use.Uses + 1, use.Direction + (a < b ? 1 : -1));
            }
        // More than two uses is non-manifold; two uses in the same direction means neighboring
        // faces are wound inconsistently.
        if (edges.Values.Any(e => e.Uses > 2 || e.Uses == 2 && e.Direction != 0)) throw new ArgumentException("InvalidClosedMesh");
        // The return value is the number of edges used once, that is, open boundary edges.
        return edges.Values.Count(e => e.Uses == 1);
    }

    private static void ValidatePolygon(List<Point3D> p, Point3D n, CancellationToken token, bool closed = true)
    {
        // An open profile's first and last points are endpoints, not one repeated
        // vertex. The synthetic closing edge would otherwise be a spurious crossing
        // between the end and seam-adjacent edges; closed profiles remain cyclic.
        var edgeCount = closed ? p.Count : p.Count - 1;
        for (var i = 0; i < edgeCount; i++)
        {
            token.ThrowIfCancellationRequested();
            // Edges shorter than 1e-8 are rejected.
            if (Squared(Sub(p[i], p[(i + 1) % p.Count])) < 1e-16) throw new ArgumentException("InvalidContour");
            for (var j = i + 1; j < edgeCount; j++)
            {
                // Edges next to each other in the loop share a vertex and are skipped, including
                // the closing pair of a closed loop.
                if (j == i + 1 || (closed && i == 0 && j == p.Count - 1)) continue;
                if (SegmentsCross(p[i], p[(i + 1) % p.Count], p[j], p[(j + 1) % p.Count], n)) throw new ArgumentException("InvalidContour");
            }
        }
    }

    private static bool SegmentsCross(Point3D a, Point3D b, Point3D c, Point3D d, Point3D n)
    {
        var uAxis = Sub(b, a); var vAxis = Sub(d, c);
        var tolerance = 1e-10 * Math.Max(1, Math.Max(Squared(uAxis), Squared(vAxis)));
        // Side is the signed area of the triangle x, y, z projected on n; On holds when z lies
        // between x and y, after removing the n component, within tolerance.
        double Side(Point3D x, Point3D y, Point3D z) => Dot(Cross(Sub(y, x), Sub(z, x)), n);
        bool On(Point3D x, Point3D y, Point3D z) => Dot(Sub(z, x), Sub(z, y)) - Dot(Sub(z, x), n) * Dot(Sub(z, y), n) <= tolerance;
        var ab = Side(a, b, c); var cd = Side(a, b, d);
        var ca = Side(c, d, a); var db = Side(c, d, b);
        // A crossing is either a proper one, where each segment strictly separates the other's
        // endpoints, or an endpoint lying on the other segment.
        return (ab > tolerance && cd < -tolerance || ab < -tolerance && cd > tolerance)
            && (ca > tolerance && db < -tolerance || ca < -tolerance && db > tolerance)
            || Math.Abs(ab) <= tolerance && On(a, b, c) || Math.Abs(cd) <= tolerance && On(a, b, d)
            || Math.Abs(ca) <= tolerance && On(c, d, a) || Math.Abs(db) <= tolerance && On(c, d, b);
    }

    /// <summary>
    /// Ear clipping that returns index triples into p. An ear must turn counterclockwise about n by
    /// more than tolerance, and no other remaining vertex may lie inside or on it. A polygon wound
    /// clockwise about n therefore finds no ear and fails with "CapFailed".
    /// </summary>
    private static List<(int A, int B, int C)> Triangulate(List<Point3D> p, Point3D n, CancellationToken token)
    {
        var remaining = Enumerable.Range(0, p.Count).ToList();
        var result = new List<(int, int, int)>();
        // The tolerance scales with the polygon's extent from its first point, with a floor of
        // 1e-12.
        var tolerance = Math.Max(1e-12, p.Max(x => Math.Sqrt(Squared(Sub(x, p[0])))) * 1e-8);
        while (remaining.Count > 3)
        {
            token.ThrowIfCancellationRequested();
            var clipped = false;
            for (var i = 0; i < remaining.Count; i++)
            {
                var a = remaining[(i + remaining.Count - 1) % remaining.Count];
                var b = remaining[i]; var c = remaining[(i + 1) % remaining.Count];
                if (Sign(a, b, c) <= tolerance) continue;
                if (remaining.Any(k => k != a && k != b && k != c && Sign(a, b, k) >= -tolerance && Sign(b, c, k) >= -tolerance && Sign(c, a, k) >= -tolerance)) continue;
                result.Add((a, b, c)); remaining.RemoveAt(i); clipped = true; break;
            }
            if (!clipped) throw new ArgumentException("CapFailed");
        }
        result.Add((remaining[0], remaining[1], remaining[2]));
        double Sign(int a, int b, int c) => Dot(Cross(Sub(p[b], p[a]), Sub(p[c], p[a])), n);
        return result;
    }

    public static IReadOnlyList<(int TriangleA, int TriangleB)> FindIntersections(
        IReadOnlyList<Point3D> vertices, IReadOnlyList<Triangle> triangles, CancellationToken token = default, int limit = 1000)
    {
        // Intersecting pairs come back in sweep order, up to limit pairs. Degenerate triangles are
        // not rejected here because a callback is passed.
        if (limit < 1) throw new ArgumentOutOfRangeException(nameof(limit));
        var result = new List<(int, int)>();
        if (triangles.Count == 0) return result;
        var mesh = new LinearGeometryResult();
        mesh.Vertices.AddRange(vertices);
        mesh.Triangles.AddRange(triangles);
        ValidateMesh(mesh, token, (a, b) =>
        {
            result.Add((a, b));
            // Keep scanning until the caller's limit is reached.
            return result.Count < limit;
        });
        return result;
    }

    public static IReadOnlyList<(int, int, int)> TriangulateBoundary(IReadOnlyList<Point3D> boundary, CancellationToken token = default)
    {
        if (boundary.Count < 3) throw new ArgumentException("CapFailed");
        var p = boundary.ToList();
        var n = default(Point3D);
        // The normal comes from the polygon's own fan sum, so ear clipping always sees
        // counterclockwise winding about it.
        for (var i = 0; i < p.Count; i++) n = Add(n, Cross(Sub(p[i], p[0]), Sub(p[(i + 1) % p.Count], p[0])));
        if (Squared(n) < 1e-24) throw new ArgumentException("CapFailed");
        n = Unit(n);
        ValidatePolygon(p, n, token);
        return Triangulate(p, n, token);
    }

    private static void ValidateMesh(LinearGeometryResult mesh, CancellationToken token, Func<int, int, bool>? intersection = null)
    {
        // Positions are made relative to the first vertex to reduce rounding in the geometric
        // tests.
        var origin = mesh.Vertices[0];
        var positions = mesh.Vertices.Select(p => Sub(p, origin)).ToArray();
        var tris = mesh.Triangles.Select(f => new[] { f.V0, f.V1, f.V2 }).ToArray();
        var boxes = tris.Select(ids => (new Point3D(ids.Min(i => positions[i].X), ids.Min(i => positions[i].Y), ids.Min(i => positions[i].Z)),
            new Point3D(ids.Max(i => positions[i].X), ids.Max(i => positions[i].Y), ids.Max(i => positions[i].Z)))).ToArray();
        // Sweep and prune: triangles are sorted by minimum X, and each is compared only with later
        // ones whose X range starts before its own ends, plus 1e-8 slack.
        var order = Enumerable.Range(0, tris.Length).OrderBy(i => boxes[i].Item1.X).ToArray();
        for (var oi = 0; oi < order.Length; oi++)
        {
            token.ThrowIfCancellationRequested();
            var a = order[oi];
            var p = tris[a].Select(i => positions[i]).ToArray();
            // Without a callback, a near-zero-area triangle fails the whole mesh.
            if (intersection is null && Squared(Cross(Sub(p[1], p[0]), Sub(p[2], p[0]))) < 1e-24) throw new ArgumentException("CapFailed");
            for (var oj = oi + 1; oj < order.Length && boxes[order[oj]].Item1.X <= boxes[a].Item2.X + 1e-8; oj++)
            {
                if ((oj & 255) == 0) token.ThrowIfCancellationRequested();
                var b = order[oj];
                if (boxes[a].Item2.Y < boxes[b].Item1.Y - 1e-8 || boxes[b].Item2.Y < boxes[a].Item1.Y - 1e-8
                    || boxes[a].Item2.Z < boxes[b].Item1.Z - 1e-8 || boxes[b].Item2.Z < boxes[a].Item1.Z - 1e-8) continue;
                var q = tris[b].Select(i => positions[i]).ToArray();
                var shared = tris[a].Intersect(tris[b]).ToArray();
                // Coplanar faces on opposite sides of one shared edge are adjacent,
                // not crossing.
                if (shared.Length == 2)
                {
                    // Two triangles sharing an edge are skipped when their normals are
                    // anti-parallel relative to that edge, meaning they lie coplanar on opposite
                    // sides of it.
                    var axis = Sub(positions[shared[1]], positions[shared[0]]);
                    var oa = tris[a].First(i => !shared.Contains(i));
                    var ob = tris[b].First(i => !shared.Contains(i));
                    var na = Cross(axis, Sub(positions[oa], positions[shared[0]]));
                    var nb = Cross(axis, Sub(positions[ob], positions[shared[0]]));
                    var denom = Squared(na) * Squared(nb);
                    if (denom > 0 && Dot(na, nb) < 0 && Squared(Cross(na, nb)) <= denom * 1e-24) continue;
                }
                // A shared vertex is adjacency, not overlap, when the two triangles'
                // remaining edges lie on opposite sides of a ray from that vertex.
                if (shared.Length == 1)
                {
                    var na = Cross(Sub(p[1], p[0]), Sub(p[2], p[0]));
                    var nb = Cross(Sub(q[1], q[0]), Sub(q[2], q[0]));
                    var denom = Squared(na) * Squared(nb);
                    if (denom > 0 && Squared(Cross(na, nb)) <= denom * 1e-24)
                    {
                        var originVertex = positions[shared[0]];
                        var ra = tris[a].Where(i => i != shared[0]).Select(i => Sub(positions[i], originVertex)).ToArray();
                        var rb = tris[b].Where(i => i != shared[0]).Select(i => Sub(positions[i], originVertex)).ToArray();
                        // Coplanar triangles that share a vertex are skipped when some ray from
                        // that vertex, along one of their edges, has all of one triangle on one
                        // side and all of the other on the other side.
                        if (ra.Concat(rb).Any(ray =>
                        {
                            var sa = ra.Select(v => Dot(Cross(ray, v), na)).ToArray();
                            var sb = rb.Select(v => Dot(Cross(ray, v), na)).ToArray();
                            return sa.Min() >= 0 && sb.Max() <= 0 || sa.Max() <= 0 && sb.Min() >= 0;
                        })) continue;
                    }
                }
                var adjacent = shared.Length != 0;
                // Triangles that share vertices are shrunk slightly before the overlap test, so
                // touching only at shared elements does not count.
                if (TrianglesTouch(adjacent ? Shrink(p) : p, adjacent ? Shrink(q) : q))
                {
                    if (intersection is null) throw new ArgumentException("SelfIntersection") { Data = { ["FaceA"] = a, ["FaceB"] = b, ["TriangleA"] = p, ["TriangleB"] = q, ["Adjacent"] = adjacent } };
                    // A callback that returns false ends the scan early.
                    if (!intersection(a, b)) return;
                }
            }
        }
    }

    private static Point3D[] Shrink(Point3D[] p)
    {
        // Moves each vertex 1e-5 of the way toward the centroid.
        var center = Add(p[0], Mul(Add(Sub(p[1], p[0]), Sub(p[2], p[0])), 1d / 3));
        return p.Select(x => Add(x, Mul(Sub(center, x), 1e-5))).ToArray();
    }

    private static bool TrianglesTouch(Point3D[] a, Point3D[] b)
    {
        // Separating-axis test; topological adjacency is handled by the caller.
        var ea = new[] { Sub(a[1], a[0]), Sub(a[2], a[1]), Sub(a[0], a[2]) };
        var eb = new[] { Sub(b[1], b[0]), Sub(b[2], b[1]), Sub(b[0], b[2]) };
        // The separation tolerance is 1e-12 of the longest edge, with a floor of 1e-13.
        var scale = Math.Max(1e-13, Math.Sqrt(ea.Concat(eb).Max(Squared)) * 1e-12);
        ea = ea.Select(Unit).ToArray(); eb = eb.Select(Unit).ToArray();
        var na = Unit(Cross(ea[0], ea[1])); var nb = Unit(Cross(eb[0], eb[1]));
        // Tests 17 candidate axes: the two normals, the nine edge-by-edge cross products and each
        // triangle's three in-plane edge normals. The in-plane axes separate coplanar triangles.
        var axes = new List<Point3D> { na, nb };
        axes.AddRange(from x in ea from y in eb select Cross(x, y));
        axes.AddRange(ea.Select(x => Cross(na, x)));
        axes.AddRange(eb.Select(x => Cross(nb, x)));
        foreach (var raw in axes)
        {
            // Axes from parallel edges are near zero and are skipped.
            if (Squared(raw) < 1e-24) continue;
            var axis = Unit(raw);
            double[] GetValues(Point3D[] p) => p.Select(q => Dot(Sub(q, a[0]), axis)).ToArray();
            var va = GetValues(a); var vb = GetValues(b);
            // Any axis with a gap wider than the tolerance proves the triangles do not touch.
            if (va.Max() < vb.Min() - scale || vb.Max() < va.Min() - scale) return false;
        }
        return true;
    }

    private static Point3D Add(Point3D a, Point3D b) => new(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
    private static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
    private static Point3D Mul(Point3D a, double t) => new(a.X * t, a.Y * t, a.Z * t);
    private static double Dot(Point3D a, Point3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
    private static Point3D Cross(Point3D a, Point3D b) => new(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
    private static double Squared(Point3D a) => Dot(a, a);
    /// <summary>
    /// Divides by the length, so a zero vector produces non-finite components.
    /// </summary>
    private static Point3D Unit(Point3D a) => Mul(a, 1 / Math.Sqrt(Squared(a)));

    /// <summary>
    /// Piecewise-linear map between the common loft parameter and one ring's arc-length fraction,
    /// with knots sorted by both values. A periodic map may hold fractions outside [0,1] that
    /// represent whole turns.
    /// </summary>
    private sealed class GuideMap(bool periodic, (double Parameter, double Fraction)[] knots)
    {
        public (double Parameter, double Fraction)[] Knots { get; } = knots;

        private static double Interpolate(double x, double x0, double y0, double x1, double y1) => y0 + (x - x0) / (x1 - x0) * (y1 - y0);

        public double Value(double t)
        {
            var interval = 0;
            while (interval < Knots.Length - 2 && t > Knots[interval + 1].Parameter) interval++;
            var f = Interpolate(t, Knots[interval].Parameter, Knots[interval].Fraction, Knots[interval + 1].Parameter, Knots[interval + 1].Fraction);
            if (periodic)
            {
                // Wraps into [0,1); values within about 1e-12 of either end snap to 0, the seam.
                f -= Math.Floor(f);
                // Do not emit a second loft seam when an authored contour is not
                // already phase-relative; this small tolerance remains inside the
                // existing minimum-spacing validation.
                if (f > .999999999999 || f < 1e-12) f = 0;
            }
            return Math.Clamp(f, 0, 1);
        }

        public double Inverse(double f)
        {
            if (periodic)
            {
                // Shifts f by whole turns into [first knot fraction, last knot fraction). With
                // knots from 0.1 to 1.1, f = 0.05 becomes 1.05; that lies between 0.9 and 1.1 and
                // maps back to parameter 0.9375.
                f += Math.Ceiling(Knots[0].Fraction - f - 1e-12);
                if (f >= Knots[^1].Fraction - 1e-12) f--;
            }
            var interval = 0;
            while (interval < Knots.Length - 2 && f > Knots[interval + 1].Fraction) interval++;
            // The result is clamped to [0,1], so fractions outside the knot range map to the ends.
            return Math.Clamp(Interpolate(f, Knots[interval].Fraction, Knots[interval].Parameter, Knots[interval + 1].Fraction, Knots[interval + 1].Parameter), 0, 1);
        }
    }
}
