/*
 * Builds a point-in-solid test from a triangle mesh. The public constructor merges vertices that
 * have identical coordinates and groups faces into edge-connected components. It checks each
 * component for consistent orientation and nonzero enclosed volume, and keeps the faces that pass.
 * The kept faces go into a bounding-volume tree, and the size of the tree's root box sets the
 * distance tolerance; both are assigned once, in the constructor. Classify uses the tree first to
 * test whether the point lies on a face, then to count ray crossings along three fixed directions.
 */
using GarmeRen;

namespace GalvaRo.Lines;

public sealed class ClosedMeshVolume
{
    private readonly record struct Face(Point3D A, Point3D B, Point3D C);

    /// <summary>
    /// Tree node whose box encloses every vertex of its subtree. Build gives an internal node both
    /// Left and Right with empty Faces, and gives a leaf up to 12 faces and no children.
    /// </summary>
    private sealed class Node
    {
        public Point3D Min;
        public Point3D Max;
        public Face[] Faces = Array.Empty<Face>();
        public Node? Left;
        public Node? Right;
    }
    private readonly Node root;
    private readonly double tolerance;
    /// <summary>
    /// Counts components accepted as closed solids; IgnoredComponents counts those rejected, which
    /// only the default (non-balanced) path can produce.
    /// </summary>
    public int ClosedComponents { get; }
    public int IgnoredComponents { get; }
    internal double BoundaryTolerance => tolerance;
    internal static ClosedMeshVolume FromEvenClosedFaces(IReadOnlyList<ProjectionFace> faces, CancellationToken cancellation) =>
        new(faces.Select(f => new Face(f.A, f.B, f.C)).ToArray(), cancellation);
    /// <summary>
    /// Takes the faces as given, with no orientation, pairing or volume checks, and reports a
    /// single component. Tolerance is the larger of 1e-8 and 1e-10 times the root box diagonal: a
    /// diagonal of 1000 gives 1e-7, while a diagonal of 1 gives 1e-10, which is raised to 1e-8.
    /// </summary>
    private ClosedMeshVolume(Face[] faces,CancellationToken cancellation){ root=Build(faces,cancellation); tolerance=Math.Max(1e-8,Length(Sub(root.Max,root.Min))*1e-10); ClosedComponents=1; }
    public ClosedMeshVolume(
        IReadOnlyList<Point3D> vertices,
        IEnumerable<(int A,int B,int C)> triangles,
        bool requireAllComponentsClosed=false,
        bool allowBalancedEdgeContacts=false,
        CancellationToken cancellation=default)
    {
        cancellation.ThrowIfCancellationRequested();
        var ids=new Dictionary<(double X,double Y,double Z),int>();
        var positions=new List<Point3D>();
        // Maps an input index to a welded id: vertices with exactly equal coordinates share one
        // id, so separately indexed copies of a point still join edges. Out-of-range indices and
        // non-finite coordinates are rejected here.
        int Id(int index)
        {
            cancellation.ThrowIfCancellationRequested();
            if(index<0||index>=vertices.Count) throw new ArgumentException("Índice de vértice inválido en la triangulación.");
            var p=vertices[index];
            if(!double.IsFinite(p.X)||!double.IsFinite(p.Y)||!double.IsFinite(p.Z)) throw new ArgumentException("Coordenadas inválidas en la triangulación.");
            var key=(p.X,p.Y,p.Z);
            if(!ids.TryGetValue(key,out int id)){id=positions.Count;ids.Add(key,id);positions.Add(p);}
            return id;
        }
        // ToArray enumerates the triangles once and runs Id eagerly, so any invalid index fails
        // before edge analysis starts.
        var faces=triangles.Select(t=>(A:Id(t.A),B:Id(t.B),C:Id(t.C))).ToArray();
        // Edge keys are stored as (smaller id, larger id), so both faces that traverse an edge in
        // opposite directions land under the same key.
        static IEnumerable<(int,int)> Edges((int A,int B,int C) t){yield return(Math.Min(t.A,t.B),Math.Max(t.A,t.B));yield return(Math.Min(t.B,t.C),Math.Max(t.B,t.C));yield return(Math.Min(t.C,t.A),Math.Max(t.C,t.A));}
        var edgeFaces=new Dictionary<(int,int),List<int>>();
        for(int i=0;i<faces.Length;i++)foreach(var edge in Edges(faces[i]))
        {
            cancellation.ThrowIfCancellationRequested();
            if(!edgeFaces.TryGetValue(edge,out var list)) edgeFaces.Add(edge,list=new());
            list.Add(i);
        }

        // Returns 1 when the face walks the edge from e.A to e.B, otherwise -1. Callers pass only
        // edges that belong to the face.
        static int Incidence((int A,int B,int C) f,(int A,int B) e)=> f.A==e.A&&f.B==e.B?1:f.B==e.A&&f.C==e.B?1:f.C==e.A&&f.A==e.B?1:-1;
        var all=new List<Face>();
        var visited=new bool[faces.Length];

        // The balanced mode throws on any defect instead of skipping the component.
        if(allowBalancedEdgeContacts)
        {
            // A valid triangulation may contain two closed bodies that share
            // vertices or edges. Their orientation, however, is still locally
            // consistent: every edge is used by an even number of faces whose
            // directions cancel out. Propagate active orientations only through
            // two-face edges and accept every face graph where all complete
            // boundary conditions are balanced.
            var orientation=new int[faces.Length];
            for(int start=0;start<faces.Length;start++)
            {
                cancellation.ThrowIfCancellationRequested();
                if(orientation[start]!=0) continue;
                var queue=new Queue<int>();
                orientation[start]=1; queue.Enqueue(start);
                while(queue.TryDequeue(out int current))
                {
                    cancellation.ThrowIfCancellationRequested();
                    foreach(var edge in Edges(faces[current]))
                    {
                        var sharing=edgeFaces[edge];
                        if(sharing.Count!=2) continue;
                        int other=sharing[0]==current?sharing[1]:sharing[0];
                        // Neighbours are consistent when their signed traversals of the shared
                        // edge cancel: o*ic + x*io = 0 gives x = -o*ic*io because io is ±1.
                        // Example: current +1 walks the edge forward (+1) and other also walks it
                        // forward (+1), so other gets -1, meaning it is flipped.
                        int expected=-orientation[current]*Incidence(faces[current],edge)*Incidence(faces[other],edge);
                        if(orientation[other]==0){orientation[other]=expected;queue.Enqueue(other);}
                        else if(orientation[other]!=expected) throw new ArgumentException("InvalidClosedMesh");
                    }
                }
            }

            foreach(var (edge,sharing) in edgeFaces)
            {
                cancellation.ThrowIfCancellationRequested();
                // Every edge must be used by an even number of faces (at least two), and the
                // oriented traversals must sum to zero. Faces reached only through edges shared by
                // more than two faces keep the +1 assigned when they started a search.
                if(sharing.Count<2||sharing.Count%2!=0||sharing.Sum(i=>orientation[i]*Incidence(faces[i],edge))!=0)
                    throw new ArgumentException("InvalidClosedMesh");
            }

            // The regrouping crosses edges with any number of faces, so bodies touching along an
            // edge form one component. Bodies touching only at a vertex stay separate.
            for(int start=0;start<faces.Length;start++)
            {
                if(visited[start]) continue;
                var queue=new Queue<int>(); queue.Enqueue(start);visited[start]=true;
                var component=new List<Face>();
                double signed=0,compensation=0;
                var origin=positions[faces[start].A];
                while(queue.TryDequeue(out int current))
                {
                    cancellation.ThrowIfCancellationRequested();
                    var t=faces[current]; var f=new Face(positions[t.A],positions[t.B],positions[t.C]); component.Add(f);
                    if(Length(Cross(Sub(f.B,f.A),Sub(f.C,f.A)))==0) throw new ArgumentException("InvalidClosedMesh");
                    // Signed volume is the sum of tetrahedra from a fixed origin to each oriented
                    // face; by the divergence theorem this is the enclosed volume for a closed
                    // surface. A compensation term carries the rounding lost in each addition.
                    double term=orientation[current]*Dot(Sub(f.A,origin),Cross(Sub(f.B,origin),Sub(f.C,origin)))/6.0-compensation;
                    double compensated=signed+term; compensation=compensated-signed-term; signed=compensated;
                    foreach(var edge in Edges(t)) foreach(int other in edgeFaces[edge]) if(!visited[other]){visited[other]=true;queue.Enqueue(other);}
                }
                double scale=component.SelectMany<Face,Point3D>(f=>new[]{f.A,f.B,f.C}).Max(p=>Length(Sub(p,origin)));
                // At least four faces are required, as in the smallest closed solid. The volume
                // must also exceed the larger of 1e-18 and scale³·1e-14; a scale of 10 gives a
                // threshold of 1e-11.
                if(component.Count<4||!double.IsFinite(signed)||Math.Abs(signed)<=Math.Max(1e-18,scale*scale*scale*1e-14))
                    throw new ArgumentException("InvalidClosedMesh");
                ClosedComponents++;
                all.AddRange(component);
            }
        }
        else
        {
        for(int start=0;start<faces.Length;start++)
        {
            cancellation.ThrowIfCancellationRequested();
            if(visited[start]) continue;
            var queue=new Queue<int>(); queue.Enqueue(start);visited[start]=true;
            // Orientation here is tracked per component. Propagation passes through every shared
            // edge, but any edge not shared by exactly two faces, any zero-area face or any
            // orientation conflict marks the whole component as not manifold.
            var orientation=new Dictionary<int,int>{[start]=1};
            var component=new List<Face>();
            double signed=0;
            var origin=positions[faces[start].A];
            bool manifold=true;
            while(queue.TryDequeue(out int current))
            {
                cancellation.ThrowIfCancellationRequested();
                var t=faces[current]; var f=new Face(positions[t.A],positions[t.B],positions[t.C]); component.Add(f);
                signed+=orientation[current]*Dot(Sub(f.A,origin),Cross(Sub(f.B,origin),Sub(f.C,origin)))/6.0;
                if(Length(Cross(Sub(f.B,f.A),Sub(f.C,f.A)))==0) manifold=false;
                foreach(var edge in Edges(t))
                {
                    var sharing=edgeFaces[edge]; if(sharing.Count!=2) manifold=false;
                    foreach(int other in sharing) if(other!=current)
                    {
                        int expected=-orientation[current]*Incidence(faces[current],edge)*Incidence(faces[other],edge);
                        if(!visited[other]){visited[other]=true;orientation[other]=expected;queue.Enqueue(other);}
                        else if(orientation[other]!=expected) manifold=false;
                    }
                }
            }
            double scale=component.SelectMany<Face,Point3D>(f=>new[]{f.A,f.B,f.C}).Max(p=>Length(Sub(p,origin)));
            if(component.Count<4 || Math.Abs(signed)<=Math.Max(1e-18,scale*scale*scale*1e-14))
                manifold=false;
            // Components that are not manifold are counted and dropped rather than rejected; the
            // requireAllComponentsClosed flag below turns any dropped component into an error.
            if(manifold)
            {
                ClosedComponents++;
                all.AddRange(component);
            }
            else
            {
                IgnoredComponents++;
            }
        }
        }
        cancellation.ThrowIfCancellationRequested();
        if(requireAllComponentsClosed&&IgnoredComponents>0)throw new ArgumentException("InvalidClosedMesh");
        // Without this check, Build would receive no faces and fail while taking the bounding box
        // minimum.
        if(all.Count==0)throw new ArgumentException("La triangulación no contiene ningún volumen cerrado. No se han borrado puntos.");
        root=Build(all.ToArray(),cancellation);
        tolerance=Math.Max(1e-8,Length(Sub(root.Max,root.Min))*1e-10);
    }

