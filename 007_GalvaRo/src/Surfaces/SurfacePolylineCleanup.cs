/*
 * Simplifies a set of 3D line segments. Exactly equal coordinates are merged into shared vertices,
 * zero-length and repeated segments are dropped, and the rest are linked through an adjacency
 * list. Vertices of degree two may be removed if their neighbouring segments share attributes and
 * bend no more than the given angle; every other vertex is locked. Each run of segments between
 * locked ends is then thinned by Douglas–Peucker splitting against the deviation limit. The
 * surviving spans are re-emitted with their first segment's attributes, along with counts of what
 * was merged, dropped and kept.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace GalvaRo.Surfaces;

/// <summary>
/// OriginalVertices counts distinct coordinates over all input, including those of dropped
/// segments, and RemainingVertices counts those still used by the output. MaximumDeviation is the
/// largest measured distance of a dropped vertex from its replacing span, not the limit passed in.
/// </summary>
public sealed record SurfacePolylineCleanupResult(GarmeRen.SurfaceSegment[] Segments,
    int OriginalSegments, int OriginalVertices, int RemainingVertices, int Duplicates, int ZeroLength,
    int Chains, double MaximumDeviation, bool Changed);

/// <summary>
/// Thrown before any output is built when a segment has a NaN or infinite coordinate, carrying its
/// input index and endpoints.
/// </summary>
public sealed class SurfaceCleanupInvalidCoordinateException : ArgumentException
{
    public SurfaceCleanupInvalidCoordinateException(int segmentIndex, GarmeRen.SurfaceSegment segment)
        : base("InvalidCoordinates")
    {
        SegmentIndex = segmentIndex;
        GroupIndex = segment.GroupIndex;
        Start = segment.StartPoint;
        End = segment.EndPoint;
    }

    public int SegmentIndex { get; }
    public int GroupIndex { get; }
    public GarmeRen.Point3D Start { get; }
    public GarmeRen.Point3D End { get; }
}

public static class SurfacePolylineCleanup
{
    /// <summary>
    /// Deviation must be finite and non-negative, and the angle must lie between 0 and 15 degrees.
    /// Cancellation is polled inside every loop, so a cancelled call throws rather than returning
    /// partial output.
    /// </summary>
    public static SurfacePolylineCleanupResult Clean(
        IReadOnlyList<GarmeRen.SurfaceSegment> source, double maximumDeviation,
        double maximumAngleDegrees, CancellationToken cancellation = default)
    {
        if (!double.IsFinite(maximumDeviation) || maximumDeviation < 0.0 || !double.IsFinite(maximumAngleDegrees)
            || maximumAngleDegrees < 0.0 || maximumAngleDegrees > 15.0)
            throw new ArgumentException("InvalidParameters");
        cancellation.ThrowIfCancellationRequested();
        var points = new List<GarmeRen.Point3D>();
        var pointIds = new Dictionary<(double X, double Y, double Z), int>();
        var segments = new List<GarmeRen.SurfaceSegment>();
        var edges = new List<(int A, int B)>();
        // A duplicate is the same unordered vertex pair with the same id, colour, line type, width
        // and slope, so a reversed segment still counts as one. Differing attributes keep both
        // segments.
        var seen = new HashSet<(int A, int B, int Id, int Color, int Line, int Width, float SlopeY)>();
        int duplicates = 0;
        int zeroLength = 0;
        int PointId(GarmeRen.Point3D by)
        {
            var key = (by.X, by.Y, by.Z);
            if (pointIds.TryGetValue(key, out var value)) return value;
            value = points.Count; points.Add(by); pointIds.Add(key, value); return value;
        }
        for (int i = 0; i < source.Count; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            var sg = source[i];
            if (!Finite(sg.StartPoint) || !Finite(sg.EndPoint)) throw new SurfaceCleanupInvalidCoordinateException(i, sg);
            int a = PointId(sg.StartPoint), b = PointId(sg.EndPoint);
            // Both ends map to one vertex, so the segment has no length and is counted and
            // dropped, though its point stays in the vertex list.
            if (a == b) { zeroLength++; continue; }
            int lo = Math.Min(a, b), hi = Math.Max(a, b);
            if (!seen.Add((lo, hi, sg.Id, sg.ColorArgb, sg.LineType, sg.LineWidth, sg.SlopeY))) { duplicates++; continue; }
            segments.Add(sg); edges.Add((a, b));
        }
        // Half-edge 2e sits at edge e's first point and 2e+1 at its second, so half-edge 7 belongs
        // to edge 3 at its B end. Filling from the last edge down leaves each vertex's list in
        // ascending edge order.
        var head = new int[points.Count]; Array.Fill(head, -1);
        var next = new int[edges.Count * 2]; var degree = new int[points.Count];
        for (int e = edges.Count - 1; e >= 0; e--) { cancellation.ThrowIfCancellationRequested(); var (a, b) = edges[e]; next[2*e]=head[a]; head[a]=2*e; degree[a]++; next[2*e+1]=head[b]; head[b]=2*e+1; degree[b]++; }
        int Other(int edge, int vertex) => edges[edge].A == vertex ? edges[edge].B : edges[edge].A;
        var locked = new bool[points.Count];
        var minimumCos = Math.Cos(maximumAngleDegrees * Math.PI/180.0);
        for (int i=0;i<points.Count;i++)
        {
            cancellation.ThrowIfCancellationRequested();
            if (degree[i]!=2) {locked[i]=true;continue;}
            // A degree-2 vertex has exactly two half-edges: the head and its successor.
            int e0=head[i]/2,e1=next[head[i]]/2;
            var a=points[Other(e0,i)]; var b=points[i]; var c=points[Other(e1,i)];
            double ux=b.X-a.X,uy=b.Y-a.Y,uz=b.Z-a.Z,vx=c.X-b.X,vy=c.Y-b.Y,vz=c.Z-b.Z;
            // Each direction is divided by its largest absolute component before normalising, so
            // u=(2,1,0) becomes (1,0.5,0). This keeps the squared lengths from overflowing or
            // underflowing for very large or tiny coordinates.
            double s1=Math.Max(Math.Abs(ux),Math.Max(Math.Abs(uy),Math.Abs(uz))),s2=Math.Max(Math.Abs(vx),Math.Max(Math.Abs(vy),Math.Abs(vz)));
            ux/=s1;uy/=s1;uz/=s1;vx/=s2;vy/=s2;vz/=s2;
            double cosine=(ux*vx+uy*vy+uz*vz)/(Math.Sqrt(ux*ux+uy*uy+uz*uz)*Math.Sqrt(vx*vx+vy*vy+vz*vz));
            if(!double.IsFinite(cosine)) throw new ArgumentException("NumericRange");
            // The vertex stays removable only if both segments carry identical attributes and the
            // turn is within the limit. With 15 degrees, minimumCos is about 0.966, so only a
            // straighter joint passes.
            locked[i]=!SameAttributes(segments[e0],segments[e1]) || cosine < minimumCos;
        }
        var visited=new bool[edges.Count];var output=new List<GarmeRen.SurfaceSegment>();var remaining=new HashSet<int>();
        seen.Clear();
        int chains=0;double measuredDeviation=0;
        void Walk(int start,int edge)
        {
            var vertices=new List<int>{start};var usedEdges=new List<int>();int cursor=start;
            // Advances vertex by vertex, stopping on return to the start (a closed loop), at any
            // vertex whose degree is not two, or at an edge already taken. At each step it leaves
            // through whichever of the cursor's two edges it did not arrive on.
            while(!visited[edge]){cancellation.ThrowIfCancellationRequested();visited[edge]=true;usedEdges.Add(edge);cursor=Other(edge,cursor);vertices.Add(cursor);if(cursor==start||degree[cursor]!=2)break;int e0=head[cursor]/2;edge=e0==edge?next[head[cursor]]/2:e0;}
            chains++;
            var keep=new bool[vertices.Count];keep[0]=keep[^1]=true;
            for(int k=1;k<vertices.Count-1;k++)keep[k]=locked[vertices[k]];
            // A closed loop of three or more edges would otherwise keep only its start point and
            // collapse to one span. The point farthest from the start and the point farthest from
            // that chord are kept, the second only if it lies off the chord.
            if(vertices[0]==vertices[^1]&&vertices.Count>=4)
            {
                int far=1;double best=-1;
                for(int k=1;k<vertices.Count-1;k++){cancellation.ThrowIfCancellationRequested();double d=DistanceSquared(points[vertices[k]],points[start],points[start]);if(d>best){far=k;best=d;}}
                var other=far==1?2:1;best=-1;
                for(int k=1;k<vertices.Count-1;k++){cancellation.ThrowIfCancellationRequested();if(k==far)continue;double d=DistanceSquared(points[vertices[k]],points[start],points[vertices[far]]);if(d>best){other=k;best=d;}}
                keep[far]=true;if(best>0)keep[other]=true;
            }
            var stack=new Stack<(int Start,int End)>();int splitStart=0;
            // Seeds the stack with each span between consecutive kept vertices.
            for(int k=1;k<keep.Length;k++) if(keep[k]){stack.Push((splitStart,k));splitStart=k;}
            while(stack.Count>0)
            {
                cancellation.ThrowIfCancellationRequested();var(first,last)=stack.Pop();double worst=0;int worstIndex=-1;
                for(int k=first+1;k<last;k++){cancellation.ThrowIfCancellationRequested();double d=DistanceSquared(points[vertices[k]],points[vertices[first]],points[vertices[last]]);if(d>worst){worst=d;worstIndex=k;}}
                // A span whose farthest interior vertex exceeds the limit (compared squared) is
                // split there and both halves are revisited. Otherwise its interior vertices are
                // dropped and its worst distance feeds MaximumDeviation. For a limit of 0.5, a
                // vertex 0.6 away splits the span and one 0.4 away is dropped.
                if(worstIndex>=0 && worst>maximumDeviation*maximumDeviation){keep[worstIndex]=true;stack.Push((first,worstIndex));stack.Push((worstIndex,last));}
                else measuredDeviation=Math.Max(measuredDeviation,Math.Sqrt(worst));
            }
            int previous=0;
            for(int k=1;k<keep.Length;k++) if(keep[k])
                {
                    // Each kept span takes the attributes of the segment leaving its first vertex.
                    // Interior vertices were unlocked, so every segment in a span shares those
                    // attributes. View endpoints are reset to match.
                    var sg=segments[usedEdges[previous]];sg.StartPoint=points[vertices[previous]];sg.EndPoint=points[vertices[k]];
                    sg.ViewStart=sg.StartPoint;sg.ViewEnd=sg.EndPoint;var key=(Math.Min(vertices[previous],vertices[k]),Math.Max(vertices[previous],vertices[k]),sg.Id,sg.ColorArgb,sg.LineType,sg.LineWidth,sg.SlopeY);
                    // Simplification can make two spans coincide with equal attributes, so the
                    // output is de-duplicated again and repeats add to the duplicate count.
                    if(seen.Add(key)){output.Add(sg);remaining.Add(vertices[previous]);remaining.Add(vertices[k]);}else duplicates++;
                    previous=k;
                }
        }
        for(int start=0;start<points.Count;start++)
        {
            cancellation.ThrowIfCancellationRequested();
            if(degree[start]==2)continue;
            // Open chains are walked first, from every vertex whose degree is not two, once per
            // unused incident edge.
            var cursor=head[start];while(cursor>=0){if(!visited[cursor/2])Walk(start,cursor/2);cursor=next[cursor];}
        }
        // Edges still unvisited form closed loops of degree-2 vertices only, and each loop is
        // walked from one endpoint of an edge.
        for(int edge=0;edge<edges.Count;edge++)if(!visited[edge])Walk(edges[edge].A,edge);
        // A reordering with no other difference still counts as changed, since segments are
        // compared index by index.
        bool changed=source.Count!=output.Count;if(!changed)for(int k=0;k<output.Count;k++){cancellation.ThrowIfCancellationRequested();if(!SameSegment(source[k],output[k])){changed=true;break;}}
        return new(output.ToArray(),source.Count,points.Count,remaining.Count,duplicates,zeroLength,chains,measuredDeviation,changed);
    }

    public static bool SameAttributes(GarmeRen.SurfaceSegment a, GarmeRen.SurfaceSegment b)
        => a.Id == b.Id && a.ColorArgb == b.ColorArgb && a.LineType == b.LineType && a.LineWidth == b.LineWidth && a.SlopeY.Equals(b.SlopeY);
    public static bool SameSegment(GarmeRen.SurfaceSegment a, GarmeRen.SurfaceSegment b)
        => a.StartPoint.Equals(b.StartPoint) && a.EndPoint.Equals(b.EndPoint) && SameAttributes(a, b);
    /// <summary>
    /// The projection parameter is clamped to [0,1], so points beyond an end measure to that end.
    /// When a equals b this gives the plain squared distance to a, which the loop handling above
    /// relies on.
    /// </summary>
    private static double DistanceSquared(GarmeRen.Point3D p, GarmeRen.Point3D a, GarmeRen.Point3D b)
    { double ux=b.X-a.X,uy=b.Y-a.Y,uz=b.Z-a.Z,vx=p.X-a.X,vy=p.Y-a.Y,vz=p.Z-a.Z; double l2=ux*ux+uy*uy+uz*uz; double t=l2==0?0:Math.Clamp((ux*vx+uy*vy+uz*vz)/l2,0,1); double dx=vx-t*ux,dy=vy-t*uy,dz=vz-t*uz; double r=dx*dx+dy*dy+dz*dz; if(!double.IsFinite(r))throw new ArgumentException("NumericRange"); return r; }
    private static bool Finite(GarmeRen.Point3D p) => double.IsFinite(p.X)&&double.IsFinite(p.Y)&&double.IsFinite(p.Z);
}
