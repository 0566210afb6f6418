/*
 * Cleans three kinds of geometry input (line segments, points and triangle meshes). Each fuses
 * positions that lie within a tolerance through a shared grid-based point map, drops invalid,
 * degenerate and duplicate items, and records counts and marked positions in a CleanupResult.
 * CleanLines welds endpoints and then walks the resulting vertex graph into ordered chains,
 * starting from free ends and junctions before covering pure loops. CleanPoints groups points by
 * fused position and keeps the first of each identical entity. CleanMesh welds vertices, removes
 * bad faces, orients each connected patch consistently through Orient, optionally caps simple
 * boundary loops, and audits the result for topology, intersections and enclosed volume.
 */
using GalvaRo.Lines;
using GarmeRen;
using System.Drawing;
namespace GalvaRo.Cleanup;
public static class GeometryCleanup
{
    /// <summary>
    /// Rejects NaN and infinity in any coordinate, so such points never reach PointMap, whose cell
    /// arithmetic would otherwise produce non-finite indices.
    /// </summary>
    internal static bool Finite(Point3D p) => double.IsFinite(p.X) && double.IsFinite(p.Y) && double.IsFinite(p.Z);
    /// <summary>
    /// Returns the squared distance, so callers compare it with tolerance squared and need no
    /// square root.
    /// </summary>
    internal static double Squared(Point3D p, Point3D q) => (p.X - q.X) * (p.X - q.X) + (p.Y - q.Y) * (p.Y - q.Y) + (p.Z - q.Z) * (p.Z - q.Z);
    /// <summary>
    /// Zero tolerance is allowed and makes the point maps match only exactly equal coordinates.
    /// </summary>
    internal static void Validate(CleanupOptions options) { if (!double.IsFinite(options.Tolerance) || options.Tolerance < 0) throw new ArgumentException("InvalidParameters"); }
    /// <summary>
    /// Assigns integer ids to positions in first-seen order, so Points[id] is the representative
    /// for every input fused with it.
    /// </summary>
    internal sealed class PointMap(double tolerance)
    {
        public readonly List<Point3D> Points = [];
        /// <summary>
        /// Caches each exact input coordinate with the id it resolved to, so repeating a coordinate
        /// returns the same id without another neighbour search.
        /// </summary>
        private readonly Dictionary<Point3D, int> exact = [];
        /// <summary>
        /// Grid cells one tolerance wide, keyed by floored cell coordinates. Only representative
        /// positions are bucketed; fused inputs are not.
        /// </summary>
        private readonly Dictionary<(double x, double y, double z), List<int>> cells = [];
        /// <summary>
        /// Set once from the first point and never moved, so cell indices stay small for data far
        /// from zero.
        /// </summary>
        private Point3D origin;
        private double tolerance = tolerance;
        /// <summary>Adds a position, reusing an existing one that lies within the tolerance.</summary>
        public int Add(Point3D p)
        {
            if (exact.TryGetValue(p, out int existing)) return existing;
            if (Points.Count == 0) origin = p;
            // With zero tolerance the grid would divide by zero, so only the exact cache decides
            // identity.
            if (tolerance == 0) { int id = Points.Count; Points.Add(p); exact.Add(p, id); return id; }
            // Example: tolerance 0.5, origin (10,0,0), p (11.2,0.3,-0.1) gives offsets 2.4, 0.6,
            // -0.4 and cell (2,0,-1).
            var cell = (Math.Floor((p.X - origin.X) / tolerance), Math.Floor((p.Y - origin.Y) / tolerance), Math.Floor((p.Z - origin.Z) / tolerance));
            // Beyond about 9e15 a double no longer holds every integer, so adding ±1 to a cell
            // index might not reach a distinct neighbour cell.
            if (!double.IsFinite(cell.Item1) || !double.IsFinite(cell.Item2) || !double.IsFinite(cell.Item3) || Math.Abs(cell.Item1) > 9e15 || Math.Abs(cell.Item2) > 9e15 || Math.Abs(cell.Item3) > 9e15) throw new ArgumentException("NumericRange");
            // A point within tolerance of p must lie in one of the 27 cells around p's cell. The
            // first match in scan order wins, not necessarily the nearest, and it is cached for p.
            for (int dx = -1; dx <= 1; dx++) for (int dy = -1; dy <= 1; dy++) for (int dz = -1; dz <= 1; dz++)
                        if (cells.TryGetValue((cell.Item1 + dx, cell.Item2 + dy, cell.Item3 + dz), out var ids)) foreach (int id in ids) if (Squared(p, Points[id]) <= tolerance * tolerance) { exact[p] = id; return id; }
            // No match was found: p becomes a new representative with the next id and is bucketed
            // in its own cell.
            int added = Points.Count; Points.Add(p); exact[p] = added;
            if (!cells.TryGetValue(cell, out var bucket)) cells[cell] = bucket = [];
            bucket.Add(added); return added;
        }
    }
    /// <summary>Resolves endpoints and splits explicit branch junctions into graph chains.</summary>
    public static CleanupResult CleanLines(IReadOnlyList<LineSegment> input, bool declaredClosed, CleanupOptions options, CancellationToken token = default)
    {
        Validate(options);
        token.ThrowIfCancellationRequested();
        var r = new CleanupResult { Original = input.Count };
        // With CloseNearbyEnds off, the zero tolerance joins only endpoints with exactly equal
        // coordinates.
        var map = new PointMap(options.CloseNearbyEnds ? options.Tolerance : 0);
        // segments and ends share an index, the edge id. keys groups edges by unordered endpoint
        // pair. links lists, for each vertex id, every edge touching it.
        var keys = new Dictionary<(int, int), List<int>>(); var segments = new List<LineSegment>(); var ends = new List<(int, int)>(); var links = new Dictionary<int, List<int>>();
        foreach (var original in input)
        {
            token.ThrowIfCancellationRequested();
            // Non-finite endpoints are counted and marked but never mapped, so they add no vertex.
            if (!Finite(original.StartPoint) || !Finite(original.EndPoint)) { r.Invalid++; r.Mark(original.StartPoint); r.Mark(original.EndPoint); continue; }
            int a = map.Add(original.StartPoint), b = map.Add(original.EndPoint);
            // Both ends fused into one vertex, so the segment has no length after welding.
            if (a == b) { r.Degenerate++; r.Mark(original.StartPoint); continue; }
            // The ordered min/max pair makes A→B and B→A share one bucket.
            var key = (Math.Min(a, b), Math.Max(a, b));
            if (!keys.TryGetValue(key, out var bucket)) keys[key] = bucket = [];
            // Only data and connecting endpoints make a pair identical after resolving their positions.
            if (bucket.Any(i => SameLineData(segments[i], original))) { r.Duplicates++; r.Mark(original.StartPoint, original.EndPoint); continue; }
            // A conflicting segment is kept as a parallel edge. Two parallel edges between A and B
            // walk A→B→A with count 2, so the pair counts as an open chain, not a closed one.
            if (bucket.Count > 0) { r.Conflicts++; r.Mark(original.StartPoint, original.EndPoint); } // Conflicting data remains visible instead of being silently replaced.
            // Both endpoints are moved onto their representatives, so every segment touching a
            // fused vertex ends at identical coordinates.
            var fixedLine = original with { StartPoint = map.Points[a], EndPoint = map.Points[b] };
            // Welded counts each endpoint that moved, so one segment can add up to two.
            if (!fixedLine.StartPoint.Equals(original.StartPoint)) r.Welded++;
            if (!fixedLine.EndPoint.Equals(original.EndPoint)) r.Welded++;
            int id = segments.Count; bucket.Add(id); segments.Add(fixedLine); ends.Add((a, b));
            if (!links.TryGetValue(a, out var alist)) links[a] = alist = []; alist.Add(id);
            if (!links.TryGetValue(b, out var blist)) links[b] = blist = []; blist.Add(id);
        }
        var used = new bool[segments.Count]; var ordered = new List<LineSegment>();
        // Follows edges from vertex through vertices of degree exactly 2, re-orienting each
        // segment to start where the walk came from. It stops at any other degree or when no
        // unused edge remains.
        void Walk(int vertex, int edge)
        {
            int start = vertex, count = 0;
            while (!used[edge])
            {
                token.ThrowIfCancellationRequested();
                used[edge] = true; var (a, b) = ends[edge]; int other = a == vertex ? b : a; var line = segments[edge];
                line = line with { StartPoint = map.Points[vertex], EndPoint = map.Points[other] }; ordered.Add(line); count++; vertex = other;
                // Stopping at ends and junctions keeps each chain from passing through a branch
                // vertex.
                if (links[vertex].Count != 2) break;
                // The -1 default marks that both edges at this degree-2 vertex are already used.
                edge = links[vertex].FirstOrDefault(i => !used[i], -1); if (edge < 0) break;
            }
            // A chain is closed only if it returns to its start with at least three segments;
            // otherwise both of its end vertices are marked.
            if (vertex == start && count >= 3) r.ClosedChains++; else { r.OpenChains++; r.Mark(map.Points[start]); r.Mark(map.Points[vertex]); }
        }
        // The first pass starts only at vertices of degree 1 or above 2, so open chains are walked
        // from an end rather than from their middle. Each junction vertex adds one to Branches.
        foreach (var item in links)
        {
            if (item.Value.Count != 2)
            {
                if (item.Value.Count > 2) { r.Branches++; r.Mark(map.Points[item.Key]); }
                foreach (int edge in item.Value) if (!used[edge]) Walk(item.Key, edge);
            }
        }
        // Edges still unused form components whose vertices all have degree 2, so they are cycles,
        // each started from the first endpoint of its lowest edge id.
        for (int edge = 0; edge < segments.Count; edge++) if (!used[edge]) Walk(ends[edge].Item1, edge);
        // Example: a declared-closed path A-B-C with two segments and three vertices gains a third
        // segment from C back to A.
        if (declaredClosed && r.OpenChains == 1 && r.ClosedChains == 0 && r.Branches == 0 && ordered.Count >= 2 && links.Count >= 3)
        {
            // The closing segment runs from the last chain end to the first chain start, taking
            // its other data from the final segment but with all text cleared.
            var last = ordered[^1]; last.StartPoint = last.EndPoint; last.EndPoint = ordered[0].StartPoint; last.HasText = last.HasNetText = false; last.Text = last.Text2 = ""; ordered.Add(last);
            r.ClosingEdges = 1; r.OpenChains = 0; r.ClosedChains = 1;
        }
        // ClosedLine requires every chain to be closed, with no open chain and no branch.
        r.ClosedLine = r.ClosedChains > 0 && r.OpenChains == 0 && r.Branches == 0; r.Lines = ordered.ToArray(); r.Remaining = r.Lines.Length;
        // Reordering or re-orienting segments also sets Changed, because the sequence comparison
        // is element by element.
        r.Changed = declaredClosed != r.ClosedLine || input.Count != r.Lines.Length || !input.SequenceEqual(r.Lines);
        return r;
    }
    /// <summary>Merges duplicated points within the tolerance and reports conflicting ones.</summary>
    public static CleanupResult CleanPoints(IReadOnlyList<PointEntity> input, CleanupOptions options, CancellationToken token = default)
    {
        Validate(options); token.ThrowIfCancellationRequested();
        // Unlike lines, points always fuse with the configured tolerance.
        var r = new CleanupResult { Original = input.Count }; var map = new PointMap(options.Tolerance);
        // groups maps a fused position id to the output indices kept there. numbers records the
        // first position seen for each positive Number.
        var output = new List<PointEntity>(); var groups = new Dictionary<int, List<int>>(); var numbers = new Dictionary<int, Point3D>();
        foreach (var point in input)
        {
            token.ThrowIfCancellationRequested();
            // Points with non-finite positions are dropped without marking.
            if (!Finite(point.Position)) { r.Invalid++; continue; }
            // Non-finite data values are counted and marked, but the point is still processed and
            // can be kept.
            if ((point.HasData && !float.IsFinite(point.DataValue)) || point.Values?.Any(v => v.HasValue && !double.IsFinite(v.Value)) == true) { r.InvalidValues++; r.Mark(point.Position); }
            // Numbers of zero or below are not checked. A repeat marks both the new position and
            // the first one.
            if (point.Number > 0 && !numbers.TryAdd(point.Number, point.Position)) { r.RepeatedNumbers++; r.Mark(point.Position); r.Mark(numbers[point.Number]); }
            int id = map.Add(point.Position);
            if (!groups.TryGetValue(id, out var indexes)) groups[id] = indexes = [];
            // Exact identical entities keep the first label and data row; later ones are removed.
            if (indexes.Any(i => SamePointData(output[i], point))) { r.Duplicates++; r.Mark(point.Position); continue; }
            // Same position with a different Active/Color/Size/Text/Data/Values/Number combination is a true source conflict.
            if (indexes.Count > 0) { r.Conflicts++; r.Mark(point.Position); if (options.MergePointConflicts) { r.Duplicates++; continue; } }
            // Later points fused to this position are compared against this kept entry.
            indexes.Add(output.Count); output.Add(point);
        }
        // Kept conflicts do not set Changed, but merged conflicts do, because they were added to
        // Duplicates.
        r.Points = output.ToArray(); r.Remaining = r.Points.Length; r.Changed = r.Invalid > 0 || r.Duplicates > 0;
        return r;
    }
    /// <summary>True when every label and every display or measurement value is equal.</summary>
    public static bool SamePointData(PointEntity a, PointEntity b) =>
        a.Active == b.Active && a.ColorArgb == b.ColorArgb && a.PointSize == b.PointSize && a.HasText == b.HasText && a.HasNetText == b.HasNetText &&
        a.Text == b.Text && a.Text2 == b.Text2 && a.HasData == b.HasData && a.DataValue.Equals(b.DataValue) && a.Number == b.Number &&
        (a.Values is { } av ? b.Values is not null && av.SequenceEqual(b.Values) : b.Values is null);
    /// <summary>
    /// Compares only style and text, not positions, because CleanLines calls it only for segments
    /// already sharing both endpoint ids.
    /// </summary>
    private static bool SameLineData(LineSegment a, LineSegment b) => a.ColorArgb == b.ColorArgb && a.LineType == b.LineType && a.LineWidth == b.LineWidth && a.HasText == b.HasText && a.HasNetText == b.HasNetText && a.Text == b.Text && a.Text2 == b.Text2;
    /// <summary>
    /// Edges lists every face use of each unordered vertex pair with the direction that face
    /// traverses it: one use is a boundary edge, two is an interior edge, more is non-manifold.
    /// </summary>
    private sealed class Topology { public int Conflicts; public Dictionary<(int, int), List<(int face, int from, int to)>> Edges { get; } = new(); public List<List<int>> Components { get; } = new(); public HashSet<int> ConflictFaces { get; } = new(); }
    /// <summary>
    /// Gives each face a sign by breadth-first spreading across edges shared by exactly two faces,
    /// flips negative faces in place by swapping V1 and V2, and returns the edge table matching the
    /// new windings.
    /// </summary>
    private static Topology Orient(List<Triangle> faces, List<TriVertex> vertices, CancellationToken token, out int changed)
    {
        var topology = new Topology();
        for (int f=0; f<faces.Count; f++) { token.ThrowIfCancellationRequested(); var t=faces[f]; foreach (var e in new[]{(t.V0,t.V1),(t.V1,t.V2),(t.V2,t.V0)}) { var key = (Math.Min(e.Item1,e.Item2), Math.Max(e.Item1,e.Item2)); if(!topology.Edges.TryGetValue(key,out var use)) topology.Edges[key]=use=[]; use.Add((f,e.Item1,e.Item2)); } }
        var sign = new int[faces.Count]; var conflicts = new HashSet<(int,int)>();
        // If a neighbour traverses the shared edge in the same direction, it needs the opposite
        // sign: sign[a]=1 with both faces using 3→5 gives -1. A neighbour already holding the
        // other sign records a conflict pair.
        for (int f=0; f<faces.Count; f++) if(sign[f]==0) { var comp=new List<int>(); var q=new Queue<int>(); q.Enqueue(f); sign[f]=1; while(q.TryDequeue(out int a)) { token.ThrowIfCancellationRequested(); comp.Add(a); var t=faces[a]; foreach (var e in new[]{(t.V0,t.V1),(t.V1,t.V2),(t.V2,t.V0)}) { var uses=topology.Edges[(Math.Min(e.Item1,e.Item2), Math.Max(e.Item1,e.Item2))]; if(uses.Count!=2) continue; var other=uses[0].face==a?uses[1]:uses[0]; int want=sign[a]*(other.from==e.Item1?-1:1); if(sign[other.face]==0) { sign[other.face]=want; q.Enqueue(other.face); } else if(sign[other.face]!=want) conflicts.Add((Math.Min(a,other.face), Math.Max(a,other.face))); } }
                // Only components in which every edge is shared by exactly two faces enclose a
                // volume worth checking.
                if (comp.All(i=> { var t=faces[i]; return new[]{(t.V0,t.V1),(t.V1,t.V2),(t.V2,t.V0)}.All(e=> topology.Edges[(Math.Min(e.Item1,e.Item2), Math.Max(e.Item1,e.Item2))].Count==2); })) {
                    var p=vertices[faces[f].V0].Position; double volume=0;
                    // The summed signed triple products from a common point are proportional to
                    // the enclosed volume. A negative sum means the faces point inward, so the
                    // whole component's signs are inverted.
                    foreach (int i in comp) { var t=faces[i]; volume += sign[i] * Dot(Sub(vertices[t.V0].Position,p), Cross(Sub(vertices[t.V1].Position,p),Sub(vertices[t.V2].Position,p))); }
                    if (volume < 0) foreach (int i in comp) sign[i] *= -1;
                }
                topology.Components.Add(comp);
            }
        changed=0; for (int f=0; f<faces.Count; f++) if(sign[f]<0) { var t=faces[f]; (t.V1,t.V2)=(t.V2,t.V1); faces[f]=t; changed++; }
        // Rewrites each stored edge direction from the face's current winding, so the hole search
        // below sees boundary directions after flipping.
        foreach (var use in topology.Edges.Values) for(int k=0;k<use.Count;k++) { var (face,_,_)=use[k]; var t=faces[face]; foreach(var e in new[]{(t.V0,t.V1),(t.V1,t.V2),(t.V2,t.V0)}) { var key=(Math.Min(e.Item1,e.Item2), Math.Max(e.Item1,e.Item2)); if(key==(Math.Min(use[k].Item2,use[k].Item3),Math.Max(use[k].Item2,use[k].Item3))) { use[k]=(face,e.Item1,e.Item2); break; } } }
        topology.Conflicts=conflicts.Count; foreach(var pair in conflicts) { topology.ConflictFaces.Add(pair.Item1); topology.ConflictFaces.Add(pair.Item2); } return topology;
    }
    /// <summary>
    /// Plain vector helpers, with Point3D used as a vector.
    /// </summary>
    private static Point3D Sub(Point3D a, Point3D b)=>new(a.X-b.X,a.Y-b.Y,a.Z-b.Z);
    private static Point3D Cross(Point3D a, Point3D b)=>new(a.Y*b.Z-a.Z*b.Y,a.Z*b.X-a.X*b.Z,a.X*b.Y-a.Y*b.X);
    private static double Dot(Point3D a, Point3D b)=>a.X*b.X+a.Y*b.Y+a.Z*b.Z;
    private static bool Degenerate(Point3D a, Point3D b, Point3D c)
    {
        var u=Sub(b,a); var v=Sub(c,a); var cr=Cross(u,v); var scale=Math.Max(Dot(u,u), Dot(v,v));
        // Example: u=(1,0,0), v=(2,1e-13,0) gives squared cross 1e-26 against 16·1e-24, so the
        // triangle is degenerate.
        return scale==0 || !double.IsFinite(scale) || Dot(cr,cr) <= scale*scale*1e-24;
    }
    public static CleanupResult CleanMesh(IReadOnlyList<TriVertex> inputVertices, IReadOnlyList<Triangle> input, CleanupOptions options, CancellationToken token = default)
    {
        Validate(options); token.ThrowIfCancellationRequested();
        // oldToNew maps each input vertex index to its welded id, so shared vertices are fused
        // once.
        var r = new CleanupResult { Original = input.Count }; var map=new PointMap(options.Tolerance); var oldToNew = new Dictionary<int,int>();
        var vertices = new List<TriVertex>(); var faces = new List<Triangle>(); var faceData=new HashSet<(int,int,int)>();
        bool Inbounds(int i)=> i>=0 && i<inputVertices.Count && Finite(inputVertices[i].Position);
        // The map's id equals vertices.Count exactly when the position is new, which keeps
        // vertices aligned with map ids. Any reuse, including an exact repeat, counts as Welded.
        int V(int i) { if(oldToNew.TryGetValue(i,out int found))return found; var v=inputVertices[i]; int neu=map.Add(v.Position); if(neu==vertices.Count) vertices.Add(v); else r.Welded++; oldToNew.Add(i,neu); return neu; }
        foreach (var source in input) {
            token.ThrowIfCancellationRequested();
            if (!Inbounds(source.V0)||!Inbounds(source.V1)||!Inbounds(source.V2)) { r.Invalid++; foreach(int index in new[]{source.V0,source.V1,source.V2}) if(Inbounds(index)) r.Mark(inputVertices[index].Position); continue; }
            int a=V(source.V0), b=V(source.V1), c=V(source.V2); var p=vertices[a].Position;
            // Faces that collapsed through welding or are nearly flat are dropped.
            if (a==b || b==c || c==a || Degenerate(p,vertices[b].Position,vertices[c].Position)) { r.Degenerate++; r.Mark(p, vertices[b].Position); continue; }
            // XOR recovers the middle index: with a=7, b=2, c=5, low=2 and high=7 give
            // 7^2^5^2^7=5. Sorting makes a reversed face a duplicate too.
            int low=Math.Min(a,Math.Min(b,c)), high=Math.Max(a,Math.Max(b,c)); if(!faceData.Add((low,a^b^c^low^high,high))) { r.Duplicates++; r.Mark(p, vertices[b].Position); continue; }
            var t=source with { V0=a, V1=b, V2=c }; faces.Add(t);
        }
        var topology=Orient(faces, vertices, token, out int flipped); r.Reoriented=flipped;
        // Each edge used by one face gives its single use as a hole edge. before keeps the faces
        // so caps can be undone.
        var holes=topology.Edges.Values.Where(e=>e.Count==1).Select(e=>e[0]).ToArray(); var before=faces.ToArray(); int holesFilled=0;
        // Fill only existing simple boundary loops. Endpoint fusion already closes near gaps.
        if (options.CloseMeshHoles && holes.Length > 0 && topology.Conflicts == 0 && topology.Edges.Values.All(e=>e.Count<=2))
        {
            // directed lists the outgoing hole edges at each vertex, and incoming counts the edges
            // arriving there.
            var directed = holes.GroupBy(e=>e.from).ToDictionary(g=>g.Key, g=>g.ToArray());
            var incoming = holes.GroupBy(e=>e.to).ToDictionary(g=>g.Key, g=>g.Count());
            var used = new HashSet<int>();
            foreach (var hole in holes)
            {
                token.ThrowIfCancellationRequested();
                if (used.Contains(hole.from)) continue;
                var loop=new List<int>(); int start=hole.from, current=start;
                // A valid cap has simple boundary loops. Anything else is left untouched as a reported hole.
                while(!used.Contains(current) && directed.TryGetValue(current,out var next) && next.Length==1 && incoming.GetValueOrDefault(current)==1) { used.Add(current); loop.Add(current); current=next[0].to; }
                // A trace is a loop only if it returns to its start with at least three vertices.
                // A vertex with two outgoing or incoming hole edges stops it.
                if(current!=start || loop.Count<3) continue;
                // Reversing makes the cap traverse each boundary edge opposite to the face already
                // on it.
                loop.Reverse();
                try
                {
                    var local=SectionLoft.TriangulateBoundary(loop.Select(i=>vertices[i].Position).ToArray(), token);
                    // Cap faces copy the non-index data of the face on the first hole edge.
                    var planned=new List<Triangle>(); var proto=faces[hole.face];
                    // Cap faces are collected first, so one degenerate triangle drops the whole
                    // loop's cap.
                    foreach (var local_face in local) { var t=proto with { V0=loop[local_face.Item1], V1=loop[local_face.Item2], V2=loop[local_face.Item3] }; if(Degenerate(vertices[t.V0].Position, vertices[t.V1].Position, vertices[t.V2].Position)) throw new ArgumentException("CapFailed"); planned.Add(t); }
                    faces.AddRange(planned); holesFilled++;
                }
                catch (ArgumentException) { r.ClosureRejected=true; }
            }
        }
        // A trial audit without marking tests whether the capped mesh has a volume.
        if(holesFilled>0) Audit(false);
        // If no volume results, every cap is discarded and the original faces are restored.
        if(holesFilled > 0 && !r.Volume.HasValue) { faces=before.ToList(); r.ClosureRejected=true; holesFilled=0; }
        r.HolesFilled=holesFilled; Audit(true);
        if (options.CloseMeshHoles && holes.Length>0 && !r.Volume.HasValue) r.ClosureRejected=true;
        // Store only referenced output vertices, in output first-use order, and a matching O(1) lookup table.
        var referenced = faces.SelectMany(t=>new[]{t.V0,t.V1,t.V2}).Distinct().ToArray(); var ids = referenced.Select((old,index)=>(old,index)).ToDictionary(p=>p.old,p=>p.index);
        // Triangles are re-indexed into the compacted vertex list. Reoriented counts only the
        // flips from the first Orient.
        r.Vertices = referenced.Select(i=>vertices[i]).ToArray(); r.Triangles = faces.Select(t=>t with { V0=ids[t.V0], V1=ids[t.V1], V2=ids[t.V2] }).ToArray(); r.Remaining = faces.Count; r.Changed = r.Invalid+r.Degenerate+r.Duplicates+r.Welded+r.Reoriented+r.HolesFilled > 0;
        return r;
        // Re-runs Orient, which may flip faces such as caps in place without adding to Reoriented,
        // then refreshes every topology count.
        void Audit(bool mark)
        {
            topology = Orient(faces, vertices, token, out _);
            r.Components=topology.Components.Count; r.OrientationConflicts=topology.Conflicts; r.BoundaryEdges=topology.Edges.Values.Count(e=>e.Count==1); r.NonManifoldEdges=topology.Edges.Values.Count(e=>e.Count>2);
            var hits = SectionLoft.FindIntersections(vertices.Select(v=>v.Position).ToArray(), faces, token, 1000);
            r.Intersections=hits.Count;
            // Marking only in the final audit keeps rolled-back caps from leaving marks.
            if (mark)
            {
                // Marks the first use of each boundary or non-manifold edge.
                foreach(var e in topology.Edges.Values.Where(e=>e.Count!=2)) r.Mark(vertices[e[0].from].Position, vertices[e[0].to].Position);
                foreach(var (f,g) in hits) foreach(int face in new[]{f,g}) { var t=faces[face]; r.Mark(vertices[t.V0].Position,vertices[t.V1].Position); r.Mark(vertices[t.V1].Position,vertices[t.V2].Position); r.Mark(vertices[t.V2].Position,vertices[t.V0].Position); }
                // A count of 1000 or more intersections sets DiagnosticsLimited.
                if(hits.Count>=1000) r.DiagnosticsLimited=true;
                foreach(int i in topology.ConflictFaces) { var t=faces[i]; r.Mark(vertices[t.V0].Position,vertices[t.V1].Position); r.Mark(vertices[t.V1].Position,vertices[t.V2].Position); r.Mark(vertices[t.V2].Position,vertices[t.V0].Position); }
            }
            // The failure reasons are checked in order and the first match wins, so a volume is
            // computed only for a non-empty, manifold, closed, consistently oriented,
            // non-intersecting mesh.
            r.Volume=null; r.VolumeFailure="";
            if(faces.Count==0) r.VolumeFailure="EmptySource";
            else if(r.NonManifoldEdges>0) r.VolumeFailure="NonManifold";
            else if(r.BoundaryEdges>0) r.VolumeFailure="OpenMesh";
            else if(r.OrientationConflicts>0) r.VolumeFailure="InvalidOrientation";
            else if(r.Intersections>0) r.VolumeFailure="SelfIntersection";
            else try { r.Volume=Surfaces.ClosedTriangleVolume.Calculate(faces.Select(t=>new ProjectionFace(vertices[t.V0].Position,vertices[t.V1].Position,vertices[t.V2].Position)).ToArray(), token, false).Volume; }
            catch(ArgumentException ex) { r.VolumeFailure=ex.Message; if(mark && ex is Surfaces.ClosedTriangleVolumeException bad) foreach(int i in bad.FaceIndices.Where(i=>i>=0 && i<faces.Count)) { var t=faces[i]; r.Mark(vertices[t.V0].Position,vertices[t.V1].Position); r.Mark(vertices[t.V1].Position,vertices[t.V2].Position); r.Mark(vertices[t.V2].Position,vertices[t.V0].Position); } }
        }
    }
}