    /// <summary>
    /// Returns Uncertain for non-finite input or when the three rays disagree on parity. Returns
    /// Outside beyond the root box padded by tolerance, and Boundary when a face lies within
    /// tolerance.
    /// </summary>
    public VolumeLocation Classify(Point3D p,CancellationToken cancellation=default)
    {
        cancellation.ThrowIfCancellationRequested();
        if(!double.IsFinite(p.X)||!double.IsFinite(p.Y)||!double.IsFinite(p.Z))return VolumeLocation.Uncertain;
        if(p.X<root.Min.X-tolerance||p.X>root.Max.X+tolerance||p.Y<root.Min.Y-tolerance||p.Y>root.Max.Y+tolerance||p.Z<root.Min.Z-tolerance||p.Z>root.Max.Z+tolerance)return VolumeLocation.Outside;
        if(OnBoundary(root,p))return VolumeLocation.Boundary;
        bool? consensus=null;
        // No direction has a zero component, so the slab divisions in RayHits never divide by
        // zero. The skewed values make it unlikely that every ray passes exactly through an edge
        // or vertex.
        var dirs=new[]{new Point3D(1,0.371,0.529),new Point3D(0.419,1,0.733),new Point3D(0.613,0.293,1)};
        foreach(var d in dirs)
        {
            cancellation.ThrowIfCancellationRequested();
            var hits=new List<double>();RayHits(root,p,d,hits);hits.Sort();
            int count=0;double previous=double.NegativeInfinity;
            // Hits closer than tolerance to the previous counted hit are merged, so crossing a
            // shared edge counts once. Example: hits 2.0, 2.0+1e-12 and 5.0 with tolerance 1e-8
            // give a count of 2, which is even, so that ray reports outside.
            foreach(double t in hits)if(t-previous>tolerance){count++;previous=t;}
            bool inside=(count&1)==1;
            if(consensus.HasValue&&consensus.Value!=inside)return VolumeLocation.Uncertain;
            consensus=inside;
        }
        return consensus==true?VolumeLocation.Inside:VolumeLocation.Outside;
    }

