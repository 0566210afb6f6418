/*
 * Rebuilds a triangle mesh so its edges approach a target length while staying within a set
 * distance of the input surface. Remesh first audits the input with GeometryCleanup and rejects
 * any defect, then repeats four stages: split long edges, collapse short ones, flip edges to
 * improve triangle shape, and slide vertices tangentially. The face list changes in each stage, so
 * Topology is rebuilt before every stage. A ProjectionIndex over the cleaned input answers
 * nearest-point queries, which are used both to reproject vertices and to bound deviation. After
 * the loop the mesh is compacted, may be Taubin-smoothed, is checked again for deviation, topology
 * and volume, and has its scalar data resampled.
 */
using GalvaRo.Cleanup;
using GarmeRen;

namespace GalvaRo.Surfaces;

public static class IsotropicRemesher
{
    static Point3D Add(Point3D a,Point3D b)=>new(a.X+b.X,a.Y+b.Y,a.Z+b.Z);
    static Point3D Sub(Point3D a,Point3D b)=>new(a.X-b.X,a.Y-b.Y,a.Z-b.Z);
    static Point3D Mul(Point3D a,double s)=>new(a.X*s,a.Y*s,a.Z*s);
    static double Dot(Point3D a,Point3D b)=>a.X*b.X+a.Y*b.Y+a.Z*b.Z;
    static Point3D Cross(Point3D a,Point3D b)=>new(a.Y*b.Z-a.Z*b.Y,a.Z*b.X-a.X*b.Z,a.X*b.Y-a.Y*b.X);
    static double Length(Point3D a)=>Math.Sqrt(Dot(a,a));
    /// <summary>
    /// Orders the endpoints so that (3,1) and (1,3) give the same edge key.
    /// </summary>
    static(int,int) Key(int a,int b)=>a<b?(a,b):(b,a);
    static int[] Ids(Triangle t)=>[t.V0,t.V1,t.V2];
    static IEnumerable<(int,int)> Edges(Triangle t)
    {
        yield return Key(t.V0,t.V1);yield return Key(t.V1,t.V2);yield return Key(t.V2,t.V0);
    }
    /// <summary>
    /// The normal is not normalised: its length is twice the triangle's area, and its direction
    /// follows the V0→V1→V2 winding.
    /// </summary>
    static Point3D Normal(IReadOnlyList<TriVertex> v,Triangle t)=>Cross(Sub(v[t.V1].Position,v[t.V0].Position),Sub(v[t.V2].Position,v[t.V0].Position));
    /// <summary>
    /// Only the three corner indices are reassigned, so Marca, LayerLink, colour and smoothing
    /// group are taken from the template face.
    /// </summary>
    static Triangle Face(Triangle template,int a,int b,int c)
    {
        template.V0=a;template.V1=b;template.V2=c;return template;
    }
    /// <summary>
    /// Computes 4√3·area divided by the sum of squared edge lengths, because |a×b| is twice the
    /// area. An equilateral triangle with side s gives 4√3·(√3/4)s²/3s² = 1, and a degenerate
    /// triangle gives 0.
    /// </summary>
    static double Quality(IReadOnlyList<TriVertex> v,Triangle t)
    {
        var a=Sub(v[t.V1].Position,v[t.V0].Position);var b=Sub(v[t.V2].Position,v[t.V0].Position);
        return 2*Math.Sqrt(3)*Length(Cross(a,b))/(Dot(a,a)+Dot(b,b)+Dot(Sub(a,b),Sub(a,b)));
    }
    /// <summary>
    /// Adjacency for one face list: edge key to incident face indices, vertex neighbours, faces
    /// around each vertex, and boundary flags. It becomes stale as soon as faces change.
    /// </summary>
    sealed class Topology
    {
        public readonly Dictionary<(int,int),List<int>> Edges=new();public readonly HashSet<int>[] Neighbours;
        public readonly List<int>[] Faces;public readonly bool[] Boundary;
        public Topology(int count,IReadOnlyList<Triangle> faces,CancellationToken token)
        {
            Neighbours=Enumerable.Range(0,count).Select(_=>new HashSet<int>()).ToArray();
            Faces=Enumerable.Range(0,count).Select(_=>new List<int>()).ToArray();Boundary=new bool[count];
            for(var i=0;i<faces.Count;i++)
            {
                // Checks for cancellation once every 4096 faces.
                if((i&4095)==0)token.ThrowIfCancellationRequested();
                foreach(var v in Ids(faces[i]))Faces[v].Add(i);
                foreach(var e in IsotropicRemesher.Edges(faces[i]))
                {
                    if(!Edges.TryGetValue(e,out var f))Edges[e]=f=[];f.Add(i);Neighbours[e.Item1].Add(e.Item2);Neighbours[e.Item2].Add(e.Item1);
                }
            }
            // An edge with a single incident face is open, so both of its endpoints count as
            // boundary vertices.
            foreach(var(e,f) in Edges)if(f.Count==1)Boundary[e.Item1]=Boundary[e.Item2]=true;
        }
        /// <summary>
        /// A vertex is pinned if it lies on a feature edge, and also if it is on the boundary when
        /// boundary preservation is requested.
        /// </summary>
        public bool[] Pins(HashSet<(int,int)> features,bool boundary)
        {
            var result=boundary?(bool[])Boundary.Clone():new bool[Boundary.Length];
            foreach(var(a,b) in features){result[a]=true;result[b]=true;}
            return result;
        }
        /// <summary>
        /// Walks the faces around each vertex, moving between faces that share an edge through that
        /// vertex. If some incident faces are never reached, the vertex joins separate fans (for
        /// example, two cones touching at a tip), and the mesh is rejected.
        /// </summary>
        public void ValidateFans(IReadOnlyList<Triangle> faces,CancellationToken token)
        {
            for(var vertex=0;vertex<Faces.Length;vertex++)
            {
                if((vertex&4095)==0)token.ThrowIfCancellationRequested();
                if(Faces[vertex].Count==0)continue;
                var rest=Faces[vertex].ToHashSet();var stack=new Queue<int>();var start=Faces[vertex][0];rest.Remove(start);stack.Enqueue(start);
                while(stack.TryDequeue(out var current))foreach(var other in Ids(faces[current]).Where(v=>v!=vertex))
                    foreach(var next in Edges[Key(vertex,other)])if(rest.Remove(next))stack.Enqueue(next);
                if(rest.Count>0)throw new ArgumentException("NeedsCleanup");
            }
        }
    }
    /// <summary>
    /// Bounding-box tree over the faces. Each node covers a contiguous slice [Start, Start+Count)
    /// of order, a permutation of face indices, and nodes with eight faces or fewer are leaves.
    /// </summary>
    sealed class ProjectionIndex
    {
        sealed class Node{public Point3D Min;public Point3D Max;public Node? Left,Right;public int Start,Count;}
        readonly Point3D[] points;readonly float[] scalars;readonly Triangle[] faces;readonly int[] order;readonly Node root;
        public ProjectionIndex(IReadOnlyList<TriVertex> vertices,IReadOnlyList<Triangle> input,CancellationToken token)
        {
            points=vertices.Select(v=>v.Position).ToArray();scalars=vertices.Select(v=>v.DataValue).ToArray();faces=input.ToArray();order=Enumerable.Range(0,faces.Length).ToArray();
            root=Build(0,order.Length,token);
        }
        /// <summary>
        /// Interpolates the vertex scalars at the closest surface point using clamped barycentric
        /// weights from the 2×2 Gram system. For a hit at the midpoint of V0–V1, x=½, y=0 and z=½,
        /// which gives the average of the two scalars. A face with zero area returns the V0 value.
        /// </summary>
        public float Scalar(Point3D p)
        {
            var hit=Nearest(p);var face=faces[hit.Face];var a=points[face.V0];var b=Sub(points[face.V1],a);var c=Sub(points[face.V2],a);var r=Sub(hit.Point,a);
            var d00=Dot(b,b);var d11=Dot(c,c);var d01=Dot(b,c);var denom=d00*d11-d01*d01;if(denom<=0)return scalars[face.V0];
            var x=Math.Clamp((d11*Dot(r,b)-d01*Dot(r,c))/denom,0,1);var y=Math.Clamp((d00*Dot(r,c)-d01*Dot(r,b))/denom,0,1);var z=Math.Max(0,1-x-y);
            return (float)((scalars[face.V0]*z+scalars[face.V1]*x+scalars[face.V2]*y)/(z+x+y));
        }
        Node Build(int start,int count,CancellationToken token)
        {
            token.ThrowIfCancellationRequested();var min=new Point3D(double.MaxValue,double.MaxValue,double.MaxValue);var max=Mul(min,-1);
            for(var i=start;i<start+count;i++)foreach(var id in Ids(faces[order[i]])){var p=points[id];min=new(Math.Min(min.X,p.X),Math.Min(min.Y,p.Y),Math.Min(min.Z,p.Z));max=new(Math.Max(max.X,p.X),Math.Max(max.Y,p.Y),Math.Max(max.Z,p.Z));}
            var node=new Node{Min=min,Max=max,Start=start,Count=count};if(count<=8)return node;
            // Splits along the longest box axis at the median. Centre sums the three corners
            // without dividing, which keeps the same ordering as the centroid.
            var size=Sub(max,min);var axis=size.X>=size.Y&&size.X>=size.Z?0:(size.Y>=size.Z?1:2);
            double Centre(int id){var f=faces[id];var c=Add(Add(points[f.V0],points[f.V1]),points[f.V2]);return axis==0?c.X:axis==1?c.Y:c.Z;}
            Array.Sort(order,start,count,Comparer<int>.Create((a,b)=>Centre(a).CompareTo(Centre(b))));
            var half=count/2;node.Left=Build(start,half,token);node.Right=Build(start+half,count-half,token);return node;
        }
        /// <summary>
        /// Branch-and-bound search in which best holds a squared distance. Bound is the squared
        /// distance from p to a box and is zero when p is inside it. The nearer child is visited
        /// first so that farther boxes are pruned sooner.
        /// </summary>
        public(Point3D Point,double Distance,int Face) Nearest(Point3D p)
        {
            var best=double.MaxValue;Point3D point=default;var face=0;
            double Bound(Node n){var dx=Math.Max(n.Min.X-p.X,Math.Max(0,p.X-n.Max.X));var dy=Math.Max(n.Min.Y-p.Y,Math.Max(0,p.Y-n.Max.Y));var dz=Math.Max(n.Min.Z-p.Z,Math.Max(0,p.Z-n.Max.Z));return dx*dx+dy*dy+dz*dz;}
            void Visit(Node n)
            {
                if(Bound(n)>best)return;
                if(n.Left is not null){
                    var first=n.Left;var second=n.Right!;if(Bound(first)>Bound(second)){var t=second;second=first;first=t;}
                    Visit(first);Visit(second);return;
                }
                for(var i=n.Start;i<n.Start+n.Count;i++)
                {
                    var fi=order[i];var f=faces[fi];var q=Closest(p,points[f.V0],points[f.V1],points[f.V2]);var d=Sub(p,q);var distance=Dot(d,d);
                    if(distance<best){best=distance;point=q;face=fi;}
                }
            }
            Visit(root);return(point,Math.Sqrt(best),face);
        }
        /// <summary>
        /// Finds the closest point on triangle abc by testing, in turn, the regions of vertex a,
        /// vertex b, edge ab, vertex c, edge ac and edge bc. Otherwise the point projects inside
        /// the triangle and is returned through barycentric weights vb and vc.
        /// </summary>
        static Point3D Closest(Point3D p,Point3D a,Point3D b,Point3D c)
        {
            var ab=Sub(b,a);var ac=Sub(c,a);var ap=Sub(p,a);var d1=Dot(ab,ap);var d2=Dot(ac,ap);
            if(d1<=0&&d2<=0)return a;
            var bp=Sub(p,b);var d3=Dot(ab,bp);var d4=Dot(ac,bp);if(d3>=0&&d4<=d3)return b;
            var vc=d1*d4-d3*d2;if(vc<=0&&d1>=0&&d3<=0)return Add(a,Mul(ab,d1/(d1-d3)));
            var cp=Sub(p,c);var d5=Dot(ab,cp);var d6=Dot(ac,cp);if(d6>=0&&d5<=d6)return c;
            var vb=d5*d2-d1*d6;if(vb<=0&&d2>=0&&d6<=0)return Add(a,Mul(ac,d2/(d2-d6)));
            var va=d3*d6-d5*d4;if(va<=0&&d4-d3>=0&&d5-d6>=0)return Add(b,Mul(Sub(c,b),(d4-d3)/((d4-d3)+(d5-d6))));
            var denom=1/(va+vb+vc);return Add(a,Add(Mul(ab,vb*denom),Mul(ac,vc*denom)));
        }
    }
    /// <summary>
    /// TargetLength and MaxDeviation are measured in the mesh's own units, and FeatureAngle is in
    /// degrees.
    /// </summary>
    public sealed record Options(double TargetLength,double MaxDeviation,int Iterations=5,bool PreserveBoundary=true,
        bool PreserveFeatures=true,double FeatureAngle=45,bool Adaptive=false,int Smoothing=0,
        double MaxVolumeChangePercent=2,int MaxFaces=1000000);
    public sealed record Statistics(int Faces,int Vertices,int Components,int BoundaryEdges,double MeanQuality,
        double MinAngle,double MinEdge,double MaxEdge,double Area,double? Volume);
    public sealed record Result(TriVertex[] Vertices,Triangle[] Triangles,Statistics Before,Statistics After,
        double SampledDeviation,int Splits,int Collapses,int Flips,bool SmoothingLimited);
    public static Result Remesh(TriVertex[] inputVertices,Triangle[] inputFaces,Options options,CancellationToken token=default,
        IProgress<int>? progress=null)
    {
        // Accepted ranges: positive finite TargetLength, non-negative MaxDeviation, 1–20
        // iterations, 0–10 smoothing steps, FeatureAngle in (0,180], non-negative volume percent,
        // and MaxFaces between 4 and 2,000,000.
        if(!double.IsFinite(options.TargetLength)||options.TargetLength<=0||!double.IsFinite(options.MaxDeviation)||options.MaxDeviation<0||
           options.Iterations<1||options.Iterations>20||options.Smoothing<0||options.Smoothing>10||!double.IsFinite(options.FeatureAngle)||
           options.FeatureAngle<=0||options.FeatureAngle>180||!double.IsFinite(options.MaxVolumeChangePercent)||options.MaxVolumeChangePercent<0||
           options.MaxFaces is<4 or>2000000)throw new ArgumentException("InvalidParameters");
        token.ThrowIfCancellationRequested();
        if(inputFaces.Length==0)throw new ArgumentException("EmptySource");
        if(inputFaces.Length>options.MaxFaces)throw new ArgumentException("TooComplex");
        // Used only as an audit. If any defect count is non-zero, the mesh is refused rather than
        // repaired.
        var original=GeometryCleanup.CleanMesh(inputVertices,inputFaces,new(0,true,false,false),token);
        if(original.Invalid+original.Degenerate+original.Duplicates+original.NonManifoldEdges+original.OrientationConflicts+original.Intersections>0)
            throw new ArgumentException("NeedsCleanup");
        // Positions are shifted so that the first cleaned vertex sits at the origin. They are
        // shifted back just before the result is returned.
        var before=Stats(original,token);var origin=original.Vertices[0].Position;
        var vertices=original.Vertices.Select(v=>{v.Position=Sub(v.Position,origin);return v;}).ToList();var faces=original.Triangles.ToList();
        var topology=new Topology(vertices.Count,faces,token);topology.ValidateFans(faces,token);var features=new HashSet<(int,int)>();
        var sizes=Enumerable.Repeat(options.TargetLength,faces.Count).ToArray();
        // Only edges shared by exactly two faces are examined. An edge whose faces differ in any
        // attribute always becomes a feature, while a sharp dihedral angle makes it a feature only
        // when PreserveFeatures is set.
        foreach(var(key,incident) in topology.Edges)if(incident.Count==2)
        {
            var a=Normal(vertices,faces[incident[0]]);var b=Normal(vertices,faces[incident[1]]);
            var f=faces[incident[0]];var g=faces[incident[1]];
            if(f.Marca!=g.Marca||f.LayerLink!=g.LayerLink||f.ColorArgb!=g.ColorArgb||f.SmoothingGroup!=g.SmoothingGroup)features.Add(key);
            var angle=Math.Acos(Math.Clamp(Dot(a,b)/(Length(a)*Length(b)),-1,1));
            if(options.PreserveFeatures&&angle>=options.FeatureAngle*Math.PI/180)features.Add(key);
            // The adaptive size shrinks with the dihedral angle θ: target/√(1+8θ/π). A right-angle
            // crease (θ=π/2) divides the target by √5≈2.24, and θ=π divides it by 3. Each face
            // keeps the smallest size among its edges.
            if(options.Adaptive)foreach(var face in incident)sizes[face]=Math.Min(sizes[face],options.TargetLength/Math.Sqrt(1+8*angle/Math.PI));
        }
        var reference=new ProjectionIndex(vertices,faces,token);
        // Copies of the starting geometry, used later to measure deviation in the reverse
        // direction.
        var inputPoints=vertices.ToArray();var inputFaces2=faces.ToArray();
        // The deviation limit gets a small tolerance that grows with the mesh extent, with a
        // minimum of 1e-9.
        var maxRadius=vertices.Max(v=>Length(v.Position));var epsilon=Math.Max(1e-9,maxRadius*1e-12);var limit=options.MaxDeviation+epsilon;
        var splits=0;var collapses=0;var flips=0;progress?.Report(8);
        double SizeAt(Point3D p)=>options.Adaptive?sizes[reference.Nearest(p).Face]:options.TargetLength;
        // Tests seven samples (three corners, three edge midpoints and the centroid) against the
        // reference surface. This approximates, rather than proves, that the whole face lies
        // within the limit.
        bool FaceAllowed(Triangle f,IReadOnlyList<TriVertex> points)
        {
            var a=points[f.V0].Position;var b=points[f.V1].Position;var c=points[f.V2].Position;
            foreach(var p in new[]{a,b,c,Mul(Add(a,b),.5),Mul(Add(b,c),.5),Mul(Add(c,a),.5),Mul(Add(Add(a,b),c),1.0/3)})
                if(reference.Nearest(p).Distance>limit)return false;
            return true;
        }
        // Rejects a face whose normal turns by about 87° or more (cosine at most 0.05) or that is
        // nearly degenerate. Previous is measured on the current vertices and next on the
        // candidate positions.
        bool ChangeAllowed(Triangle previous,Triangle next,IReadOnlyList<TriVertex> candidate)
        {
            var a=Normal(vertices,previous);var b=Normal(candidate,next);var denom=Length(a)*Length(b);
            return denom>0&&Dot(a,b)>denom*.05&&Quality(candidate,next)>1e-8&&FaceAllowed(next,candidate);
        }
        for(var iteration=0;iteration<options.Iterations;iteration++)
        {
            token.ThrowIfCancellationRequested();
            // Each pass splits at most one edge per face, so a face becomes at most two. If splits
            // are still needed on the 24th pass, the mesh is treated as too complex.
            for(var splitPass=0;splitPass<24;splitPass++)
            {
                topology=new Topology(vertices.Count,faces,token);bool[] blocked=new bool[faces.Count];var middle=new Dictionary<(int,int),int>();
                // Longest edges are considered first, so that when faces are blocked the longest
                // edges keep priority.
                foreach(var pair in topology.Edges.OrderByDescending(p=>Length(Sub(vertices[p.Key.Item1].Position,vertices[p.Key.Item2].Position))))
                {
                    token.ThrowIfCancellationRequested();var e=pair.Key;var incident=pair.Value;var point=Mul(Add(vertices[e.Item1].Position,vertices[e.Item2].Position),.5);
                    // An edge is split only when it is longer than 4/3 of the local size. With a
                    // target of 1.0, an edge of 1.5 is split and an edge of 1.3 is not.
                    if(Length(Sub(vertices[e.Item1].Position,vertices[e.Item2].Position))<=SizeAt(point)*4/3)continue;
                    if(incident.Any(f=>blocked[f]))continue;
                    // Each split adds one face for each incident face, at most two per split, so
                    // the projected face count is checked before the split is recorded.
                    if(faces.Count+middle.Count*2+2>options.MaxFaces)throw new ArgumentException("TooComplex");
                    // The new vertex copies the first endpoint's other fields, takes the midpoint
                    // position and takes the mean scalar.
                    var the=vertices[e.Item1];the.Position=point;the.DataValue=(float)(the.DataValue*.5+vertices[e.Item2].DataValue*.5);
                    middle[e]=vertices.Count;vertices.Add(the);foreach(var f in incident)blocked[f]=true;
                    if(features.Remove(e)){features.Add(Key(e.Item1,middle[e]));features.Add(Key(middle[e],e.Item2));}
                }
                if(middle.Count==0)break;
                var next=new List<Triangle>(faces.Count+middle.Count*2);
                foreach(var f in faces)
                {
                    var split=false;var ids=Ids(f);
                    // Splits at the first edge that has a midpoint, keeping the winding. For face
                    // (0,1,2) with midpoint 5 on edge 1–2 the result is (1,5,0) and (5,2,0).
                    for(var i=0;i<3;i++)if(middle.TryGetValue(Key(ids[i],ids[(i+1)%3]),out var mid))
                    {
                        var a=ids[i];var b=ids[(i+1)%3];var c=ids[(i+2)%3];next.Add(Face(f,a,mid,c));next.Add(Face(f,mid,b,c));split=true;break;
                    }
                    if(!split)next.Add(f);
                }
                splits+=middle.Count;faces=next;
                if(splitPass==23)throw new ArgumentException("TooComplex");
            }
            topology=new Topology(vertices.Count,faces,token);var pinned=topology.Pins(features,options.PreserveBoundary);
            var occupied=new bool[vertices.Count];var replacements=new Dictionary<int,int>();
            var reproject=new Dictionary<int,TriVertex>();
            // Shortest edges are tried first. Vertices in the one-ring of an accepted collapse
            // become occupied, so collapses within a pass never overlap.
            foreach(var pair in topology.Edges.OrderBy(p=>Length(Sub(vertices[p.Key.Item1].Position,vertices[p.Key.Item2].Position))))
            {
                token.ThrowIfCancellationRequested();var e=pair.Key;var incident=pair.Value;if(occupied[e.Item1]||occupied[e.Item2]||features.Contains(e))continue;
                // Boundary vertices are never collapsed, even when PreserveBoundary is false. Only
                // the pins depend on that option.
                if(pinned[e.Item1]&&pinned[e.Item2])continue;if(topology.Boundary[e.Item1]||topology.Boundary[e.Item2])continue;
                var middle=Mul(Add(vertices[e.Item1].Position,vertices[e.Item2].Position),.5);if(Length(Sub(vertices[e.Item1].Position,vertices[e.Item2].Position))>=SizeAt(middle)*.8)continue;
                var shared=new HashSet<int>(topology.Neighbours[e.Item1].Intersect(topology.Neighbours[e.Item2]));
                // Link condition: the vertices shared by both endpoints must be exactly the
                // opposite corners of the edge's faces. Otherwise merging the endpoints would
                // create a non-manifold fold.
                var opposite=incident.SelectMany(f=>Ids(faces[f])).Where(v=>v!=e.Item1&&v!=e.Item2).ToHashSet();if(!shared.SetEquals(opposite))continue;
                var removed=topology.Faces[e.Item1].Concat(topology.Faces[e.Item2]).Distinct().ToArray();
                var oneRing=removed.SelectMany(f=>Ids(faces[f])).Distinct().ToArray();if(oneRing.Any(v=>occupied[v]))continue;
                // If exactly one endpoint is pinned, it is made the survivor so it does not move.
                // An unpinned survivor is moved to the reference point nearest the edge midpoint.
                var winner=e.Item1;var loser=e.Item2;if(pinned[loser])(loser,winner)=(winner,loser);var the=vertices[winner];
                var candidate=the;
                if(!pinned[winner])
                {
                    candidate.Position=reference.Nearest(Mul(Add(vertices[winner].Position,vertices[loser].Position),.5)).Point;
                    candidate.DataValue=(float)(candidate.DataValue*.5+vertices[loser].DataValue*.5);
                }
                vertices[winner]=candidate;var ok=true;
                foreach(var index in removed)
                {
                    // Faces containing both endpoints disappear in the collapse. Every other face
                    // around the pair is checked after the loser is renamed to the winner.
                    var f=faces[index];if(!Ids(f).Contains(winner)||!Ids(f).Contains(loser))
                    {
                        var f2=Face(f,f.V0==loser?winner:f.V0,f.V1==loser?winner:f.V1,f.V2==loser?winner:f.V2);
                        // The old normal is computed with the winner temporarily restored, so the
                        // comparison is between the face before and after the move.
                        vertices[winner]=the;var oldNormal=Normal(vertices,f);vertices[winner]=candidate;var newNormal=Normal(vertices,f2);
                        var denom=Length(oldNormal)*Length(newNormal);
                        // Collapsing must not flip a face (cosine must exceed 0.1), leave a
                        // sliver, leave the deviation limit, or create an edge longer than 4/3 of
                        // the size, which would be split again.
                        if(denom<=0||Dot(oldNormal,newNormal)<=denom*.1||Quality(vertices,f2)<=1e-8||!FaceAllowed(f2,vertices)
                            ||Ids(f2).Any(v=>v!=winner&&Length(Sub(vertices[v].Position,candidate.Position))>SizeAt(candidate.Position)*4/3))
                        {ok=false;break;}
                    }
                }
                // The winner's original position is restored here. New positions are applied only
                // after every collapse in this pass has been decided.
                vertices[winner]=the;if(!ok)continue;
                replacements[loser]=winner;reproject[winner]=candidate;foreach(var v in oneRing)occupied[v]=true;collapses++;
            }
            foreach(var pair in reproject)vertices[pair.Key]=pair.Value;
            // After the renaming, the two faces of each collapsed edge have a repeated corner and
            // are dropped. The loser vertex stays in the list unused until compaction.
            if(replacements.Count>0)faces=faces.Select(f=>Face(f,replacements.GetValueOrDefault(f.V0,f.V0),replacements.GetValueOrDefault(f.V1,f.V1),replacements.GetValueOrDefault(f.V2,f.V2)))
                .Where(f=>f.V0!=f.V1&&f.V1!=f.V2&&f.V2!=f.V0).ToList();
            topology=new Topology(vertices.Count,faces,token);var used=new bool[faces.Count];
            var edgeSet=new HashSet<(int,int)>(topology.Edges.Keys);
            foreach(var pair in topology.Edges)
            {
                token.ThrowIfCancellationRequested();var e=pair.Key;var incident=pair.Value;if(incident.Count!=2||features.Contains(e))continue;if(incident.Any(f=>used[f]))continue;
                var first=incident[0];var second=incident[1];var a=faces[first];var b=faces[second];if(a.Marca!=b.Marca||a.LayerLink!=b.LayerLink||a.ColorArgb!=b.ColorArgb||a.SmoothingGroup!=b.SmoothingGroup)continue;
                // Finds the edge p→q in face a's winding. If e.Item1's next corner is not the
                // other endpoint, the edge runs into e.Item1, so the offset steps back by one.
                var idsA=Ids(a);var offset=Array.FindIndex(idsA,v=>v==e.Item1);var p=idsA[offset];var q=idsA[(offset+1)%3];
                if(Key(p,q)!=e){offset=(offset+2)%3;p=idsA[offset];q=idsA[(offset+1)%3];}
                // The flip replaces p–q with r–s, giving (r,s,q) and (s,r,p). It is skipped if r–s
                // already exists, since that would duplicate an edge.
                var r=idsA[(offset+2)%3];var s=Ids(b).First(v=>v!=p&&v!=q);if(r==s||edgeSet.Contains(Key(r,s)))continue;var f1=Face(a,r,s,q);var f2=Face(b,s,r,p);
                // A flip needs the worse of the two new faces to beat the worse old face by more
                // than 1e-5, plus the normal and deviation checks.
                if(Math.Min(Quality(vertices,f1),Quality(vertices,f2))<=Math.Min(Quality(vertices,a),Quality(vertices,b))+1e-5||
                    !ChangeAllowed(a,f1,vertices)||!ChangeAllowed(b,f2,vertices))continue;
                faces[first]=f1;faces[second]=f2;used[first]=used[second]=true;edgeSet.Remove(e);edgeSet.Add(Key(r,s));flips++;
            }
            topology=new Topology(vertices.Count,faces,token);pinned=topology.Pins(features,options.PreserveBoundary);var candidates=vertices.ToArray();
            for(var v=0;v<vertices.Count;v++)
            {
                if((v&1023)==0)token.ThrowIfCancellationRequested();if(pinned[v]||topology.Neighbours[v].Count==0)continue;
                Point3D mean=default;foreach(var other in topology.Neighbours[v])mean=Add(mean,vertices[other].Position);
                mean=Mul(mean,1.0/topology.Neighbours[v].Count);
                // Summing unnormalised face normals weights each face by its area. Removing the
                // component along this normal leaves a tangential move toward the neighbour mean.
                Point3D normal=default;foreach(var f in topology.Faces[v])normal=Add(normal,Normal(vertices,faces[f]));
                var delta=Sub(mean,vertices[v].Position);var nn=Dot(normal,normal);if(nn>0)delta=Sub(delta,Mul(normal,Dot(delta,normal)/nn));
                // Moves 40% of the tangential offset and then snaps the result onto the reference
                // surface.
                candidates[v].Position=reference.Nearest(Add(vertices[v].Position,Mul(delta,.4))).Point;
            }
            // All vertices move together or not at all. After each failed test, every candidate is
            // pulled halfway back toward its current position and reprojected. If eight tries
            // fail, the positions stay unchanged.
            for(var attempt=0;attempt<8;attempt++)
            {
                if(faces.All(f=>ChangeAllowed(f,f,candidates))){vertices=candidates.ToList();break;}
                for(var v=0;v<candidates.Length;v++)candidates[v].Position=reference.Nearest(Mul(Add(candidates[v].Position,vertices[v].Position),.5)).Point;
            }
            // Iteration progress fills 10–75 percent. For example, with five iterations the
            // reports are 23, 36, 49, 62 and 75.
            progress?.Report(10+(int)(65L*(iteration+1)/options.Iterations));
        }
        // Keeps only vertices used by faces, numbered in order of first appearance.
        var active=faces.SelectMany(Ids).Distinct().ToArray();
        var compact=active.Select((old,id)=>(old,id)).ToDictionary(p=>p.old,p=>p.id);
        var outputVertices=active.Select(i=>vertices[i]).ToArray();var outputFaces=faces.Select(f=>Face(f,compact[f.V0],compact[f.V1],compact[f.V2])).ToArray();
        // Feature edges with both ends still present are handed to the smoother as segments in
        // shifted coordinates.
        var outputFeatures=features.Where(e=>compact.ContainsKey(e.Item1)&&compact.ContainsKey(e.Item2))
            .Select(e=>new LineSegment{StartPoint=vertices[e.Item1].Position,EndPoint=vertices[e.Item2].Position}).ToArray();
        var audit=Inspect(outputVertices,outputFaces,token);EnsureTopology(audit,original);
        if(!VolumeAllowed(audit.Volume,before.Volume,options.MaxVolumeChangePercent))throw new ArgumentException("VolumeLimit");
        var smoothingLimited=false;
        if(options.Smoothing>0)
        {
            var smoothed=TaubinMeshSmoother.Smooth(new(outputVertices,outputFaces,outputFeatures),new(options.Smoothing,options.PreserveBoundary,true),token);
            smoothingLimited=smoothed.LimitedSteps>0;var accepted=false;
            // Tries the full smoothing step, then half, a quarter and so on down to 1/2048. The
            // first fraction that passes the deviation, topology and volume checks is kept.
            for(var attempt=0;attempt<12;attempt++)
            {
                token.ThrowIfCancellationRequested();var fraction=Math.Pow(.5,attempt);
                var candidate=outputVertices.Select((v,i)=>{v.Position=Add(v.Position,Mul(Sub(smoothed.Vertices[i].Position,v.Position),fraction));return v;}).ToArray();
                if(outputFaces.Any(f=>!FaceAllowed(f,candidate)))continue;
                // This direction measures how far the starting surface lies from the candidate,
                // which complements FaceAllowed.
                if(SampledDistance(inputPoints,inputFaces2,new(candidate,outputFaces,token),token)>limit)continue;
                var smoothedAudit=Inspect(candidate,outputFaces,token);
                if(!ValidTopology(smoothedAudit,original)||!VolumeAllowed(smoothedAudit.Volume,before.Volume,options.MaxVolumeChangePercent))continue;
                outputVertices=candidate;accepted=true;smoothingLimited|=attempt>0;break;
            }
            smoothingLimited|=!accepted;
        }
        progress?.Report(88);
        var current=new ProjectionIndex(outputVertices,outputFaces,token);
        // Sampled distance is taken both ways (output to input and input to output), and the
        // larger value is reported.
        var deviation=Math.Max(SampledDistance(outputVertices,outputFaces,reference,token),SampledDistance(inputPoints,inputFaces2,current,token));
        if(deviation>limit)throw new ArgumentException("DeviationLimit")
        {Data={["SampledDeviation"]=deviation,["Limit"]=limit}};
        // Scalars are resampled from the reference while positions are still shifted, because the
        // index uses shifted coordinates. Only after that is the origin added back.
        for(var i=0;i<outputVertices.Length;i++){outputVertices[i].DataValue=reference.Scalar(outputVertices[i].Position);outputVertices[i].Position=Add(outputVertices[i].Position,origin);}
        audit=Inspect(outputVertices,outputFaces,token);EnsureTopology(audit,original);
        if(!VolumeAllowed(audit.Volume,before.Volume,options.MaxVolumeChangePercent))throw new ArgumentException("VolumeLimit");
        var after=Stats(audit,token);
        token.ThrowIfCancellationRequested();progress?.Report(100);
        return new(outputVertices,outputFaces,before,after,deviation,splits,collapses,flips,smoothingLimited);
    }
    static CleanupResult Inspect(TriVertex[] v,Triangle[] f,CancellationToken token)=>
        GeometryCleanup.CleanMesh(v,f,new(0,true,false,false),token);
    /// <summary>
    /// A valid result has no defects and the same number of components. A closed input must stay
    /// closed with a computed volume, and an open input must stay open.
    /// </summary>
    static bool ValidTopology(CleanupResult audit,CleanupResult original)=>audit.Invalid+audit.Degenerate+audit.Duplicates+audit.NonManifoldEdges+
        audit.OrientationConflicts+audit.Intersections==0&&audit.Components==original.Components&&
        (original.BoundaryEdges==0?audit.BoundaryEdges==0&&audit.Volume is not null:audit.BoundaryEdges>0);
    static void EnsureTopology(CleanupResult audit,CleanupResult original)
    {
        if(!ValidTopology(audit,original))throw new ArgumentException("UnsafeResult");
    }
    /// <summary>
    /// Passes when the input has no volume. Otherwise the change may be at most the given
    /// percentage of |original| plus 1e-10; for an original of 100 at 2%, anything from 98 to 102
    /// passes.
    /// </summary>
    static bool VolumeAllowed(double? current,double? original,double percent)=>
        original is null||(current is not null&&Math.Abs(current.Value-original.Value)<=Math.Abs(original.Value)*percent/100+1e-10);
    /// <summary>
    /// Returns the largest distance from the seven samples of each face to the indexed surface.
    /// This is one-sided and is zero for an empty face list.
    /// </summary>
    static double SampledDistance(IReadOnlyList<TriVertex> v,IReadOnlyList<Triangle> faces,ProjectionIndex index,CancellationToken token)
    {
        var distance=0.0;
        foreach(var face in faces)
        {
            token.ThrowIfCancellationRequested();var a=v[face.V0].Position;var b=v[face.V1].Position;var c=v[face.V2].Position;
            foreach(var p in new[]{a,b,c,Mul(Add(a,b),.5),Mul(Add(b,c),.5),Mul(Add(c,a),.5),Mul(Add(Add(a,b),c),1.0/3)})
                distance=Math.Max(distance,index.Nearest(p).Distance);
        }
        return distance;
    }
    static Statistics Stats(CleanupResult audit,CancellationToken token)
    {
        double area=0,quality=0,angle=180,min=double.MaxValue,max=0;
        foreach(var f in audit.Triangles)
        {
            // Area is half the length of each unnormalised normal. Each face contributes three
            // edges and three corner angles, and the angles are converted to degrees.
            token.ThrowIfCancellationRequested();area+=Length(Normal(audit.Vertices,f))*.5;quality+=Quality(audit.Vertices,f);
            var ids=Ids(f);
            for(var i=0;i<3;i++)
            {
                var a=Sub(audit.Vertices[ids[(i+1)%3]].Position,audit.Vertices[ids[i]].Position);
                var b=Sub(audit.Vertices[ids[(i+2)%3]].Position,audit.Vertices[ids[i]].Position);var length=Length(a);
                min=Math.Min(min,length);max=Math.Max(max,length);
                angle=Math.Min(angle,Math.Acos(Math.Clamp(Dot(a,b)/(length*Length(b)),-1,1))*180/Math.PI);
            }
        }
        return new(audit.Triangles.Length,audit.Vertices.Length,audit.Components,audit.BoundaryEdges,quality/audit.Triangles.Length,angle,min,max,area,audit.Volume);
    }
}
