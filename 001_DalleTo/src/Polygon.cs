/*
 * Builds a constrained Delaunay triangulation from the declared points, segments and hole seeds.
 * Triangulate merges vertices that share exact coordinates, merges repeated constraints, shifts
 * coordinates toward the origin and hands them to the CDT library. If inserting constraints throws
 * an edge-split error, it rebuilds vertices and constraints with PlanarArrangement.Prepare under a
 * tolerance and retries. The result is mapped back into Vertex, Face and Segment objects whose IDs
 * equal their list positions, and RemoveHoles then deletes the triangles reached from each hole
 * seed.
 */
namespace DalleTo;

/// <summary>In-memory planar straight-line graph consumed by the CDT.</summary>
public sealed class Polygon
{
    /// <summary>Declared vertex storage.</summary>
    public List<Vertex> Points { get; } = new();
    /// <summary>Declared constraint storage.</summary>
    public List<Segment> Segments { get; } = new();
    /// <summary>Declared interior-hole seed storage used by hole removal.</summary>
    public List<Point> Holes { get; } = new();
    /// <summary>Adds one declared vertex.</summary>
    public void Add(Vertex vertex) => Points.Add(vertex);
    /// <summary>Adds one declared constraint.</summary>
    public void Add(Segment segment) => Segments.Add(segment);
    /// <summary>Computes the triangulation and includes the constraint segments.</summary>
    public Mesh Triangulate(bool convexHull = false, CancellationToken cancellation = default) =>
        Triangulate(convexHull, cancellation, true);

    /// <summary>Computes the triangulation, optionally including the constraint segments.</summary>
    public Mesh Triangulate(
        bool convexHull,
        CancellationToken cancellation,
        bool includeSegments,
        double intersectionTolerance = 0) // 0 means derive a magnitude-aware tolerance
    {
        cancellation.ThrowIfCancellationRequested();
        var unique=new List<Vertex>(Points.Count);
        var byPosition=new Dictionary<(double X,double Y),int>(Points.Count);
        // Returns the index of the first vertex seen at exactly these coordinates, adding the
        // vertex if it is new, so segment endpoints share indices with matching points.
        int Add(Vertex vertex)
        {
            if(!double.IsFinite(vertex.X)||!double.IsFinite(vertex.Y))
                throw new ArgumentException("Non-finite triangulation coordinate.");
            if(byPosition.TryGetValue((vertex.X,vertex.Y),out var existing))return existing;
            int id=unique.Count;
            unique.Add(vertex);
            byPosition.Add((vertex.X,vertex.Y),id);
            return id;
        }
        // Points go in first, so their indices come before any endpoint that appears only in
        // Segments.
        foreach(var vertex in Points){cancellation.ThrowIfCancellationRequested();_=Add(vertex);}
        var declaredConstraints=new Dictionary<CDT.Edge,int>(Segments.Count);
        foreach(var segment in Segments)
        {
            cancellation.ThrowIfCancellationRequested();
            int first=Add(segment.GetVertex(0)),second=Add(segment.GetVertex(1));
            // A segment whose two ends land on the same position is dropped rather than sent to
            // the CDT as an edge.
            if(first==second)continue;
            var declared=new CDT.Edge(first,second);
            // When the same edge is declared twice, the larger label wins; a missing entry counts
            // as 0, so labels 3 and 5 give 5.
            declaredConstraints[declared]=Math.Max(segment.Label,
                declaredConstraints.GetValueOrDefault(declared));
        }
        // IDs are written onto the caller's Vertex objects; an object whose position repeats an
        // earlier one keeps its old ID.
        for(int index=0;index<unique.Count;index++)unique[index].ID=index;
        // Fewer than three distinct points, or all points on the line through the first two, yield
        // a mesh with vertices but no faces or segments.
        if(unique.Count<3||!unique.Skip(2).Any(v=>
            GeometryPredicates.CounterClockwise(unique[0],unique[1],v)!=0))
            return new Mesh(unique,Array.Empty<Face>(),Array.Empty<Segment>());
        // Translate coordinates locally before CDT construction.
        double originX=unique.Min(v=>v.X),originY=unique.Min(v=>v.Y);
        // Subtracting the minimum X and Y puts every coordinate at zero or above; points at 1000
        // and 1002 become 0 and 2.
        var coordinates=unique.Select(v=>new CDT.V2d<double>(v.X-originX,v.Y-originY)).ToList();
        // Attempts 0 and 1 may fall back to the tolerance path; an edge-split error on attempt 2
        // is not caught and leaves the method.
        for(int attempt=0;attempt<3;attempt++)
        {
            var triangulation=new CDT.Triangulation<double>(
                CDT.VertexInsertionOrder.Auto,
                CDT.IntersectingConstraintEdges.Snap);
            triangulation.InsertVertices(coordinates);
            cancellation.ThrowIfCancellationRequested();
            try{triangulation.InsertEdges(declaredConstraints.Keys.ToList());}
            catch(CDT.InvalidEdgeSplitVertexException)when(attempt<2)
            {
                // Resolve intersecting constraints with a tolerance and retry.
                double size=Math.Max(unique.Max(v=>v.X)-originX,unique.Max(v=>v.Y)-originY);
                // Unless the caller gives a positive tolerance, it scales with the extent: a
                // 1000-unit extent gives 1e-9, while tiny extents bottom out at 1e-12.
                double tolerance=intersectionTolerance>0?intersectionTolerance:Math.Max(1e-12,size*1e-12);
                var prepared=PlanarArrangement.Prepare(unique,declaredConstraints,tolerance,cancellation);
                unique=prepared.Vertices;
                declaredConstraints=prepared.Constraints;
                // The same origin is reused, so shifted coordinates stay consistent with the
                // earlier shift.
                coordinates=unique.Select(v=>new CDT.V2d<double>(v.X-originX,v.Y-originY)).ToList();
                continue;
            }
            cancellation.ThrowIfCancellationRequested();
            // Erasing only the super-triangle keeps the whole convex hull; otherwise triangles
            // outside the constraint boundary are also erased.
            if(convexHull)triangulation.EraseSuperTriangle();
            else triangulation.EraseOuterTriangles();
            var cdtVertices=triangulation.Vertices;
            var vertices=new List<Vertex>(cdtVertices.Length);
            for(int index=0;index<cdtVertices.Length;index++)
            {
                // Masking with 4095 checks cancellation once every 4096 vertices instead of on
                // every step.
                if((index&4095)==0)cancellation.ThrowIfCancellationRequested();
                var cdt=cdtVertices.Span[index];
                // Indices past the input count are new vertices the CDT created, shifted back by
                // the origin; earlier indices reuse the input objects.
                var vertex=index<unique.Count
                    ? unique[index]
                    : new Vertex(cdt.X+originX,cdt.Y+originY);
                // Output indices are assumed to match input indices, so triangles and segments can
                // be mapped directly to the input vertices.
                if(index<unique.Count&&(cdt.X!=coordinates[index].X||cdt.Y!=coordinates[index].Y))throw new InvalidOperationException("CDT changed the input vertex order.");
                vertex.ID=index;
                vertices.Add(vertex);
            }
            var segments=new List<Segment>(includeSegments?triangulation.FixedEdges.Count:0);
            if(includeSegments)foreach(var edge in triangulation.FixedEdges)
            {
                // A constraint piece takes its own declared label or the largest label among the
                // original constraints it was split from.
                int label=declaredConstraints.GetValueOrDefault(edge);
                if(triangulation.PieceToOriginals.TryGetValue(edge,out var constraints))
                    foreach(var constraint in constraints)
                        label=Math.Max(label,declaredConstraints.GetValueOrDefault(constraint));
                segments.Add(new Segment(vertices[edge.V1],vertices[edge.V2],label));
            }
            var triangles=new List<Face>(triangulation.Triangles.Length);
            var cdtTriangles=triangulation.Triangles.Span;
            for(int index=0;index<cdtTriangles.Length;index++)
            {
                var triangle=cdtTriangles[index];
                triangles.Add(new Face(triangle.V0,triangle.V1,triangle.V2));
            }
            if(Holes.Count>0)RemoveHoles(vertices,triangles,
                triangulation.FixedEdges,cancellation);
            cancellation.ThrowIfCancellationRequested();
            return new Mesh(vertices,triangles,segments);
        }
        throw new InvalidOperationException("CDT rejected the input even after robust snapping.");
    }