    /// <summary>
    /// Splits along the longest box axis at the median face centroid. Array.Sort reorders the
    /// caller's array, and the range slices copy each half into new arrays.
    /// </summary>
    private static Node Build(Face[] faces, CancellationToken cancellation)
    {
        cancellation.ThrowIfCancellationRequested();
        var all=faces.SelectMany(f=>new[]{f.A,f.B,f.C});
        var n=new Node{Min=new(all.Min(p=>p.X),all.Min(p=>p.Y),all.Min(p=>p.Z)),Max=new(all.Max(p=>p.X),all.Max(p=>p.Y),all.Max(p=>p.Z))};
        if(faces.Length<=12){n.Faces=faces;return n;}
        var d=Sub(n.Max,n.Min);
        int axis=d.X>=d.Y&&d.X>=d.Z?0:d.Y>=d.Z?1:2;
        double Key(Point3D p)=>axis==0?p.X:axis==1?p.Y:p.Z;
        Array.Sort(faces,(a,b)=>((Key(a.A)+Key(a.B)+Key(a.C))/3).CompareTo((Key(b.A)+Key(b.B)+Key(b.C))/3));
        int half=faces.Length/2;
        n.Left=Build(faces[..half],cancellation);n.Right=Build(faces[half..],cancellation);return n;
    }
    private bool OnBoundary(Node n,Point3D p)
    {
        if(p.X<n.Min.X-tolerance||p.X>n.Max.X+tolerance||p.Y<n.Min.Y-tolerance||p.Y>n.Max.Y+tolerance||p.Z<n.Min.Z-tolerance||p.Z>n.Max.Z+tolerance)return false;
        if(n.Left!=null)return OnBoundary(n.Left,p)||OnBoundary(n.Right!,p);
        foreach(var f in n.Faces)
        {
            var e1=Sub(f.B,f.A);var e2=Sub(f.C,f.A);var normal=Cross(e1,e2);
            // Skips faces whose plane is farther than tolerance: the dot product divided by
            // |normal| is the point-to-plane distance.
            if(Math.Abs(Dot(Sub(p,f.A),normal))>tolerance*Length(normal))continue;
            var v=Sub(p,f.A);double d11=Dot(e1,e1),d22=Dot(e2,e2),d12=Dot(e1,e2),dp1=Dot(e1,v),dp2=Dot(e2,v);
            double det=d11*d22-d12*d12;if(det<=0)continue;
            double u=(d22*dp1-d12*dp2)/det,w=(d11*dp2-d12*dp1)/det;
            // Converts the absolute tolerance into barycentric units using the shorter edge; with
            // tolerance 1e-8 and a shortest edge of 2, the slack is 5e-9.
            double edge=tolerance/Math.Max(tolerance,Math.Min(Length(e1),Length(e2)));
            if(u>=-edge&&w>=-edge&&u+w<=1+edge)return true;
        }
        return false;
    }
    private void RayHits(Node n,Point3D p,Point3D d,List<double>hits)
    {
        // Starting near at 0 restricts the slab test to the forward half of the ray. Leaves then
        // use the Möller–Trumbore intersection, treating a determinant that is small relative to
        // the edge and direction lengths as parallel.
        double near=0,far=double.PositiveInfinity;
        foreach(var axis in new[]{(p.X,d.X,n.Min.X,n.Max.X),(p.Y,d.Y,n.Min.Y,n.Max.Y),(p.Z,d.Z,n.Min.Z,n.Max.Z)})
        {
            double o=axis.Item1,dir=axis.Item2,lo=axis.Item3,hi=axis.Item4;
            double t1=(lo-o)/dir,t2=(hi-o)/dir;near=Math.Max(near,Math.Min(t1,t2));far=Math.Min(far,Math.Max(t1,t2));if(far<near)return;
        }
        if(n.Left!=null){RayHits(n.Left,p,d,hits);RayHits(n.Right!,p,d,hits);return;}
        foreach(var f in n.Faces)
        {
            var e1=Sub(f.B,f.A);var e2=Sub(f.C,f.A);
            var pvec=Cross(d,e2);double det=Dot(e1,pvec);
            if(Math.Abs(det)<=1e-14*Length(e1)*Length(e2)*Length(d))continue;
            var tvec=Sub(p,f.A);double u=Dot(tvec,pvec)/det;if(u<-1e-12||u>1+1e-12)continue;
            var q=Cross(tvec,e1);double v=Dot(d,q)/det;if(v<-1e-12||u+v>1+1e-12)continue;
            // Only hits beyond tolerance count, so a surface at the start point is not counted;
            // such points were already classified by OnBoundary.
            double t=Dot(e2,q)/det;if(t>tolerance)hits.Add(t);
        }
    }
    /// <summary>
    /// Point3D serves as a vector for these helpers.
    /// </summary>
    private static Point3D Sub(Point3D a,Point3D b)=>new(a.X-b.X,a.Y-b.Y,a.Z-b.Z);
    private static Point3D Cross(Point3D a,Point3D b)=>new(a.Y*b.Z-a.Z*b.Y,a.Z*b.X-a.X*b.Z,a.X*b.Y-a.Y*b.X);
    private static double Dot(Point3D a,Point3D b)=>a.X*b.X+a.Y*b.Y+a.Z*b.Z;
    private static double Length(Point3D a)=>Math.Sqrt(Dot(a,a));
}
