/*
 * Builds a triangulated layer surface from borehole zone points, grows it outward, cuts away the
 * areas nearer to boreholes that lack the zone, and can clip it against limit triangles; it also
 * samples surfaces on regular grids. Generate fits a plane with FitFrame and does all plan work in
 * that Frame's local coordinates (X and Y in the plane, Z along the normal). It
 * Delaunay-triangulates and trims the points, then hands the Surface to Extend, which calls
 * ExtendBoundaryConforming, removes the absent-hole cells and, when a boundary is given, runs
 * ApplyLimit. MeshGrid combines Grid, BoundaryLoops and OffsetPlan into an interpolation mesh that
 * follows the layer outline. Failures are reported as ArgumentException with a user-facing
 * message, and long loops poll the CancellationToken.
 */
using DelaunatorNetStd;
using GarmeRen;
using DalleTo;

namespace GalvaRo.Boreholes;

/// <summary>Triangulation, boundary-conforming extension and external grid.</summary>
public static class PentahedralPreparation
{
    /// <summary>
    /// Vertex classification produced by MeshGrid: Grid for vertices at a grid node, Center for
    /// vertices at the middle of a grid cell, and Boundary for every other vertex.
    /// </summary>
    public enum InterpolationVertexKind { Grid, Center, Boundary }
    /// <summary>
    /// MeshGrid output. Areas is indexed by Mesh face and the other arrays by Mesh vertex.
    /// MeanNormals is the sum of the unit normals of a vertex's faces divided by NormalCounts, so
    /// it is not rescaled to unit length. ID1 and ID2 are row and column labels for Grid vertices
    /// and 0 otherwise.
    /// </summary>
    public sealed record InterpolationResult(Surface Mesh,Point3D[] MeanNormals,int[] NormalCounts,double[] Areas,InterpolationVertexKind[] Kinds,int[] ID1,int[] ID2);
    /// <summary>
    /// Collects points and constraint segments for the DalleTo triangulator, merging inputs that
    /// snap to the same tolerance cell so corners shared by different loops become one vertex. Add
    /// input with Edge, Point or Loop, then call Mesh. maximumEdges bounds the number of distinct
    /// segments.
    /// </summary>
    private sealed class OffsetPlan(double tolerance, CancellationToken token, int maximumEdges = 100000)
    {
        private readonly DalleTo.Polygon polygon = new();
        /// <summary>
        /// Snap table: each vertex is keyed by its X and Y rounded to multiples of tolerance; Z
        /// plays no part.
        /// </summary>
        private readonly Dictionary<(long,long), DalleTo.Vertex> vertices = [];
        /// <summary>
        /// Segments already added, keyed by the ordered label pair, so A-B and B-A count once.
        /// </summary>
        private readonly HashSet<(int,int)> edges = [];
        /// <summary>
        /// Returns the vertex already stored under the snapped key, or creates one. Labels start at
        /// 1 in insertion order. Example with tolerance 0.001: (1.0004, 2) and (0.9996, 2) both
        /// round to key (1000, 2000) and share one vertex.
        /// </summary>
        private DalleTo.Vertex Vertex(Point3D q)
        {
            var key = ((long)Math.Round(q.X/tolerance),(long)Math.Round(q.Y/tolerance));
            if (vertices.TryGetValue(key,out var old)) return old;
            var v = new DalleTo.Vertex(q.X,q.Y){Label=vertices.Count+1}; vertices.Add(key,v); polygon.Add(v); return v;
        }
        public void Edge(Point3D a, Point3D b)
        {
            token.ThrowIfCancellationRequested();
            // An edge whose ends snap to the same vertex would have zero length, so it is dropped.
            var A = Vertex(a); var B = Vertex(b); if (ReferenceEquals(A,B)) return;
            if (edges.Add(EdgeKey(A.Label,B.Label))) polygon.Add(new DalleTo.Segment(A,B,0));
            // The check runs after the add, so it fires once the distinct segment count passes
            // maximumEdges.
            if (edges.Count>maximumEdges) throw new ArgumentException("La malla es demasiado compleja. Aumente las separaciones o simplifique el contorno.");
        }
        /// <summary>
        /// Adds a vertex without constraints; MeshGrid uses this for grid nodes.
        /// </summary>
        public void Point(Point3D point) { token.ThrowIfCancellationRequested(); Vertex(point); }
        /// <summary>
        /// Joins the last point back to the first to close the loop.
        /// </summary>
        public void Loop(IReadOnlyList<Point3D> points) { for (var i=0;i<points.Count;i++) Edge(points[i],points[(i+1)%points.Count]); }
        /// <summary>
        /// Triangulates the collected plan. Returns merged points with Z set to 0 and
        /// counter-clockwise faces, without slivers or repeated vertex triples.
        /// </summary>
        public (Point3D[],Face[]) Mesh()
        {
            token.ThrowIfCancellationRequested();
            var triangulated = polygon.Triangulate(true,token,false,tolerance);
            token.ThrowIfCancellationRequested();
            // points holds the merged output vertices, cells is a hash grid of width tolerance
            // over them, and ids maps each DalleTo vertex ID to its merged index.
            var points=new List<Point3D>(); var cells=new Dictionary<(long,long),List<int>>(); var ids=new Dictionary<int,int>();
            foreach (var v in triangulated.Vertices)
            {
                token.ThrowIfCancellationRequested();
                // Z is dropped because only the plan matters here; MeshGrid and
                // ExtendBoundaryConforming compute heights afterwards.
                var q=new Point3D(v.X,v.Y,0); var qx=(long)Math.Floor(q.X/tolerance); var qy=(long)Math.Floor(q.Y/tolerance);
                var existing=-1;
                // A 3x3 block of cells of width tolerance holds every earlier point within
                // tolerance, so no closer point is missed.
                for (var dx=-1;dx<=1 && existing<0;dx++) for (var dy=-1;dy<=1 && existing<0;dy++) if (cells.TryGetValue((qx+dx,qy+dy),out var candidates))
                    foreach (var i in candidates) if (Distance2(q,points[i])<=tolerance*tolerance) { existing=i; break; }
                if (existing<0) { existing=points.Count; points.Add(q); if (!cells.TryGetValue((qx,qy),out var cell)) cells.Add((qx,qy),cell=new List<int>()); cell.Add(existing); }
                ids.Add(v.ID,existing);
            }
            var result=new List<Face>(); var keys=new HashSet<(int,int,int)>();
            foreach (var f in triangulated.Triangles)
            {
                var face=new Face(ids[f.GetVertexID(0)],ids[f.GetVertexID(1)],ids[f.GetVertexID(2)]);
                var a=points[face.A]; var b=points[face.B]; var c=points[face.C];
                var area=Cross2(a,b,c);
                var longest=Math.Sqrt(Math.Max(Distance2(a,b),Math.Max(Distance2(a,c),Distance2(b,c))));
                // Slivers are dropped when |Cross2|, twice the area, is at most tolerance times
                // the longest side, so roughly when the height is tolerance or less. Example with
                // tolerance 0.01 and longest side 10: the threshold is 0.1, so |Cross2| 0.05 is
                // dropped and 0.2 is kept.
                if (Math.Abs(area)<=tolerance*Math.Max(tolerance,longest)) continue;
                // Sorting the indices makes the key independent of winding, so a triangle that
                // coincides with another after merging is emitted once.
                var tri=new[] { face.A,face.B,face.C }; Array.Sort(tri);
                // Clockwise faces are flipped, so every returned face has positive Cross2.
                if (keys.Add((tri[0],tri[1],tri[2]))) result.Add(area>0?face:new Face(face.A,face.C,face.B));
            }
            return (points.ToArray(),result.ToArray());
        }
    }
    /// <summary>
    /// Undirected edge key with the smaller index first, shared by OffsetPlan, TrimBoundary and
    /// BoundaryLoops.
    /// </summary>
    private static (int,int) EdgeKey(int a,int b) => (Math.Min(a,b),Math.Max(a,b));
    /// <summary>
    /// The three directed edges of a face in winding order; BoundaryLoops numbers half-edges as
    /// 3*face+k from this order.
    /// </summary>
    private static IEnumerable<(int,int)> Edges(Face f) { yield return(f.A,f.B); yield return(f.B,f.C); yield return(f.C,f.A); }
    /// <summary>
    /// Peels off exterior triangles whose outer side is longer than maximum, or longer than an
    /// automatic limit when maximum is 0, and returns the remaining faces counter-clockwise. It
    /// throws if any input point would be left without a face.
    /// </summary>
    private static Face[] TrimBoundary(List<Point3D> points,Face[] input,double maximum,CancellationToken token)
    {
        if (!double.IsFinite(maximum) || maximum<0) throw new ArgumentException("El lado exterior máximo debe ser finito y mayor o igual que cero.");
        var faces=input.Select(f=>Cross2(points[f.A],points[f.B],points[f.C])>0?f:new Face(f.A,f.C,f.B)).ToArray();
        // adjacent lists the faces using each undirected edge; an edge with one owner is on the
        // boundary.
        var adjacent=new Dictionary<(int,int),List<int>>(); for (var i=0;i<faces.Length;i++) foreach (var edge in Edges(faces[i])) { var key=EdgeKey(edge.Item1,edge.Item2); if (!adjacent.TryGetValue(key,out var list)) adjacent.Add(key,list=[]); list.Add(i); }
        if (maximum==0)
        {
            // Each undirected edge is measured once and sorted; the middle entry is the median,
            // the upper one for an even count.
            var lengths=adjacent.Keys.Select(e=>Math.Sqrt(Distance2(points[e.Item1],points[e.Item2]))).Order().ToArray();
            // Example: a median edge of 10 gives a limit of 25.
            maximum=2.5*lengths[lengths.Length/2];
            var outer=Enumerable.Repeat(double.PositiveInfinity,points.Count).ToArray();
            // For each point, outer keeps the smallest longest side among its faces. Raising the
            // limit to the largest of these values ensures every point with a face keeps one face
            // whose sides all fit, and such a face is never peeled.
            foreach (var f in faces) { var len=Edges(f).Max(e=>Math.Sqrt(Distance2(points[e.Item1],points[e.Item2]))); foreach (var id in new[]{f.A,f.B,f.C}) outer[id]=Math.Min(outer[id],len); }
            maximum=Math.Max(maximum,outer.Max())*(1+1e-10);
        }
        var kept=Enumerable.Repeat(true,faces.Length).ToArray();
        // Every edge is queued once; removing a face queues its three edges again because
        // neighbouring faces may now be on the outside.
        var queue=new Queue<(int,int)>(adjacent.Keys);
        while (queue.TryDequeue(out var edge))
        {
            token.ThrowIfCancellationRequested();
            var owners=adjacent[edge].Where(i=>kept[i]).ToArray();
            // Only an edge with exactly one remaining owner is on the current outside; shared
            // edges, bare edges and edges within the limit are skipped.
            if (owners.Length!=1 || Distance2(points[edge.Item1],points[edge.Item2])<=maximum*maximum*(1+1e-10)) continue;
            var i=owners[0]; kept[i]=false;
            foreach (var next in Edges(faces[i])) queue.Enqueue(EdgeKey(next.Item1,next.Item2));
        }
        var result=faces.Where((_,i)=>kept[i]).ToArray();
        // Every input point must still belong to some face; otherwise the limit is too small for
        // the data.
        if (result.SelectMany(f=>new[]{f.A,f.B,f.C}).ToHashSet().Count!=points.Count)
            throw new ArgumentException("El lado exterior máximo deja puntos medios sin triangulación. Aumente el límite o utilice 0 (automático).");
        return result;
    }
    /// <summary>
    /// Splits a polygon by a mask whose vertices run counter-clockwise: the part inside every
    /// edge's half-plane is returned, and each part cut off outside an edge is appended to outside.
    /// Parts with fewer than three points are discarded, and an empty list is returned when nothing
    /// remains inside.
    /// </summary>
    private static List<Point3D>Partition(List<Point3D> polygon,List<Point3D> mask,List<List<Point3D>> outside)
    {
        var inside=polygon;
        for(var edge=0;edge<mask.Count && inside.Count>=3;edge++)
        {
            var a=mask[edge]; var b=mask[(edge+1)%mask.Count];
            var dx=b.X-a.X; var dy=b.Y-a.Y;
            // The line through a and b is dy*x - dx*y = c; points left of a->b, the interior side
            // of a counter-clockwise mask, give a value at most c.
            var c=dy*a.X-dx*a.Y;
            // The part to the right of this edge is outside the mask and is kept as its own piece
            // before the inside part is narrowed.
            var part=Clip(inside,-dy,dx,-c);
            if (part.Count>=3) outside.Add(part);
            inside=Clip(inside,dy,-dx,c);
        }
        return inside.Count<3?[]:inside;
    }
    /// <summary>
    /// Walks the half-edges of a consistently wound triangulation and returns each boundary as a
    /// loop of vertex indices. With counter-clockwise faces, outer loops run counter-clockwise and
    /// hole loops clockwise. It throws on edges shared by more than two faces, on neighbours whose
    /// shared edge runs the same direction, and on boundaries that do not close.
    /// </summary>
    private static List<int[]> BoundaryLoops(List<Point3D> p,Face[] faces,CancellationToken token)
    {
        // Next half-edge in the same face: 3k to 3k+1 to 3k+2 and back to 3k.
        int Next(int o) => o%3==2?o-2:o+1;
        var opposites=faces.SelectMany(Edges).ToArray();
        // oppositeOf links each interior half-edge to its twin in the neighbouring face; -1 marks
        // a boundary half-edge.
        var oppositeOf=Enumerable.Repeat(-1,opposites.Length).ToArray();
        var positions=new Dictionary<(int,int),List<int>>();
        for(var i=0;i<opposites.Length;i++)
        {
            token.ThrowIfCancellationRequested();
            var key=EdgeKey(opposites[i].Item1,opposites[i].Item2);
            if(!positions.TryGetValue(key,out var list)) positions.Add(key,list=[]);
            list.Add(i);
            if(list.Count>2) throw new ArgumentException("La triangulación tiene lados compartidos por más de dos caras.");
            if(list.Count==2)
            {
                var j=list[0];
                // Twins of consistently wound faces run in opposite directions, so equal start
                // vertices mean the faces fold over each other or differ in winding.
                if(opposites[j].Item1==opposites[i].Item1) throw new ArgumentException("La triangulación tiene caras superpuestas en el plano local.");
                oppositeOf[i]=j;
                oppositeOf[j]=i;
            }
        }
        var seen=new bool[opposites.Length];
        var loops=new List<int[]>();
        for(var start=0;start<opposites.Length;start++)
        {
            // Each loop starts from a boundary half-edge not yet visited.
            if(oppositeOf[start]>=0 || seen[start]) continue;
            var position=start; var loop=new List<int>();
            do
            {
                token.ThrowIfCancellationRequested();
                // Returning to a visited half-edge before reaching start means the walk cannot
                // close.
                if(seen[position]) throw new ArgumentException("El contorno de la triangulación no está cerrado.");
                seen[position]=true; loop.Add(opposites[position].Item1);
                var next=Next(position); var guard=0;
                // Rotates around the end vertex: from an interior half-edge, jump to its twin and
                // step to the next edge of that face until a boundary half-edge leaving the vertex
                // is found; guard caps the steps at the half-edge count.
                while(oppositeOf[next]>=0)
                {
                    next=Next(oppositeOf[next]);
                    if(++guard>opposites.Length) throw new ArgumentException("El contorno de la triangulación no es válido.");
                }
                position=next;
            } while(position!=start);
            loops.Add(loop.ToArray());
        }
        return loops;
    }
    /// <summary>
    /// Outline plus its bounding box; the box is a quick reject before exact tests.
    /// </summary>
    private sealed record PolygonMask(List<Point3D> Points,double MinX,double MinY,double MaxX,double MaxY)
    {
        public static PolygonMask Create(List<Point3D> p) => new(p,p.Min(q=>q.X),p.Min(q=>q.Y),p.Max(q=>q.X),p.Max(q=>q.Y));
        /// <summary>
        /// Boxes that only touch still count as overlapping; an empty piece never overlaps.
        /// </summary>
        public bool Overlaps(List<Point3D> p) => p.Any()&&p.Max(q=>q.X)>=MinX&&p.Min(q=>q.X)<=MaxX&&p.Max(q=>q.Y)>=MinY&&p.Min(q=>q.Y)<=MaxY;
    }
    /// <summary>
    /// Even-odd ray test: counts crossings of a ray from q toward +X. Edges with both ends on the
    /// same side of q's Y are skipped, which also keeps horizontal edges out of the division.
    /// Points exactly on an edge may land on either side.
    /// </summary>
    internal static bool PointInPolygon(Point3D q,IReadOnlyList<Point3D> polygon)
    {
        bool inside=false;
        for(int i=0,j=polygon.Count-1;i<polygon.Count;j=i++)
            if(polygon[j].Y>q.Y!=polygon[i].Y>q.Y && q.X<(polygon[i].X-polygon[j].X)*(q.Y-polygon[j].Y)/(polygon[i].Y-polygon[j].Y)+polygon[j].X)
                inside=!inside;
        return inside;
    }
    /// <summary>
    /// Keeps the part of a surface covered by the union of the limit triangles. Footprint compares
    /// faces and triangles in the surface's local plan. Below and Above compare them in world X and
    /// Y and also cut each piece by the plane of the limit triangle, keeping the part below or
    /// above it. Kept pieces are fanned into faces over merged vertices; the frame and counts are
    /// carried over.
    /// </summary>
    public static Surface ApplyLimit(Surface surface,IReadOnlyList<GalvaRo.Lines.ProjectionFace> boundary,LimitMode mode,CancellationToken token=default)
    {
        if(!Enum.IsDefined(mode)||boundary.Count==0) throw new ArgumentException("Seleccione una T3 o superficie límite válida.");
        var masks=new List<PolygonMask>();
        foreach(var item in boundary)
        {
            token.ThrowIfCancellationRequested();
            var projected=new List<Point3D>{mode==LimitMode.Footprint?surface.Coordinates.Local(item.A):item.A,
                                            mode==LimitMode.Footprint?surface.Coordinates.Local(item.B):item.B,
                                            mode==LimitMode.Footprint?surface.Coordinates.Local(item.C):item.C};
            if(projected.Any(q=>!Finite(q))) throw new ArgumentException("El límite contiene coordenadas inválidas.");
            var area=Cross2(projected[0],projected[1],projected[2]);
            // Triangles with almost no area in the comparison plane are skipped; the 1e-12
            // threshold is absolute. If every triangle is skipped the method throws.
            if(Math.Abs(area)<1e-12) continue;
            // Partition needs counter-clockwise masks, so clockwise triangles are reversed.
            if(area<0) projected.Reverse();
            masks.Add(PolygonMask.Create(projected));
        }
        if(masks.Count==0) throw new ArgumentException("El límite es perpendicular al plano de recorte. Cambie el criterio de límite.");
        var points=new List<Point3D>(); var result=new List<Face>();
        // size is the largest absolute local coordinate, at least 1, and eps scales with it.
        // Example: coordinates up to 5000 give eps 5e-6.
        var size=Math.Max(1,surface.Vertices.Select(surface.Coordinates.Local).Max(q=>Math.Max(Math.Abs(q.X),Math.Max(Math.Abs(q.Y),Math.Abs(q.Z)))));
        var eps=size*1e-9; var ids=new Dictionary<(long,long,long),int>();
        // Pieces are in local coordinates in Footprint mode and in world coordinates otherwise;
        // ToWorld returns either to world.
        Point3D ToWorld(Point3D q) => mode==LimitMode.Footprint?surface.Coordinates.World(q):q;
        // Returns an index into points. Vertices are merged when their local coordinates round to
        // the same multiples of eps on all three axes, and the stored point is in world
        // coordinates.
        int Point(Point3D q)
        {
            q=ToWorld(q);
            var local=surface.Coordinates.Local(q);
            var key=((long)Math.Round(local.X/eps),(long)Math.Round(local.Y/eps),(long)Math.Round(local.Z/eps));
            if(ids.TryGetValue(key,out var id)) return id;
            id=points.Count; ids.Add(key,id); points.Add(q); return id;
        }
        foreach(var face in surface.Faces)
        {
            token.ThrowIfCancellationRequested();
            var pieces=new List<List<Point3D>>{new(){mode==LimitMode.Footprint?surface.Coordinates.Local(surface.Vertices[face.A]):surface.Vertices[face.A],
                                                      mode==LimitMode.Footprint?surface.Coordinates.Local(surface.Vertices[face.B]):surface.Vertices[face.B],
                                                      mode==LimitMode.Footprint?surface.Coordinates.Local(surface.Vertices[face.C]):surface.Vertices[face.C]}};
            // A piece outside the mask's box passes on unchanged. Otherwise its part inside the
            // mask is emitted as faces and its outside parts pass to the next mask. Anything left
            // after the last mask is dropped, and an area covered by two masks is emitted once.
            foreach(var mask in masks)
            {
                var next=new List<List<Point3D>>();
                foreach(var piece in pieces)
                {
                    token.ThrowIfCancellationRequested();
                    if(!mask.Overlaps(piece)) next.Add(piece);
                    else
                    {
                        var inside=Partition(piece,mask.Points,next);
                        if(inside.Count>=3)
                        {
                            if(mode!=LimitMode.Footprint)
                            {
                                // The limit triangle's plane is evaluated by barycentric
                                // interpolation of its corner heights over world X and Y.
                                var a=mask.Points[0]; var b=mask.Points[1]; var c=mask.Points[2];
                                double Difference(Point3D q)
                                {
                                    var w=Weights(q,a,b,c);
                                    var difference=q.Z-(w.X*a.Z+w.Y*b.Z+w.Z*c.Z);
                                    // The sign is set so that a positive value means the side to
                                    // discard: above the plane for Below, below it for Above.
                                    return mode==LimitMode.Below?difference:-difference;
                                }
                                bool Outside(Point3D q) => Difference(q)>eps;
                                // The part on the discarded side is not lost; it goes on to the
                                // next mask, which may keep it. Negating Difference makes
                                // ClipHeight return that side.
                                if(inside.Any(Outside))
                                {
                                    var omitted=ClipHeight(inside,q=>-Difference(q));
                                    if(omitted.Count>=3) next.Add(omitted);
                                }
                                // Linear interpolation in ClipHeight is exact here because
                                // Difference is affine in the coordinates for a fixed plane.
                                inside=ClipHeight(inside,Difference);
                            }
                            // Each piece is a triangle cut by half-planes and half-spaces, so it
                            // is convex and a fan from its first vertex triangulates it.
                            for(var i=1;i<inside.Count-1;i++)
                            {
                                var a=surface.Coordinates.Local(ToWorld(inside[0])); var b=surface.Coordinates.Local(ToWorld(inside[i])); var c=surface.Coordinates.Local(ToWorld(inside[i+1]));
                                var length=Math.Sqrt(Math.Max(Distance2(a,b),Math.Max(Distance2(a,c),Distance2(b,c))));
                                // Same sliver rule as OffsetPlan.Mesh, measured in the local plan
                                // with eps.
                                if(Math.Abs(Cross2(a,b,c))<=eps*Math.Max(eps,length)) continue;
                                var A=Point(inside[0]); var B=Point(inside[i]); var C=Point(inside[i+1]);
                                // Corners that merged into one vertex would give a degenerate
                                // face.
                                if(A==B||A==C||B==C) continue;
                                result.Add(Cross2(a,b,c)>0?new(A,B,C):new(A,C,B));
                                if(result.Count>1000000) throw new ArgumentException("El recorte supera un millón de triángulos. Simplifique el límite.");
                            }
                        }
                    }
                }
                // Once no piece is left, later masks cannot add anything for this face.
                pieces=next; if(pieces.Count==0) break;
            }
        }
        if(result.Count==0) throw new ArgumentException("La T3 o superficie límite no deja ninguna parte de la capa con el criterio seleccionado.");
        return surface with{Vertices=points.ToArray(),Faces=result.ToArray()};
    }
    /// <summary>
    /// Clips a polygon to where difference is at most zero, like Clip but with any function.
    /// Crossings come from linear interpolation of the function values, so Z is interpolated as
    /// well. Example: values 2 at the previous vertex and -2 at the current one place the crossing
    /// halfway.
    /// </summary>
    private static List<Point3D> ClipHeight(List<Point3D> polygon,Func<Point3D,double> difference)
    {
        var result=new List<Point3D>();
        if(polygon.Count==0) return result;
        var previous=polygon[^1]; var previousValue=difference(previous);
        foreach(var current in polygon)
        {
            var value=difference(current);
            if((value<=0)!=(previousValue<=0)) result.Add(Add(previous,Scale(Sub(current,previous),previousValue/(previousValue-value))));
            if(value<=0) result.Add(current);
            previous=current; previousValue=value;
        }
        return result;
    }
    /// <summary>
    /// Builds an interpolation mesh for a surface. Grid nodes, the centres of complete grid cells
    /// and the surface outline are triangulated together in the local plan, kept where they fall on
    /// the surface, lifted onto it and returned in world coordinates with vertex kinds, labels,
    /// face areas and averaged normals.
    /// </summary>
    public static InterpolationResult MeshGrid(Surface source,double spacingX,double spacingY,CancellationToken token=default)
    {
        var grid=Grid(source,spacingX,spacingY,token);
        var local=source.Vertices.Select(source.Coordinates.Local).ToArray();
        var minX=local.Min(p=>p.X); var minY=local.Min(p=>p.Y); var maxX=local.Max(p=>p.X); var maxY=local.Max(p=>p.Y);
        // eps follows the larger plan extent, at least 1, and is also the OffsetPlan merge
        // tolerance.
        var scale=Math.Max(1,Math.Max(maxX-minX,maxY-minY)); var eps=scale*1e-9;
        var original=source.Faces.Select(f=>Cross2(local[f.A],local[f.B],local[f.C])>0?f:new Face(f.A,f.C,f.B)).ToArray();
        // Face hash grid over the bounding box with size bins per side, sqrt(faces/4)+1 clamped to
        // 8..128. Example: 400 faces give 11 bins per side. The steps never fall below eps, so a
        // flat extent never divides by zero.
        var size=Math.Clamp((int)Math.Sqrt(original.Length/4.0)+1,8,128); var stepX=Math.Max(eps,(maxX-minX)/size); var stepY=Math.Max(eps,(maxY-minY)/size);
        int X(double x)=>Math.Clamp((int)Math.Floor((x-minX)/stepX),0,size-1); int Y(double y)=>Math.Clamp((int)Math.Floor((y-minY)/stepY),0,size-1);
        var bins=new List<int>[size*size];
        // Each face goes into every bin its bounding box touches, so a query only needs the bin
        // holding its point.
        for(var i=0;i<original.Length;i++)
        {
            var a=local[original[i].A]; var b=local[original[i].B]; var c=local[original[i].C];
            for(var x=X(Math.Min(a.X,Math.Min(b.X,c.X)));x<=X(Math.Max(a.X,Math.Max(b.X,c.X)));x++)
            for(var y=Y(Math.Min(a.Y,Math.Min(b.Y,c.Y)));y<=Y(Math.Max(a.Y,Math.Max(b.Y,c.Y)));y++)
                (bins[y*size+x]??=[]).Add(i);
        }
        // Height of the surface at a local plan point, by barycentric interpolation in each face
        // that contains it. Slack of 1e-8 on the weights lets points on shared edges match. Two
        // matching faces must agree in height, otherwise the faces overlap in plan and it throws.
        // Returns false off the surface.
        bool Inside(Point3D q,out double z)
        {
            z=0;
            if(q.X<minX-eps||q.X>maxX+eps||q.Y<minY-eps||q.Y>maxY+eps) return false;
            var found=false;
            foreach(var i in bins[Y(q.Y)*size+X(q.X)]??[])
            {
                var f=original[i]; var a=local[f.A]; var b=local[f.B]; var c=local[f.C];
                var w=Weights(q,a,b,c);
                if(w.X<-1e-8||w.Y<-1e-8||w.Z<-1e-8) continue;
                var current=w.X*a.Z+w.Y*b.Z+w.Z*c.Z;
                if(found&&Math.Abs(current-z)>scale*1e-6) throw new ArgumentException("La capa contiene caras superpuestas en el plano local.");
                z=current; found=true;
            }
            return found;
        }
        // Every boundary loop, holes included, becomes a constraint so the mesh follows the
        // outline.
        var outer=BoundaryLoops(local.ToList(),original,token);
        var contour=new OffsetPlan(eps,token,8000000);
        Point3D P(int i)=>local[i];
        var gridNodes=new Dictionary<(int,int),Point3D>(); var centers=0;
        (Point3D[],Face[]) raw; List<Point3D> vertices; List<InterpolationVertexKind> kinds; List<int> ids1,ids2; Dictionary<int,int> map;
        // Gives a raw mesh vertex its output index on first use, lifting it onto the surface,
        // converting it to world coordinates and classifying it. Raw vertices used by no kept face
        // never receive an index.
        int ID(int id)
        {
            if(map.TryGetValue(id,out var existing)) return existing;
            var p=raw.Item1[id]; if(!Inside(p,out var z)) throw new ArgumentException("No se ha podido apoyar un vértice de la malla sobre la capa."); p.Z=z;
            existing=vertices.Count; vertices.Add(source.Coordinates.World(p)); map.Add(id,existing);
            var rawX=(p.X-minX)/spacingX; var rawY=(p.Y-minY)/spacingY;
            // rawX and rawY are grid coordinates: whole numbers at nodes and halves at cell
            // centres, within four eps in grid units. Example: spacing 10 and a point at minX+20,
            // minY+35 give rawX 2 and rawY 3.5, which is neither case, so the point is classified
            // Boundary.
            var center=Math.Abs(rawX-Math.Round(rawX))<eps/spacingX*4 && Math.Abs(rawY-Math.Round(rawY))<eps/spacingY*4;
            var boundary=Math.Abs(rawX-Math.Floor(rawX)-0.5)<eps/spacingX*4 && Math.Abs(rawY-Math.Floor(rawY)-0.5)<eps/spacingY*4;
            kinds.Add(center?InterpolationVertexKind.Grid:boundary?InterpolationVertexKind.Center:InterpolationVertexKind.Boundary);
            // Labels count up from 10 in steps of 10: the node at row 0, column 2 gets ID1 10 and
            // ID2 30.
            ids1.Add(center?(((int)Math.Round(rawY)+1)*10):0); ids2.Add(center?(((int)Math.Round(rawX)+1)*10):0);
            return existing;
        }
        foreach(var loop in outer) contour.Loop(loop.Select(P).ToList());
        foreach(var gridPoint in grid)
        {
            token.ThrowIfCancellationRequested();
            var point=source.Coordinates.Local(gridPoint);
            // Grid points are keyed by their column and row indices, recovered by rounding.
            var key=((int)Math.Round((point.X-minX)/spacingX),(int)Math.Round((point.Y-minY)/spacingY));
            gridNodes.Add(key,point);
            contour.Point(point);
        }
        foreach(var current in gridNodes)
        {
            token.ThrowIfCancellationRequested();
            var (ix,iy)=current.Key;
            // Only a node with right, upper-right and upper neighbours starts a complete cell.
            if(!(gridNodes.TryGetValue((ix+1,iy),out var n1)&&gridNodes.TryGetValue((ix+1,iy+1),out var n2)&&gridNodes.TryGetValue((ix,iy+1),out var n3))) continue;
            var center=new Point3D(minX+(ix+0.5)*spacingX,minY+(iy+0.5)*spacingY,0);
            // A cell is constrained only when its centre lies on the surface.
            if(!Inside(center,out _)) continue;
            // The bound counts grid nodes, centres so far and source vertices.
            if(grid.Length+(++centers)+local.Length>2000000) throw new ArgumentException("La malla de interpolación supera dos millones de puntos. Aumente las separaciones.");
            // The cell square and its four spokes to the centre become forced edges, splitting the
            // cell along its diagonals.
            contour.Loop([current.Value,n1,n2,n3]);
            foreach(var z in new[] { current.Value,n1,n2,n3 }) contour.Edge(center,z);
        }
        raw=contour.Mesh();
        vertices=[];kinds=[];ids1=[];ids2=[]; map=[];var faces=new List<Face>();
        foreach(var f in raw.Item2)
        {
            token.ThrowIfCancellationRequested();
            var center=Centroid(raw.Item1[f.A],raw.Item1[f.B],raw.Item1[f.C]);
            // Triangles whose plan centroid is off the surface, in holes or outside concave parts
            // of the outline, are dropped.
            if(!Inside(center,out _)) continue;
            var A=ID(f.A);var B=ID(f.B);var C=ID(f.C); faces.Add(new(A,B,C));
            if(faces.Count>4000000) throw new ArgumentException("La malla de interpolación supera cuatro millones de triángulos.");
        }
        var mesh=new Surface(source.Coordinates,vertices.ToArray(),faces.ToArray(),source.MidpointCount,source.LimitCount);
        var normals=new Point3D[vertices.Count]; var counts=new int[vertices.Count]; var areas=new double[faces.Count];
        for(var i=0;i<faces.Count;i++)
        {
            token.ThrowIfCancellationRequested();
            // The face normal is taken in world coordinates; its length is twice the face area.
            var f=faces[i]; var cross=Cross(Sub(vertices[f.B],vertices[f.A]),Sub(vertices[f.C],vertices[f.A])); var length=Math.Sqrt(Dot(cross,cross));
            if(!double.IsFinite(length)||length<=0) throw new ArgumentException("La malla contiene triángulos degenerados.");
            areas[i]=length/2; var n=Scale(cross,1/length);
            foreach(var id in new[]{f.A,f.B,f.C}) { normals[id]=Add(normals[id],n); counts[id]++; }
        }
        // Every vertex belongs to at least one face, because ID creates vertices only for kept
        // faces, so counts are never zero here.
        for(var i=0;i<normals.Length;i++) normals[i]=Scale(normals[i],1.0/counts[i]);
        return new(mesh,normals,counts,areas,kinds.ToArray(),ids1.ToArray(),ids2.ToArray());
    }
    /// <summary>
    /// Grows a counter-clockwise triangulation outward by extension in the plan and returns the
    /// grown area as triangles of local points with heights. The grown area is the union of the
    /// faces, a rectangle beyond each outer boundary edge and a 32-sided polygon around each outer
    /// boundary vertex, minus the holes. Original edges are constraints, so no new triangle crosses
    /// them. Zero extension returns the faces unchanged.
    /// </summary>
    private static List<List<Point3D>>ExtendBoundaryConforming(List<Point3D>p,Face[] faces,double extension,CancellationToken token)
    {
        var exact=faces.Select(f=>new List<Point3D>{p[f.A],p[f.B],p[f.C]}).ToList();
        if(extension==0) return exact;
        var loops=BoundaryLoops(p,faces,token);
        // With counter-clockwise faces, outer loops have positive area and hole loops negative
        // area.
        var outer=loops.Where(loop=>LoopArea(loop)>0).ToArray();
        var inner=loops.Where(loop=>LoopArea(loop)<0).ToArray();
        var boundary=outer.SelectMany(loop=>Enumerable.Range(0,loop.Length).Select(i=>(loop[i],loop[(i+1)%loop.Length]))).ToArray();
        if(boundary.Length==0) throw new ArgumentException("La triangulación no tiene un contorno exterior válido.");
        // Twice the signed area of a loop, summed as a fan from its first vertex.
        double LoopArea(int[] loop)
        {
            var sum=0.0; var first=p[loop[0]];
            for(var i=1;i<loop.Length-1;i++) sum+=Cross2(first,p[loop[i]],p[loop[i+1]]);
            return sum;
        }
        var size=Math.Max(1,p.Max(q=>Math.Max(Math.Abs(q.X),Math.Abs(q.Y)))+extension);
        var eps=size*1e-9;
        var normal=new Point3D();
        // Mean of the face unit normals weighted by plan area; its slopes continue heights beyond
        // the outline.
        foreach(var f in faces) normal=Add(normal,Scale(Unit(Cross(Sub(p[f.B],p[f.A]),Sub(p[f.C],p[f.A]))),Math.Abs(Cross2(p[f.A],p[f.B],p[f.C]))));
        // A plane with this normal satisfies z = gradientX*x + gradientY*y + constant.
        double gradientX=-normal.X/normal.Z, gradientY=-normal.Y/normal.Z;
        var masks=exact.Select(PolygonMask.Create).ToList();
        foreach(var edge in boundary)
        {
            var a=p[edge.Item1]; var b=p[edge.Item2];
            var length=Math.Sqrt(Distance2(a,b));
            // The outside of edge a->b on a counter-clockwise loop is on the right; (dy, -dx)
            // scaled to extension points that way.
            var normalOut=new Point3D((b.Y-a.Y)/length*extension,-(b.X-a.X)/length*extension,0);
            masks.Add(PolygonMask.Create(new List<Point3D>{a,Add(a,normalOut),Add(b,normalOut),b}));
        }
        foreach(var id in boundary.SelectMany(e=>new[]{e.Item1,e.Item2}).Distinct())
        {
            var circle=new List<Point3D>();
            for(var i=0;i<32;i++){ var a=2*Math.PI*i/32; circle.Add(new Point3D(p[id].X+extension*Math.Cos(a),p[id].Y+extension*Math.Sin(a),0)); }
            masks.Add(PolygonMask.Create(circle));
        }
        var exclusions=inner.Select(h=>h.Select(i=>p[i]).ToArray()).ToArray();
        // A point belongs to the grown area when it is in no hole and inside at least one mask,
        // with the bounding box tested first.
        bool Inside(Point3D q)
        {
            if(exclusions.Any(h=>PointInPolygon(q,h))) return false;
            foreach(var mask in masks)
                if(q.X>=mask.MinX-eps&&q.X<=mask.MaxX+eps&&q.Y>=mask.MinY-eps&&q.Y<=mask.MaxY+eps&&PointInPolygon(q,mask.Points)) return true;
            return false;
        }
        // First pass: triangulating all mask outlines and keeping triangles inside the union
        // yields a mesh whose boundary loops outline the union.
        var edgesOnly=new OffsetPlan(eps,token);
        foreach(var mask in masks) edgesOnly.Loop(mask.Points);
        var raw=edgesOnly.Mesh();
        var inside=raw.Item2.Where(f=>Inside(Centroid(raw.Item1[f.A],raw.Item1[f.B],raw.Item1[f.C]))).ToArray();
        if(inside.Length==0) throw new ArgumentException("La extensión no deja una superficie válida.");
        var rawLoops=BoundaryLoops(raw.Item1.ToList(),inside,token);
        // Second pass: the original edges and the union outline, without the internal mask edges,
        // give the final triangulation.
        var contour=new OffsetPlan(eps,token);
        foreach(var f in faces) foreach(var edge in Edges(f)) contour.Edge(p[edge.Item1],p[edge.Item2]);
        foreach(var loop in rawLoops) contour.Loop(loop.Select(i=>raw.Item1[i]).ToArray());
        var mesh=contour.Mesh();
        var final=mesh.Item2.Where(f=>Inside(Centroid(mesh.Item1[f.A],mesh.Item1[f.B],mesh.Item1[f.C]))).ToArray();
        // Heights come from Elevation because OffsetPlan.Mesh returns flat points.
        var elevated=mesh.Item1.Select(q=>new Point3D(q.X,q.Y,Elevation(q))).ToArray();
        var result=final.Select(f=>new List<Point3D>{elevated[f.A],elevated[f.B],elevated[f.C]}).ToList();
        if(result.Count>1000000) throw new ArgumentException("La extensión supera un millón de triángulos.");
        return result;
        // Height at a plan point: linear interpolation inside an original face; outside, a blend
        // of mean-slope planes, each through the nearest point on one outer boundary edge.
        double Elevation(Point3D q)
        {
            foreach(var f in faces)
            {
                var a=p[f.A]; var b=p[f.B]; var c=p[f.C];
                var w=Weights(q,a,b,c);
                if(w.X>=-1e-9 && w.Y>=-1e-9 && w.Z>=-1e-9) return w.X*a.Z+w.Y*b.Z+w.Z*c.Z;
            }
            var best=double.MaxValue;var values=new List<(double,double,double)>();
            foreach(var edge in boundary)
            {
                // The projection parameter t is clamped to the segment, and the nearest point's Z
                // is interpolated with it.
                var a=p[edge.Item1]; var b=p[edge.Item2]; var ab=Sub(b,a); var lengthSquared=Distance2(a,b);
                var t=Math.Clamp(((q.X-a.X)*ab.X+(q.Y-a.Y)*ab.Y)/lengthSquared,0.0,1.0);
                var nearest=Add(a,Scale(ab,t)); var distance=Distance2(q,nearest);
                // A point on the outline takes the outline height directly.
                if(distance<=eps*eps) return nearest.Z;
                best=Math.Min(best,distance);
                // Each entry holds the squared distance, the constant term of the mean-slope plane
                // through the nearest point, and the edge length.
                values.Add((distance,nearest.Z-gradientX*nearest.X-gradientY*nearest.Y,Math.Sqrt(lengthSquared)));
            }
            var numerator=0.0;var denominator=0.0;
            foreach(var value in values)
            {
                // distance and best are squared, so the weight is the edge length times a factor
                // that falls with the fourth power of relative distance. Example: squared
                // distances 1 and 4 give factors 1 and 1/16.
                var weight=Math.Pow(best/value.Item1,2)*value.Item3;
                // numerator sums the weights and denominator the weighted constants, so
                // denominator/numerator is their weighted mean.
                numerator+=weight;denominator+=weight*value.Item2;
            }
            return gradientX*q.X+gradientY*q.Y+denominator/numerator;
        }
    }
    /// <summary>
    /// Triangle as three indices into a point list; several methods check its winding with Cross2.
    /// </summary>
    public readonly record struct Face(int A,int B,int C);
    /// <summary>
    /// Local takes dot products with the axes after subtracting Origin; World rebuilds the point
    /// from the axes, which undoes Local when the axes are orthonormal, as FitFrame makes them.
    /// </summary>
    public sealed record Frame(Point3D Origin,Point3D X,Point3D Y,Point3D Normal)
    {
        public Point3D Local(Point3D p) { var d=Sub(p,Origin); return new(Dot(d,X),Dot(d,Y),Dot(d,Normal)); }
        public Point3D World(Point3D p) => Add(Origin,Add(Scale(X,p.X),Add(Scale(Y,p.Y),Scale(Normal,p.Z))));
    }
    /// <summary>
    /// A triangulated layer: world Vertices, Faces indexing them, and the Coordinates frame used
    /// for plan work. MidpointCount and LimitCount carry the numbers of zone points and absent-hole
    /// limit points.
    /// </summary>
    public sealed record Surface(Frame Coordinates,Point3D[] Vertices,Face[] Faces,int MidpointCount,int LimitCount);
    public enum LimitMode { Footprint, Below, Above }
    /// <summary>
    /// Plan centroid; Z is 0 because callers only test it in the plan.
    /// </summary>
    private static Point3D Centroid(Point3D a, Point3D b, Point3D c) => new(a.X/3+b.X/3+c.X/3,a.Y/3+b.Y/3+c.Y/3,0);
    private static Point3D Add(Point3D a,Point3D b)=>new(a.X+b.X,a.Y+b.Y,a.Z+b.Z);
    private static Point3D Sub(Point3D a,Point3D b)=>new(a.X-b.X,a.Y-b.Y,a.Z-b.Z);
    private static Point3D Scale(Point3D a,double t)=>new(a.X*t,a.Y*t,a.Z*t);
    private static double Dot(Point3D a,Point3D b)=>a.X*b.X+a.Y*b.Y+a.Z*b.Z;
    private static Point3D Cross(Point3D a,Point3D b)=>new(a.Y*b.Z-a.Z*b.Y,a.Z*b.X-a.X*b.Z,a.X*b.Y-a.Y*b.X);
    private static Point3D Unit(Point3D a)=>Scale(a,1/Math.Sqrt(Dot(a,a)));
    private static bool Finite(Point3D p)=>double.IsFinite(p.X)&&double.IsFinite(p.Y)&&double.IsFinite(p.Z);
    /// <summary>
    /// Twice the signed plan area of a, b, c, positive when they run counter-clockwise. Example:
    /// (0,0), (1,0), (0,1) gives 1.
    /// </summary>
    private static double Cross2(Point3D a,Point3D b,Point3D c)=>(b.X-a.X)*(c.Y-a.Y)-(b.Y-a.Y)*(c.X-a.X);
    /// <summary>
    /// Fits a plane by principal components: the covariance matrix is diagonalised with Jacobi
    /// rotations, the centroid becomes the origin and the eigenvector of the smallest eigenvalue
    /// becomes the normal. The result is a right-handed orthonormal frame whose X axis is world X,
    /// or world Y, projected onto the plane.
    /// </summary>
    public static Frame FitFrame(IReadOnlyList<Point3D> points)
    {
        if (points.Count<3 || points.Any(p=>!Finite(p))) throw new ArgumentException("Se necesitan al menos tres puntos medios válidos.");
        var centroid=points.Aggregate(new Point3D(),(s,p)=>Add(s,Scale(p,1.0/points.Count)));
        var m=new double[3,3]; var v=new double[3,3];
        foreach (var p0 in points)
        {
            var p=Sub(p0,centroid);
            var c=new[]{p.X,p.Y,p.Z};
            for(var i=0;i<3;i++)for(var j=0;j<3;j++) m[i,j]+=c[i]*c[j]/points.Count;
        }
        for(var i=0;i<3;i++)v[i,i]=1;
        for(var iteration=0;iteration<40;iteration++)
        {
            var p=0;var q=1;
            // Each iteration zeroes the largest off-diagonal entry; v accumulates the rotations,
            // so its columns become the eigenvectors.
            for(var i=0;i<3;i++)for(var j=i+1;j<3;j++) if(Math.Abs(m[i,j])>Math.Abs(m[p,q])){p=i;q=j;}
            // Stops once that entry is negligible next to the trace, after 40 iterations at most.
            if(Math.Abs(m[p,q])<=1e-14*Math.Max(1,Math.Abs(m[0,0])+Math.Abs(m[1,1])+Math.Abs(m[2,2]))) break;
            var angle=0.5*Math.Atan2(2*m[p,q],m[q,q]-m[p,p]); var c=Math.Cos(angle); var s=Math.Sin(angle);
            var pp=m[p,p];var qq=m[q,q];var pq=m[p,q];
            for(var i=0;i<3;i++) if(i!=p && i!=q){var ip=m[i,p];var iq=m[i,q];m[p,i]=m[i,p]=c*ip-s*iq;m[q,i]=m[i,q]=s*ip+c*iq;}
            m[p,p]=c*c*pp-2*c*s*pq+s*s*qq;m[q,q]=s*s*pp+2*c*s*pq+c*c*qq;m[q,p]=m[p,q]=0;
            for(var i=0;i<3;i++){ var vp=v[i,p]; var vq=v[i,q]; v[i,p]=c*vp-s*vq; v[i,q]=s*vp+c*vq; }
        }
        var order=Enumerable.Range(0,3).OrderBy(k=>m[k,k]).ToArray();
        // A middle eigenvalue near zero next to the largest means the points lie along one line.
        if(m[order[1],order[1]]<=Math.Max(1e-16,m[order[2],order[2]]*1e-12)) throw new ArgumentException("Los puntos medios están alineados; no definen una superficie.");

        var index=order[0];
        var normal=Unit(new Point3D(v[0,index],v[1,index],v[2,index]));
        // The sign is set so the dominant component, checked as Z, then Y, then X, is positive; a
        // near-horizontal layer gets a normal with positive Z.
        if((Math.Abs(normal.Z)>0.5?normal.Z:Math.Abs(normal.Y)>0.5?normal.Y:normal.X)<0) normal=Scale(normal,-1);
        // The seed must not be nearly parallel to the normal, or its projection onto the plane
        // would be tiny.
        var seed=Math.Abs(normal.X)<0.9?new Point3D(1,0,0):new Point3D(0,1,0);
        var x=Unit(Sub(seed,Scale(normal,Dot(seed,normal))));
        // Y = normal × X keeps the frame right-handed, so X × Y equals the normal.
        return new(centroid,x,Unit(Cross(normal,x)),normal);
    }
    /// <summary>
    /// Takes the label points of every interval named zone, case-insensitively, from the active
    /// holes, fits the frame, triangulates the points in plan and trims long outer edges, then
    /// extends the result. Active holes without the zone become absent holes when useAbsentHoles is
    /// true.
    /// </summary>
    public static Surface Generate(IReadOnlyList<Sondeo> holes,string zone,double extension,bool useAbsentHoles=true,CancellationToken token=default,double maximumOuterEdge=0,IReadOnlyList<GalvaRo.Lines.ProjectionFace>? boundary=null,LimitMode limitMode=LimitMode.Footprint)
    {
        // A blank zone is rejected with the same message as a bad extension.
        if (string.IsNullOrWhiteSpace(zone)||!double.IsFinite(extension)||extension<0) throw new ArgumentException("La extensión debe ser finita y mayor o igual que cero.");
        var points=new List<Point3D>(); var absent=new List<Sondeo>();
        var zones=new SondeoGroup{ZoneSelection=SondeoZoneSelection.All};
        foreach (var h in holes.Where(h=>h.Active))
        {
            token.ThrowIfCancellationRequested();
            var intervals=(h.Zonas??[]).Where(z=>string.Equals(SondeoZoneDisplay.Name(z),zone,StringComparison.OrdinalIgnoreCase)).ToArray();
            if (intervals.Length==0) { absent.Add(h); continue; }
            var matches=new SondeoZoneDisplay(h,zones).Zones.Where(z=>string.Equals(z.Name,zone,StringComparison.OrdinalIgnoreCase)).ToArray();
            // Named intervals and displayed zones must match one to one on From and To; otherwise
            // the hole is rejected.
            if (intervals.Length != matches.Length || intervals.Any(r => !matches.Any(m => m.From == r.Desde && m.To == r.Hasta))) throw new ArgumentException($"El sondeo {h.Nombre} tiene intersecciones fuera de trayectoria.");
            points.AddRange(matches.Select(m=>m.LabelPoint));
        }
        var frame=FitFrame(points); var local=points.Select(frame.Local).ToList();
        var size=Math.Max(1,local.Max(p=>Math.Max(Math.Abs(p.X),Math.Abs(p.Y))));
        var eps=size*1e-9;
        // Hash grid with cells of width eps; any earlier point within eps sits in the 3x3 block,
        // so every near duplicate is found before insertion.
        var cells=new Dictionary<(long,long),List<Point3D>>();
        foreach (var p in local)
        {
            token.ThrowIfCancellationRequested();
            var ix=(long)Math.Floor(p.X/eps); var iy=(long)Math.Floor(p.Y/eps);
            for (var dx=-1;dx<=1;dx++) for (var dy=-1;dy<=1;dy++)
                if (cells.TryGetValue((ix+dx,iy+dy),out var neighbours) && neighbours.Any(q=>Distance2(p,q)<=eps*eps)) throw new ArgumentException("Hay puntos medios superpuestos en el plano local; la capa no es una superficie unívoca.");
            if (!cells.TryGetValue((ix,iy),out var cell)) cells.Add((ix,iy),cell=[]);
            cell.Add(p);
        }
        var faces=TrimBoundary(local,Triangulate(local,token),maximumOuterEdge,token);
        // Vertices stay in the same order as local, so the face indices remain valid.
        return Extend(new Surface(frame,points.ToArray(),faces,points.Count,0),extension,useAbsentHoles?absent:[],token,boundary,limitMode);
    }
    /// <summary>
    /// The bare trimmed triangulation, still run through Extend, which validates the faces and
    /// merges coincident vertices.
    /// </summary>
    public static Surface Initial(IReadOnlyList<Sondeo> holes,string zone,double maximumOuterEdge=0,CancellationToken token=default)
        => Generate(holes,zone,0,useAbsentHoles:false,token,maximumOuterEdge);
    /// <summary>
    /// Validates a surface's faces, grows it by extension, removes the plan region nearer to each
    /// absent hole's crossing of the local plane than to every source vertex, and optionally
    /// applies a limit. Vertices are rebuilt from the pieces, merged on an eps plan grid and
    /// returned in world coordinates.
    /// </summary>
    public static Surface Extend(Surface source,double extension,IReadOnlyList<Sondeo>? absentHoles=null,CancellationToken token=default,IReadOnlyList<GalvaRo.Lines.ProjectionFace>? boundary=null,LimitMode limitMode=LimitMode.Footprint)
    {
        token.ThrowIfCancellationRequested();
        if (!double.IsFinite(extension)||extension<0) throw new ArgumentException("La extensión debe ser finita y mayor o igual que cero.");
        var frame=source.Coordinates; var basePoints=source.Vertices.Select(frame.Local).ToList();
        if(basePoints.Count<3||source.Faces.Length==0||basePoints.Any(p=>!Finite(p))) throw new ArgumentException("La triangulación no contiene una capa válida.");
        var size=Math.Max(1,basePoints.Max(p=>Math.Max(Math.Abs(p.X),Math.Abs(p.Y)))); var eps=size*1e-9;
        var logicalFaces=new List<Face>();var orientations=new HashSet<(int,int,int)>();
        foreach(var face in source.Faces)
        {
            token.ThrowIfCancellationRequested();
            if(face.A<0||face.B<0||face.C<0||face.A>=basePoints.Count||face.B>=basePoints.Count||face.C>=basePoints.Count) throw new ArgumentException("La triangulación contiene índices inválidos.");
            var area=Cross2(basePoints[face.A],basePoints[face.B],basePoints[face.C]);
            if(Math.Abs(area)<=eps*eps) throw new ArgumentException("La triangulación contiene caras degeneradas o perpendiculares al plano local.");
            var logicalIndices=new[]{face.A,face.B,face.C}; Array.Sort(logicalIndices);
            // Repeated index triples are dropped whatever their winding, and kept faces are made
            // counter-clockwise, as ExtendBoundaryConforming and BoundaryLoops require.
            if(orientations.Add((logicalIndices[0],logicalIndices[1],logicalIndices[2]))) logicalFaces.Add(area>0?face:new Face(face.A,face.C,face.B));
        }
        var mesh=ExtendBoundaryConforming(basePoints,logicalFaces.ToArray(),extension,token);
        // Limit points are where active absent holes cross the local plane; holes that never cross
        // give null and are left out.
        var restricted=(absentHoles??[]).Where(h=>h.Active).Select(h=>LimitPoint(h,frame)).OfType<Point3D>().ToArray();
        foreach(var p in restricted) if(basePoints.Any(q=>Distance2(p,q)<=eps*eps)) throw new ArgumentException("Un sondeo sin zona coincide con un punto medio en el plano local. Revise los límites.");
        var resultVertices=new List<Point3D>(); var resultFaces=new List<Face>(); var resultKeys=new Dictionary<(long,long),int>();
        // Merges by plan X and Y rounded to eps; Z plays no part, so the first height stored at a
        // position is kept.
        int Point(Point3D p)
        {
            var key=((long)Math.Round(p.X/eps),(long)Math.Round(p.Y/eps));
            if(resultKeys.TryGetValue(key,out var existing)) return existing;
            existing=resultVertices.Count; resultKeys.Add(key,existing); resultVertices.Add(frame.World(p)); return existing;
        }
        foreach(var triangle in mesh)
        {
            token.ThrowIfCancellationRequested();
            var pieces=new List<List<Point3D>>{triangle};
            // Pieces are narrowed one limit point at a time; the output for one point is the input
            // for the next.
            foreach(var n in restricted)
            {
                var next=new List<List<Point3D>>();
                foreach(var piece in pieces)
                {
                    var remaining=piece;
                    foreach(var b in basePoints)
                    {
                        token.ThrowIfCancellationRequested();
                        // A*x + B*y = C is the line of points equally far from b and n. Points
                        // with A*x + B*y <= C are at least as close to n as to b.
                        var A=2*(b.X-n.X); var B=2*(b.Y-n.Y); var C=b.X*b.X+b.Y*b.Y-n.X*n.X-n.Y*n.Y;
                        // The part closer to b is kept; the part closer to n is clipped again
                        // against the next base point.
                        var omitted=Clip(remaining,-A,-B,-C); if(omitted.Count>=3) next.Add(omitted);
                        // What is left after every base point is closer to n than to all of them,
                        // its plan Voronoi cell, and is discarded; once it is empty the remaining
                        // clips are skipped.
                        remaining=Clip(remaining,A,B,C); if(remaining.Count<3) break;
                    }
                }
                pieces=next;
                if(pieces.Count>100000) throw new ArgumentException("Demasiados límites para esta superficie.");
            }
            // Pieces are convex, so a fan from the first vertex triangulates them.
            foreach(var piece in pieces)
                for(var i=1;i<piece.Count-1;i++)
                {
                    var length=Math.Sqrt(Math.Max(Distance2(piece[0],piece[i]),Math.Max(Distance2(piece[0],piece[i+1]),Distance2(piece[i],piece[i+1]))));
                    if(Math.Abs(Cross2(piece[0],piece[i],piece[i+1]))<=eps*Math.Max(eps,length)) continue;
                    var A=Point(piece[0]); var B=Point(piece[i]); var C=Point(piece[i+1]);
                    if(A==B||A==C||B==C) continue;
                    resultFaces.Add(Cross2(piece[0],piece[i],piece[i+1])>0?new(A,B,C):new(A,C,B));
                    if(resultFaces.Count>1000000) throw new ArgumentException("La superficie supera un millón de triángulos.");
                }
        }
        if(resultFaces.Count==0) throw new ArgumentException("Los límites no dejan una superficie válida.");
        var result=new Surface(frame,resultVertices.ToArray(),resultFaces.ToArray(),source.MidpointCount,restricted.Length);
        return boundary is null?result:ApplyLimit(result,boundary,limitMode,token);
    }
    /// <summary>
    /// Returns where the hole's polyline, in local coordinates, first crosses the fitted plane at Z
    /// = 0, or null when there are fewer than two finite points or no crossing. Example: segment
    /// ends at Z -2 and 2 give the midpoint.
    /// </summary>
    private static Point3D? LimitPoint(Sondeo h,Frame frame)
    {
        var p=(h.Puntos3D??[]).Where(Finite).Select(frame.Local).ToArray();
        if(p.Length<2) return null;
        for(var i=1;i<p.Length;i++)
        {
            var a=p[i-1]; var b=p[i];
            // A non-positive product detects a sign change or a touch; requiring different Z keeps
            // the division defined.
            if(a.Z*b.Z<=0&&a.Z!=b.Z) return Add(a,Scale(Sub(b,a),-a.Z/(b.Z-a.Z)));
        }
        return null;
    }
    /// <summary>
    /// Sutherland–Hodgman clip against one half-plane, keeping points with a*x + b*y - d &lt;= 0.
    /// Crossings are interpolated on all three coordinates, so heights follow the edge.
    /// </summary>
    private static List<Point3D> Clip(List<Point3D> polygon,double a,double b,double d)
    {
        var result=new List<Point3D>();
        if(polygon.Count==0) return result;
        var previous=polygon[^1]; var pv=a*previous.X+b*previous.Y-d;
        foreach(var current in polygon)
        {
            var cv=a*current.X+b*current.Y-d;
            if((cv<=0)!=(pv<=0)) result.Add(Add(previous,Scale(Sub(current,previous),pv/(pv-cv))));
            if(cv<=0) result.Add(current);
            previous=current;pv=cv;
        }
        return result;
    }
    /// <summary>
    /// Delaunay triangulation of the plan points; face indices follow the order of p.
    /// </summary>
    private static Face[] Triangulate(List<Point3D> p,CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        var tin=new Delaunator(p.Select(q=>(IPoint)new XY{X=q.X,Y=q.Y}).ToArray());
        token.ThrowIfCancellationRequested();
        return Enumerable.Range(0,tin.Triangles.Length/3).Select(i=>new Face(tin.Triangles[3*i],tin.Triangles[3*i+1],tin.Triangles[3*i+2])).ToArray();
    }
    /// <summary>
    /// Minimal IPoint adapter carrying plan coordinates into Delaunator.
    /// </summary>
    private sealed class XY : IPoint { public double X {get;set;} public double Y {get;set;} }
    /// <summary>
    /// Barycentric weights of p from ratios of signed plan areas; all three are non-negative
    /// exactly when p is inside or on the triangle, which must have non-zero plan area. Example: a
    /// triangle's centroid gets one third each.
    /// </summary>
    private static Point3D Weights(Point3D p,Point3D a,Point3D b,Point3D c)
    {
        var scale=Cross2(a,b,c);
        var wa=Cross2(p,b,c)/scale;
        var wb=Cross2(a,p,c)/scale;
        return new(wa,wb,1-wa-wb);
    }
    private static double Distance2(Point3D a,Point3D b)=>(a.X-b.X)*(a.X-b.X)+(a.Y-b.Y)*(a.Y-b.Y);
    /// <summary>
    /// Samples the surface on a regular local grid anchored at its plan minimum. Each node inside a
    /// face gets that face's interpolated height and is returned in world coordinates, ordered by
    /// column then row; nodes outside every face are omitted.
    /// </summary>
    public static Point3D[] Grid(Surface surface,double spacingX,double spacingY,CancellationToken token=default)
    {
        if(!double.IsFinite(spacingX)||!double.IsFinite(spacingY)||spacingX<=0||spacingY<=0)
            throw new ArgumentException("Las separaciones locales X e Y deben ser positivas y finitas.");
        var local=surface.Vertices.Select(surface.Coordinates.Local).ToArray();
        if(local.Length<3||local.Any(q=>!Finite(q))) throw new ArgumentException("La superficie no tiene coordenadas válidas.");
        double minX=local.Min(q=>q.X),minY=local.Min(q=>q.Y),maxX=local.Max(q=>q.X),maxY=local.Max(q=>q.Y);
        // Example: an X range of 95 with spacing 10 gives ceil(9.5)+1 = 11 columns, covering 0 to
        // 100.
        double columns=Math.Ceiling((maxX-minX)/spacingX)+1,rows=Math.Ceiling((maxY-minY)/spacingY)+1;
        if(!double.IsFinite(columns*rows)||columns*rows>2000000)
            throw new ArgumentException("La malla supera dos millones de posiciones. Aumente las separaciones.");
        var values=new Dictionary<(int,int),Point3D>(); long checks=0;
        foreach(var f in surface.Faces)
        {
            token.ThrowIfCancellationRequested();
            var a=local[f.A]; var b=local[f.B]; var c=local[f.C];
            var scale=Cross2(a,b,c);
            var dotA=Dot(Sub(b,a),Sub(b,a)); var dotB=Dot(Sub(c,a),Sub(c,a));
            var denominator=Math.Sqrt(dotA*dotB);
            // Twice the plan area must exceed 1e-12 times the product of the 3D lengths of the two
            // sides from a, which refuses faces standing nearly perpendicular to the plane.
            if(Math.Abs(scale)<=1e-12*denominator)
                throw new ArgumentException("La superficie contiene caras perpendiculares al plano local. Seleccione una capa sin pliegues superpuestos.");
            // Node range of the face's bounding box, with 1e-8 slack in grid units so nodes on the
            // box edge are included, clamped to the grid.
            int X(double m)=>Math.Max(0,(int)Math.Ceiling((m-minX)/spacingX-1e-8));
            int Xe(double m)=>Math.Min((int)columns-1,(int)Math.Floor((m-minX)/spacingX+1e-8));
            int Y(double m)=>Math.Max(0,(int)Math.Ceiling((m-minY)/spacingY-1e-8));
            int Ye(double m)=>Math.Min((int)rows-1,(int)Math.Floor((m-minY)/spacingY+1e-8));
            int x0=X(Math.Min(a.X,Math.Min(b.X,c.X))),x1=Xe(Math.Max(a.X,Math.Max(b.X,c.X)));
            int y0=Y(Math.Min(a.Y,Math.Min(b.Y,c.Y))),y1=Ye(Math.Max(a.Y,Math.Max(b.Y,c.Y)));
            // checks counts the node tests over all faces, hit or not, to bound the total work.
            checks+=(long)(x1-x0+1)*(y1-y0+1);
            if(checks>100000000) throw new ArgumentException("Demasiadas comprobaciones de malla. Aumente las separaciones.");
            for(var ix=x0;ix<=x1;ix++) for(var iy=y0;iy<=y1;iy++)
            {
                // Cancellation is polled only when iy is a multiple of 256, keeping the inner loop
                // cheap.
                if((iy&0xff)==0) token.ThrowIfCancellationRequested();
                var xy=new Point3D(minX+ix*spacingX,minY+iy*spacingY,0);
                var w=Weights(xy,a,b,c);
                if(w.X<-1e-9||w.Y<-1e-9||w.Z<-1e-9) continue;
                xy.Z=w.X*a.Z+w.Y*b.Z+w.Z*c.Z;
                // A node on a shared edge is reached from both faces; the heights must agree
                // within 1e-6 of the plan size, or the faces overlap in plan.
                if(values.TryGetValue((ix,iy),out var old))
                {
                    if(Math.Abs(surface.Coordinates.Local(old).Z-xy.Z)>1e-6*Math.Max(1,maxX-minX+maxY-minY))
                        throw new ArgumentException("La capa tiene caras superpuestas en el plano local; no define una malla unívoca.");
                }
                else values.Add((ix,iy),surface.Coordinates.World(xy));
            }
        }
        if(values.Count==0) throw new ArgumentException("La malla no contiene puntos. Reduzca las separaciones.");
        return values.OrderBy(k=>k.Key.Item1).ThenBy(k=>k.Key.Item2).Select(k=>k.Value).ToArray();
    }
}