    /// <summary>
    /// Faces become adjacent when they share an edge that is not a constraint; starting from the
    /// face holding each hole seed, a depth-first walk marks every face it reaches, so constraints
    /// bound each hole.
    /// </summary>
    private void RemoveHoles(List<Vertex> vertices,List<Face> triangles,IReadOnlySet<CDT.Edge> barriers,
        CancellationToken token)
    {
        var owner=new Dictionary<CDT.Edge,int>();
        var neighbours=Enumerable.Range(0,triangles.Count).Select(_=>new List<int>(3)).ToArray();
        for(int index=0;index<triangles.Count;index++)
        {
            token.ThrowIfCancellationRequested();
            var face=triangles[index];
            foreach(var edge in new[]{new CDT.Edge(face.A,face.B),new CDT.Edge(face.B,face.C),new CDT.Edge(face.C,face.A)})
            {
                if(barriers.Contains(edge))continue;
                // The first face to meet an edge records it; the second links the two faces as
                // neighbours.
                if(owner.TryGetValue(edge,out var other)){neighbours[index].Add(other);neighbours[other].Add(index);}
                else owner.Add(edge,index);
            }
        }
        var removed=new bool[triangles.Count];
        var stack=new Stack<int>();
        foreach(var hole in Holes)
        {
            if(!double.IsFinite(hole.X)||!double.IsFinite(hole.Y))
                throw new ArgumentException("Non-finite hole seed.");
            for(int index=0;index<triangles.Count;index++)
            {
                if((index&4095)==0)token.ThrowIfCancellationRequested();
                var face=triangles[index];
                // Seed points on an edge or corner count as inside; only the first matching face
                // is pushed, and a seed outside every face removes nothing.
                if(GeometryPredicates.CounterClockwise(vertices[face.A],vertices[face.B],hole)>=0&&
                   GeometryPredicates.CounterClockwise(vertices[face.B],vertices[face.C],hole)>=0&&
                   GeometryPredicates.CounterClockwise(vertices[face.C],vertices[face.A],hole)>=0)
                {stack.Push(index);break;}
            }
        }
        while(stack.TryPop(out var index))
        {
            token.ThrowIfCancellationRequested();
            // Faces reachable from several seeds or along several paths are skipped after their
            // first visit.
            if(removed[index])continue;removed[index]=true;
            foreach(var other in neighbours[index])if(!removed[other])stack.Push(other);
        }
        int count=0;
        // The counter relies on RemoveAll testing each face once in index order, so it lines up
        // with the removed flags.
        triangles.RemoveAll(_=>removed[count++]);
    }
}
