/*
 * Finds where two triangle meshes cross and splits both meshes along those crossings. Each mesh is
 * validated and turned into faces with unit normals and bounding boxes. The second mesh goes into
 * a bounding-box tree, and each face of the first is tested against the tree's candidate faces to
 * get intersection segments. Calculate stores each segment on both faces, retriangulates every cut
 * face in its own plane, and groups the triangles into parts that meet only across uncut edges. A
 * tolerance derived from the coordinate span drives the welding, plane and overlap tests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GarmeRen;
using DalleTo;

namespace GalvaRo.Surfaces;

public static class MeshIntersections
{
    /// <summary>
    /// Asks for at most one pair, so no further pairs are tested once one is found. Coplanar
    /// overlapping faces still raise CoplanarOverlap from the pair test instead of returning false.
    /// </summary>
    public static bool HasTransverseIntersections(Source first, Source second, CancellationToken token=default)
        =>FindTransverseIntersections(first,second,1,token).Length!=0;

    /// <summary>
    /// Returns up to maximum pairs of face indices (first mesh, second mesh) whose triangles cross
    /// along a segment longer than eps, grouped by first-mesh face. Unlike Calculate, an empty mesh
    /// yields an empty array instead of an exception.
    /// </summary>
    public static (int First,int Second)[] FindTransverseIntersections(Source first, Source second, int maximum=256, CancellationToken token=default)
    {
        token.ThrowIfCancellationRequested();
        if(maximum<1)throw new ArgumentOutOfRangeException(nameof(maximum));
        if(first.Faces.Length==0||second.Faces.Length==0)return [];
        Face[] a=Read(first,token),b=Read(second,token);
        Point3D origin=a[0].P[0];
        // Scale is the largest per-axis distance of any vertex in either mesh from the first
        // vertex of the first mesh. Eps is scale times 1E-10 but never below 1E-7, so a span of
        // 1000 gives 1E-7 and a span of 1E6 gives 1E-4.
        double scale=(new[]{a,b}).SelectMany(f=>f).SelectMany(f=>f.P).Max(p=>Math.Max(Math.Abs(p.X-origin.X),Math.Max(Math.Abs(p.Y-origin.Y),Math.Abs(p.Z-origin.Z))));
        double eps=Math.Max(1E-7,scale*1E-10);
        Node root=Build(b,Enumerable.Range(0,b.Length).ToArray(),token);
        List<(int,int)> result=[];
        for(int i=0;i<a.Length&&result.Count<maximum;i++)
        {
            token.ThrowIfCancellationRequested();
            // The count is rechecked inside the callback because one traversal can report several
            // crossing candidates after the limit is reached.
            Visit(root,a[i],b,eps,j=>{if(result.Count<maximum&&Intersect(a[i],b[j],eps).HasValue)result.Add((i,j));},token);
        }
        return result.ToArray();
    }

    /// <summary>
    /// Throws NoIntersection when no pair crosses and TooComplex above the segment or per-face cut
    /// limits. Validation and coplanar errors from the helpers propagate. Progress runs from 0 to
    /// 40 during the pair search, then reports 70, 95 and 100 after the later stages.
    /// </summary>
    public static Result Calculate(Source first,Source second,CancellationToken token=default,IProgress<int>progress=null)
    {
        token.ThrowIfCancellationRequested();
        var a=Read(first,token);
        var b=Read(second,token);
        var each=a.Concat(b).SelectMany(f=>f.P).ToArray();
        var origin=each[0];
        double scale=each.Max(p=>Math.Max(Math.Abs(p.X-origin.X),Math.Max(Math.Abs(p.Y-origin.Y),Math.Abs(p.Z-origin.Z))));
        double eps=Math.Max(1E-7,scale*1E-10);
        var root=Build(b,Enumerable.Range(0,b.Length).ToArray(),token);
        var lines=new List<Cut>();
        for(int i=0;i<a.Length;i++)
        {
            token.ThrowIfCancellationRequested();
            Visit(root,a[i],b,eps,j=>
            {
                var ij=Intersect(a[i],b[j],eps);if(ij is not Cut cut)return;
                // The same Cut is recorded on both faces, so Split retriangulates each mesh along
                // identical segment endpoints.
                a[i].Cuts.Add(cut);b[j].Cuts.Add(cut);lines.Add(cut);
                if(lines.Count>2000000||a[i].Cuts.Count>10000||b[j].Cuts.Count>10000)throw new ArgumentException("TooComplex");
            },token);
            if ((i&127)==0)progress?.Report((int)(40.0*i/a.Length));
        }
        if(lines.Count==0)throw new ArgumentException("NoIntersection");
        Surface one=Split(first,a,eps,token);progress?.Report(70);
        Surface two=Split(second,b,eps,token);progress?.Report(95);
        // Endpoints are welded so adjacent cuts share points. A segment that collapses to one
        // point, or repeats an earlier pair in either direction, is dropped.
        var weld=new Weld(eps,origin);
        HashSet<(int,int)> seen=[];
        List<LineSegment> segments=[];
        foreach(var cut in lines)
        {
            token.ThrowIfCancellationRequested();
            int x=weld.Add(cut.A),y=weld.Add(cut.B);
            if(x!=y&&seen.Add(Key(x,y)))segments.Add(new(){StartPoint=weld.Points[x],EndPoint=weld.Points[y]});
        }
        progress?.Report(100);
        return new(one,two,segments.ToArray());
    }

    /// <summary>
    /// Intersection segment between one face of each mesh, in world coordinates.
    /// </summary>
    private readonly record struct Cut(Point3D A,Point3D B);
    /// <summary>
    /// Working copy of an input triangle: vertex positions, unit normal, axis-aligned bounds, and
    /// the cuts collected during Calculate. Original lets untouched faces be emitted unchanged and
    /// lets cut pieces inherit the triangle's fields.
    /// </summary>
    private sealed class Face
    {
        public required Triangle Original;
        public required Point3D[] P;
        public required Point3D Normal;
        public Point3D Min,Max;
        public readonly List<Cut> Cuts=[];
    }
    /// <summary>
    /// Tree node over second-mesh face indices. A node with a null Left is a leaf, and only leaves
    /// hold Faces, at most 12 of them.
    /// </summary>
    private sealed class Node
    {
        public Point3D Min,Max;
        public int[] Faces=[];
        public Node Left,Right;
    }
    /// <summary>
    /// Merges points closer than eps into one index, using a grid of cubes of side eps measured
    /// from origin. Any point within eps of p lies in p's cube or one of its 26 neighbors. A new
    /// point takes the next index in Points, so indices stay stable.
    /// </summary>
    private sealed class Weld
    {
        private double eps;private Point3D origin;
        public readonly List<Point3D> Points;
        private readonly Dictionary<(long,long,long),List<int>> buckets;
        public Weld(double eps,Point3D origin){this.eps=eps;this.origin=origin;Points=[];buckets=[];}
        public int Add(Point3D p)
        {
            var d=Sub(p,origin);
            long i=(long)Math.Floor(d.X/eps),j=(long)Math.Floor(d.Y/eps),k=(long)Math.Floor(d.Z/eps);
            // The first stored point within eps wins, not necessarily the nearest. With eps 0.1
            // and origin at zero, (0.25,0,0) falls in cell (2,0,0) and (0.31,0,0) in (3,0,0); they
            // merge because they are 0.06 apart.
            for(int a=-1;a<=1;a++)for(int b=-1;b<=1;b++)for(int c=-1;c<=1;c++)
                if(buckets.TryGetValue((i+a,j+b,k+c),out var old))foreach(int id in old)if(Length(Sub(Points[id],p))<=eps)return id;
            int n=Points.Count;Points.Add(p);
            if(!buckets.TryGetValue((i,j,k),out var list))buckets.Add((i,j,k),list=[]);
            list.Add(n);return n;
        }
    }
    /// <summary>
    /// Throws EmptySource for a mesh without faces. Throws InvalidGeometry for an out-of-range
    /// index, a non-finite coordinate, or a cross product no longer than 1E-18.
    /// </summary>
    private static Face[] Read(Source source,CancellationToken token)
    {
        if(source.Faces.Length==0)throw new ArgumentException("EmptySource");
        var data=new Face[source.Faces.Length];
        for(int i=0;i<data.Length;i++)
        {
            token.ThrowIfCancellationRequested();
            var f=source.Faces[i];var ids=new []{f.V0,f.V1,f.V2};
            if(ids.Any(id=>id<0||id>=source.Vertices.Length))throw new ArgumentException("InvalidGeometry");
            var p=ids.Select(id=>source.Vertices[id].Position).ToArray();
            if(p.Any(q=>!double.IsFinite(q.X)||!double.IsFinite(q.Y)||!double.IsFinite(q.Z)))throw new ArgumentException("InvalidGeometry");
            var n=Cross(Sub(p[1],p[0]),Sub(p[2],p[0]));double len=Length(n);if(len<=1E-18)throw new ArgumentException("InvalidGeometry");
            data[i]=new(){Original=f,P=p,Normal=Scale(n,1/len),Min=new(p.Min(q=>q.X),p.Min(q=>q.Y),p.Min(q=>q.Z)),Max=new(p.Max(q=>q.X),p.Max(q=>q.Y),p.Max(q=>q.Z))};
        }
        return data;
    }
    /// <summary>
    /// Each node's box encloses its faces' boxes. Sets of more than 12 faces are sorted by their
    /// first vertex's coordinate on the box's longest axis and halved at the median. Every call
    /// sorts its own array from ToArray or a range slice. With 13 faces the halves hold 6 and 7, so
    /// neither is empty.
    /// </summary>
    private static Node Build(Face[] faces,int[] ids,CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        var n=new Node(){Min=new(ids.Min(i=>faces[i].Min.X),ids.Min(i=>faces[i].Min.Y),ids.Min(i=>faces[i].Min.Z)),Max=new(ids.Max(i=>faces[i].Max.X),ids.Max(i=>faces[i].Max.Y),ids.Max(i=>faces[i].Max.Z))};
        if(ids.Length<=12){n.Faces=ids;return n;}
        var d=Sub(n.Max,n.Min);int axis=d.X>=d.Y&&d.X>=d.Z?0:d.Y>=d.Z?1:2;
        Array.Sort(ids,(i,j)=>Coordinate(faces[i].P[0],axis).CompareTo(Coordinate(faces[j].P[0],axis)));
        int mid=ids.Length/2;n.Left=Build(faces,ids[..mid],token);n.Right=Build(faces,ids[mid..],token);return n;
    }
    private static double Coordinate(Point3D p,int axis)=>axis==0?p.X:axis==1?p.Y:p.Z;
    /// <summary>
    /// Box [a,b] and box [c,d] count as overlapping when they overlap on all three axes after
    /// widening by eps, so touching boxes count too.
    /// </summary>
    private static bool Overlap(Point3D a,Point3D b,Point3D c,Point3D d,double eps)=>a.X<=d.X+eps&&b.X>=c.X-eps&&a.Y<=d.Y+eps&&b.Y>=c.Y-eps&&a.Z<=d.Z+eps&&b.Z>=c.Z-eps;
    /// <summary>
    /// Descends only into nodes whose box overlaps the face's box. Hit receives each leaf face
    /// whose own box overlaps, and decides whether the pair really intersects.
    /// </summary>
    private static void Visit(Node n,Face face,Face[] other,double eps,Action<int> hit,CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        if(!Overlap(face.Min,face.Max,n.Min,n.Max,eps))return;
        if(n.Left is not null){Visit(n.Left,face,other,eps,hit,token);Visit(n.Right,face,other,eps,hit,token);return;}
        foreach(int id in n.Faces)if(Overlap(face.Min,face.Max,other[id].Min,other[id].Max,eps))hit(id);
    }
    /// <summary>
    /// Returns null when the triangles miss, or meet only in a point or a segment no longer than
    /// eps. The length of the cross product of the two unit normals is the sine of the angle
    /// between the planes.
    /// </summary>
    private static Cut? Intersect(Face a,Face b,double eps)
    {
        var direction=Cross(a.Normal,b.Normal);double scale=Length(direction);
        if(scale<1E-10)
        {
            // For nearly parallel planes, any vertex of a farther than eps from b's plane means no
            // crossing. Otherwise the faces are coplanar: a shared area above eps squared throws
            // CoplanarOverlap, and edge or point contact returns null.
            if(a.P.Any(p=>Math.Abs(Dot(Sub(p,b.P[0]),b.Normal))>eps))return null;
            if(CoplanarOverlap(a,b,eps))throw new ArgumentException("CoplanarOverlap");
            return null;
        }
        // Pa is where a meets b's plane and pb is where b meets a's plane. Both lie on the planes'
        // common line, and each needs at least two distinct points.
        var pa=PlaneSection(a,b.P[0],b.Normal,eps);var pb=PlaneSection(b,a.P[0],a.Normal,eps);
        if(pa.Count<2||pb.Count<2)return null;
        direction=Scale(direction,1/scale);var origin=pa[0];
        // Both chords are projected onto the line from pa[0], and the segment is the overlap of
        // their intervals. For example, chords over [0,4] and [1,6] give the segment from 1 to 4
        // along direction.
        double mn=Math.Max(pa.Min(p=>Dot(Sub(p,origin),direction)),pb.Min(p=>Dot(Sub(p,origin),direction)));
        double mx=Math.Min(pa.Max(p=>Dot(Sub(p,origin),direction)),pb.Max(p=>Dot(Sub(p,origin),direction)));
        if(mx-mn<=eps)return null;
        return new(Add(origin,Scale(direction,mn)),Add(origin,Scale(direction,mx)));
    }
    /// <summary>
    /// Collects vertices within eps of the plane, plus interpolated points on edges whose ends lie
    /// strictly on opposite sides. Points within eps of one already collected are skipped, so the
    /// list holds zero to three points.
    /// </summary>
    private static List<Point3D> PlaneSection(Face f,Point3D origin,Point3D normal,double eps)
    {
        var points=new List<Point3D>();
        for(int i=0;i<3;i++)
        {
            var a=f.P[i];var b=f.P[(i+1)%3];
            double da=Dot(Sub(a,origin),normal),db=Dot(Sub(b,origin),normal);
            if(Math.Abs(da)<=eps)AddUnique(a);
            // The crossing lies at da/(da-db) along the edge. Distances 2 and -1 put it two thirds
            // of the way from a to b.
            if(da>eps&&db<-eps||da<-eps&&db>eps)AddUnique(Add(a,Scale(Sub(b,a),da/(da-db))));
        }
        return points;
        void AddUnique(Point3D p){if(!points.Any(q=>Length(Sub(q,p))<=eps))points.Add(p);}
    }
    /// <summary>
    /// Maps a to 2D coordinates in its own plane and clips it against each edge of b in turn. The
    /// area of what remains decides the result.
    /// </summary>
    private static bool CoplanarOverlap(Face a,Face b,double eps)
    {
        var u=Unit(Sub(a.P[1],a.P[0]));var v=Cross(a.Normal,u);
        (double x,double y)Plane(Point3D p){var d=Sub(p,a.P[0]);return(Dot(d,u),Dot(d,v));}
        var clip=a.P.Select(Plane).ToList();var other=b.P.Select(Plane).ToArray();
        // S fixes b's orientation, so points inside b score nonnegative against every edge
        // whichever way b winds.
        double s=Math.Sign(CrossPlane(other[0],other[1],other[2]));
        for(int i=0;i<3&&clip.Count>0;i++)
        {
            var next=new List<(double x,double y)>();var p=other[i];var q=other[(i+1)%3];
            for(int j=0;j<clip.Count;j++)
            {
                var current=clip[j];var after=clip[(j+1)%clip.Count];
                // A vertex on the inner side or on the edge is kept. When the step to the next
                // vertex crosses strictly, the crossing at r/(r-n) is added.
                double r=s*CrossPlane(p,q,current),n=s*CrossPlane(p,q,after);
                if(r>=0)next.Add(current);
                if(r>0&&n<0||r<0&&n>0)
                {
                    double t=r/(r-n);
                    next.Add((current.x+(after.x-current.x)*t,current.y+(after.y-current.y)*t));
                }
            }
            clip=next;
        }
        // The fan sum is twice the clipped polygon's area.
        double area=0;for(int i=1;i+1<clip.Count;i++)area+=Math.Abs(CrossPlane(clip[0],clip[i],clip[i+1]));
        return area>eps*eps;
    }
    /// <summary>
    /// Twice the signed area of triangle x,y,z; positive when z lies left of the direction from x
    /// to y.
    /// </summary>
    internal static double CrossPlane((double x,double y)x,(double x,double y)y,(double x,double y)z)=>(y.x-x.x)*(z.y-x.y)-(y.y-x.y)*(z.x-x.x);
    public sealed record Source(TriVertex[] Vertices,Triangle[] Faces);
    /// <summary>
    /// Output mesh: one vertex array shared by all parts, parts ordered by total area, largest
    /// first.
    /// </summary>
    public sealed record Surface(TriVertex[] Vertices,Triangle[][] Parts);
    public sealed record Result(Surface First,Surface Second,LineSegment[] Lines);

    /// <summary>
    /// Source corners are welded into ids, so faces sharing an edge agree on its key. Cut endpoints
    /// lying on an edge are registered there for every face that uses it. Output vertices are not
    /// shared across source faces, so grouping relies on the welded ids.
    /// </summary>
    private static Surface Split(Source source,Face[] faces,double eps,CancellationToken token)
    {
        var weld=new Weld(eps,faces[0].P[0]);
        int[][] ids=faces.Select(f=>f.P.Select(weld.Add).ToArray()).ToArray();
        var edgePoints=new Dictionary<(int,int),HashSet<int>>();
        // Every source edge gets an empty set first, so the lookups below never miss.
        for(int i=0;i<faces.Length;i++)for(int j=0;j<3;j++)edgePoints.TryAdd(Key(ids[i][j],ids[i][(j+1)%3]),[]);
        for(int i=0;i<faces.Length;i++)
        {
            token.ThrowIfCancellationRequested();
            foreach(var cut in faces[i].Cuts)foreach(var p in new[]{cut.A,cut.B})
            {
                int id=weld.Add(p);
                // An endpoint at a corner lies on two edges and is registered on each.
                for(int j=0;j<3;j++)if(OnSegment(p,faces[i].P[j],faces[i].P[(j+1)%3],eps))
                    edgePoints[Key(ids[i][j],ids[i][(j+1)%3])].Add(id);
            }
        }
        var vertices=new List<TriVertex>();var triangles=new List<Triangle>();var triangleIds=new List<int[]>();
        var constraints=new HashSet<(int,int)>();
        for(int fi=0;fi<faces.Length;fi++)
        {
            token.ThrowIfCancellationRequested();
            var face=faces[fi];var origin=face.P[0];
            if(face.Cuts.Count==0 && Enumerable.Range(0,3).All(j=>edgePoints[Key(ids[fi][j],ids[fi][(j+1)%3])].Count==0))
            {
                // Unintersected source triangles can never be replaced by
                // rounded reconstruction or dropped as slivers.
                var exact=face.Original;
                int first=vertices.Count;
                vertices.Add(source.Vertices[exact.V0]);
                vertices.Add(source.Vertices[exact.V1]);
                vertices.Add(source.Vertices[exact.V2]);
                exact.V0=first;exact.V1=first+1;exact.V2=first+2;
                triangles.Add(exact);
                triangleIds.Add(ids[fi]);
                continue;
            }
            var u=Unit(Sub(face.P[1],origin));var v=Cross(face.Normal,u);
            var polygon=new Polygon();
            var locals=new Dictionary<int,Vertex>();
            // Adds each welded point to the polygon once, with coordinates along u and v from the
            // face's first corner.
            var local=(int id)=>
            {
                if(locals.TryGetValue(id,out var existing))return existing;
                var d=Sub(weld.Points[id],origin);var created=new Vertex(Dot(d,u),Dot(d,v));locals.Add(id,created);
                polygon.Add(created);return created;
            };
            var constraintLabels=new Dictionary<(int,int),int>();
            // When an edge piece and a cut coincide, the higher label 2 wins. Pairs that welding
            // made zero-length are skipped.
            void Keep(int x,int y,int label)
            {
                if(x==y)return;var key=Key(x,y);constraintLabels[key]=Math.Max(label,constraintLabels.GetValueOrDefault(key));local(x);local(y);
            }
            // Keep every source edge, with all known cut points, so independently
            // split neighbors generate identical vertices on their common edge.
            for(int i=0;i<3;i++)
            {
                int a=ids[fi][i],b=ids[fi][(i+1)%3];
                var d=Sub(weld.Points[b],weld.Points[a]);double Along(int id)=>Dot(Sub(weld.Points[id],weld.Points[a]),d);
                // Along projects onto the unnormalized edge vector, which is enough to order the
                // points from a to b. Consecutive pairs become label-1 constraints.
                var ordered=edgePoints[Key(a,b)].Append(a).Append(b).Distinct().OrderBy(Along).ToArray();
                for(int j=1;j<ordered.Length;j++)Keep(ordered[j-1],ordered[j],1);
            }
            foreach(var cut in face.Cuts)Keep(weld.Add(cut.A),weld.Add(cut.B),2);
            foreach(var item in constraintLabels)polygon.Add(new Segment(local(item.Key.Item1),local(item.Key.Item2),item.Value));
            var mesh=polygon.Triangulate(false,token,true,eps);
            token.ThrowIfCancellationRequested();
            var map=new Dictionary<int,(int output,int exact)>();
            var exactA=Sub(face.P[1],origin);var exactB=Sub(face.P[2],origin);
            // P1 lies on the u axis at (area,0), and P2 sits at (cross,height).
            double area=Dot(exactA,u), cross=Dot(exactB,u), height=Dot(exactB,v);
            foreach(var vertex in mesh.Vertices)
            {
                var p=Add(origin,Add(Scale(u,vertex.X),Scale(v,vertex.Y)));
                // Welding back into 3D gives points from neighboring faces on a shared edge the
                // same exact id and position.
                int exact=weld.Add(p);
                // Solving x = t*area + s*cross and y = s*height gives the weights (1-t-s, t, s)
                // for DataValue. A vertex at P2 gives s=1, t=0 and takes V2's value.
                double s=vertex.Y/height,t=(vertex.X-cross*s)/area;
                var original=face.Original;
                float data=(float)((1-t-s)*source.Vertices[original.V0].DataValue+
                                   t*source.Vertices[original.V1].DataValue+
                                   s*source.Vertices[original.V2].DataValue);
                map.Add(vertex.ID,(vertices.Count,exact));
                vertices.Add(new(weld.Points[exact],0,data));
            }
            // Label-2 segments come from cuts. Their welded keys stop the grouping below from
            // joining triangles across them.
            foreach(var s in mesh.Segments)if(s.Label==2)constraints.Add(Key(map[s.GetVertex(0).ID].exact,map[s.GetVertex(1).ID].exact));
            double actual=0;
            foreach(var raw in mesh.Triangles)
            {
                var tri=face.Original;var id=new[]{0,1,2}.Select(j=>map[raw.GetVertexID(j)]).ToArray();
                tri.V0=id[0].output;tri.V1=id[1].output;tri.V2=id[2].output;
                var n=Cross(Sub(vertices[tri.V1].Position,vertices[tri.V0].Position),Sub(vertices[tri.V2].Position,vertices[tri.V0].Position));
                // Winding is flipped to match the source normal, with the welded ids swapped
                // alongside.
                if(Dot(n,face.Normal)<0)(tri.V1,tri.V2,id[1],id[2])=(tri.V2,tri.V1,id[2],id[1]);
                // Pieces whose doubled area is at most eps squared are dropped, and the rest add
                // their doubled area to actual.
                double area3=Length(n);if(area3<=eps*eps)continue;
                actual+=area3;triangles.Add(tri);triangleIds.Add(id.Select(x=>x.exact).ToArray());
            }
            double expected=Length(Cross(exactA,exactB));
            // The pieces must sum to the source triangle's doubled area within the larger of 1E-7
            // relative and 4*eps times the perimeter plus 10*eps squared. Otherwise
            // PartitionFailed carries diagnostics in Data.
            double worst=4*eps*(Length(exactA)+Length(exactB)+Length(Sub(exactA,exactB)))+eps*eps*10;
            if(Math.Abs(actual-expected)>Math.Max(expected*1E-7,worst))
                throw new ArgumentException("PartitionFailed")
                {Data={
                    ["Face"]=fi,["ExpectedArea"]=expected,["ActualArea"]=actual,["Tolerance"]=eps,
                    ["Cuts"]=face.Cuts.Count,["LocalVertices"]=locals.Count,
                    ["OriginalVertices"]=string.Join(";",face.P.Select(p=>$"{p.X:R},{p.Y:R},{p.Z:R}"))}};
            if(triangles.Count>2000000)throw new ArgumentException("TooComplex");
        }
        var parents=Enumerable.Range(0,triangles.Count).ToArray();
        // Union-find with path halving.
        int Find(int x){for(;parents[x]!=x;x=parents[x])parents[x]=parents[parents[x]];return x;}
        var dictionary=new Dictionary<(int,int),int>();
        for(int i=0;i<triangles.Count;i++)
        {
            token.ThrowIfCancellationRequested();
            for(int j=0;j<3;j++)
            {
                var key=Key(triangleIds[i][j],triangleIds[i][(j+1)%3]);
                if(constraints.Contains(key))continue;
                // Triangles sharing an uncut welded edge are joined. Each key remembers the first
                // triangle seen with it, so all later ones join that triangle.
                if(dictionary.TryGetValue(key,out int other))parents[Find(i)]=Find(other);else dictionary.Add(key,i);
            }
        }
        // Parts are sorted by the summed cross-product length of their triangles.
        var surfaces=Enumerable.Range(0,triangles.Count).GroupBy(Find).Select(g=>g.Select(i=>triangles[i]).ToArray())
            .OrderByDescending(p=>p.Sum(f=>Length(Cross(Sub(vertices[f.V1].Position,vertices[f.V0].Position),Sub(vertices[f.V2].Position,vertices[f.V0].Position))))).ToArray();
        return new(vertices.ToArray(),surfaces);

    }
    /// <summary>
    /// The parameter t may overshoot either end by eps/length. A segment no longer than eps is
    /// treated as the point a.
    /// </summary>
    private static bool OnSegment(Point3D p,Point3D a,Point3D b,double eps)
    {
        var ab=Sub(b,a);double length=Length(ab);
        if(length<=eps)return Length(Sub(p,a))<=eps;
        double t=Dot(Sub(p,a),ab)/(length*length);
        return t>=-eps/length&&t<=1+eps/length&&Length(Sub(p,Add(a,Scale(ab,Math.Clamp(t,0,1)))))<=eps;
    }
    /// <summary>
    /// Orders the pair so each undirected edge has one key.
    /// </summary>
    private static (int,int)Key(int a,int b)=>a<b?(a,b):(b,a);
    private static Point3D Add(Point3D a,Point3D b)=>new(a.X+b.X,a.Y+b.Y,a.Z+b.Z);
    private static Point3D Sub(Point3D a,Point3D b)=>new(a.X-b.X,a.Y-b.Y,a.Z-b.Z);
    private static Point3D Scale(Point3D a,double s)=>new(a.X*s,a.Y*s,a.Z*s);
    private static double Dot(Point3D a,Point3D b)=>a.X*b.X+a.Y*b.Y+a.Z*b.Z;
    private static Point3D Cross(Point3D a,Point3D b)=>new(a.Y*b.Z-a.Z*b.Y,a.Z*b.X-a.X*b.Z,a.X*b.Y-a.Y*b.X);
    private static double Length(Point3D a)=>Math.Sqrt(Dot(a,a));
    private static Point3D Unit(Point3D a)=>Scale(a,1/Length(a));
}
