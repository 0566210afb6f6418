/*
 * Builds 3D geometry for a cross-section swept along a list of alignment stations. Profile makes
 * the 2D section: a preset shape, or a custom outline turned counterclockwise when closed.
 * SectionPosition places one section point around one station. Generate lays one ring of vertices
 * per station and joins neighbouring rings with segments and triangles. It can also cap both ends,
 * using TriangulateProfile for custom outlines. LinearGeometryPreview reuses Profile and
 * SectionPosition to draw a thinned wireframe.
 */
using GarmeRen;

namespace GalvaRo.Lines;

public static class LinearGeometryGenerator
{
    public static List<SectionPoint> Profile(LinearGeometryParameters p)
    {
        p.Validate();
        // floor is the section bottom, AxisToFloor below the axis; preset shapes are centred
        // laterally on the axis and span ±half.
        var half = p.Width / 2; var floor = -p.AxisToFloor;
        if (p.Section == LinearSectionKind.Custom)
        {
            var custom = p.CustomProfile.ToList();
            // The shoelace sum is twice the signed area, and a negative value means clockwise
            // order. Reversing the copy makes it counterclockwise, which TriangulateProfile's ear
            // test relies on.
            if (p.CustomProfileClosed && custom.Select((a,i)=>a.Lateral*custom[(i+1)%custom.Count].Vertical-custom[(i+1)%custom.Count].Lateral*a.Vertical).Sum()<0)
                custom.Reverse();
            return custom;
        }
        List<SectionPoint> profile;
        switch (p.Section)
        {
            case LinearSectionKind.Line: profile=[new(-half,floor),new(half,floor)];break;
            // The square's side equals Width, and its corners are listed counterclockwise from
            // bottom-left.
            case LinearSectionKind.Square: profile=[new(-half,floor),new(half,floor),new(half,floor+p.Width),new(-half,floor+p.Width)];break;
            case LinearSectionKind.Circular:
                // There are at least 12 points; with AngleStep 0.1, ceil(2π/0.1) gives 63. Angles
                // start at -π/2, so the first point is the bottom of a circle of diameter Width
                // resting on the floor.
                profile=[];int steps=Math.Max(12,(int)Math.Ceiling(2*Math.PI/p.AngleStep));
                for(int i=0;i<steps;i++)
                {double a=-Math.PI/2+2*Math.PI*(i/(double)steps);profile.Add(new(half*Math.Cos(a),floor+half+half*Math.Sin(a)));}
                break;
            // Remaining kinds have two floor corners, then two rounded roof corners of RoofRadius
            // topping out at floor+Height. Each quarter arc has at least 2 steps; AngleStep 0.1
            // gives ceil(15.7)=16 steps, which is 17 points.
            default:profile=[new(-half,floor),new(half,floor)];int quarterSteps=Math.Max(2,(int)Math.Ceiling(Math.PI/2/p.AngleStep));
                foreach(var side in new[]{true,false})
                {
                    for(int i=0;i<=quarterSteps;i++)
                    {
                        // The right arc sweeps 0→π/2 and the left arc π/2→π, each around a centre
                        // inset RoofRadius from its wall. This keeps the point order
                        // counterclockwise.
                        double a=(side?0:Math.PI/2)+(Math.PI/2)*(i/(double)quarterSteps),cx=side?half-p.RoofRadius:-half+p.RoofRadius;
                        var q=new SectionPoint(cx+p.RoofRadius*Math.Cos(a),floor+p.Height-p.RoofRadius+p.RoofRadius*Math.Sin(a));
                        // A point within 1e-10 of the previous one is skipped. For example, when
                        // RoofRadius equals half, both arcs meet at one top point.
                        if(Math.Abs(q.Lateral-profile[^1].Lateral)+Math.Abs(q.Vertical-profile[^1].Vertical)>1e-10)profile.Add(q);
                    }
                }
                // When Height equals RoofRadius, the last arc point lands on the first floor
                // corner, so it is dropped.
                if(Math.Abs(profile[^1].Lateral-profile[0].Lateral)+Math.Abs(profile[^1].Vertical-profile[0].Vertical)<=1e-10)profile.RemoveAt(profile.Count-1);
                break;
        }
        return profile;
    }
    /// <summary>
    /// Lateral goes along the left normal (-DirectionY, DirectionX). The vertical offset goes
    /// straight up Z, or, for sloped sections, along (-g,1)/√(1+g²), which is perpendicular to the
    /// graded axis. Example: Grade 0.1 and Vertical 2 give Z+≈1.990 and ≈-0.199 along the
    /// direction.
    /// </summary>
    public static Point3D SectionPosition(AlignmentStation station,SectionPoint point,bool vertical)
    {
        double slope=vertical?1:1/Math.Sqrt(1+station.Grade*station.Grade),lat=vertical?0:-station.Grade*slope*point.Vertical;
        return new(station.Point.X-station.DirectionY*point.Lateral+station.DirectionX*lat,
            station.Point.Y+station.DirectionX*point.Lateral+station.DirectionY*lat,station.Point.Z+slope*point.Vertical);
    }
    public static LinearGeometryResult Generate(IReadOnlyList<AlignmentStation> path,LinearGeometryParameters p,CancellationToken token=default)
    {
        p.Validate();token.ThrowIfCancellationRequested();if(path.Count<2)throw new ArgumentException("NeedPoints");
        // An open profile of m points has m-1 edges; a closed one adds the edge from the last
        // point back to the first.
        var profile=Profile(p);bool closed=p.IsClosedSection;int segments=closed?profile.Count:profile.Count-1;
        // The long product keeps stations × profile points from overflowing int before the
        // two-million check.
        if((long)path.Count*profile.Count>2_000_000)throw new ArgumentException("TooDense");
        // Triangulating here lets an unclippable custom outline throw before any geometry is
        // built.
        var caps=p.Section is LinearSectionKind.Custom&&closed&&p.GenerateTriangles&&p.CloseEnds?TriangulateProfile(profile,token):null;
        var result=new LinearGeometryResult{SurfaceColorArgb=p.SurfaceColorArgb,TriangleColorArgb=p.TriangleColorArgb};
        void Segment(int a,int b)=>result.Surface.Add(new(){StartPoint=result.Vertices[a],EndPoint=result.Vertices[b],LineWidth=1});
        void Triangle(int a,int b,int c)=>result.Triangles.Add(new(){V0=a,V1=b,V2=c,GroupIndex=-1});
        if(p.GenerateTriangles||p.GenerateSurface)
        {
            // Point k of station n sits at index n*profile.Count+k; all index arithmetic below
            // relies on this layout.
            foreach(var x in path){token.ThrowIfCancellationRequested();foreach(var y in profile)result.Vertices.Add(SectionPosition(x,y,p.VerticalSections));}
            for(int n=0;n<path.Count;n++)
            {
                token.ThrowIfCancellationRequested();
                for(int k=0;k<segments;k++)
                {
                    // l wraps to 0 only on a closed profile's closing edge; v2 and v3 are the same
                    // points on the next ring.
                    int l=(k+1)%profile.Count,v0=n*profile.Count+k,v1=n*profile.Count+l;
                    if(p.GenerateSurface)Segment(v0,v1);
                    // The last ring gets its cross-section edges but no links forward.
                    if(n==path.Count-1)continue;
                    int v2=(n+1)*profile.Count+k,v3=(n+1)*profile.Count+l;
                    if(p.GenerateSurface)Segment(v0,v2);
                    if(p.GenerateTriangles)
                    {
                        // Each quad v0,v1,v3,v2 becomes two triangles, and open profiles use the
                        // opposite winding.
                        if(closed){Triangle(v0,v3,v2);Triangle(v0,v1,v3);}
                        else{Triangle(v0,v2,v3);Triangle(v0,v3,v1);}
                    }
                }
                // For open profiles the k loop stops before the last point, so its longitudinal
                // line is added here.
                if(!closed&&p.GenerateSurface&&n<path.Count-1)Segment(n*profile.Count+profile.Count-1,(n+1)*profile.Count+profile.Count-1);
            }
            if(closed&&p.GenerateTriangles&&p.CloseEnds)
            {
                foreach(bool start in new[] { true,false})
                {
                    int baseIndex=start?0:(path.Count-1)*profile.Count;
                    if(p.Section is LinearSectionKind.Custom)
                    {
                        foreach(var(a,b,c)in caps!)
                        {
                            // The start cap reverses each triangle, so the two caps wind opposite
                            // ways.
                            if(start)Triangle(baseIndex+c,baseIndex+b,baseIndex+a);else Triangle(baseIndex+a,baseIndex+b,baseIndex+c);
                        }
                    }
                    else
                    {
                        // A fan is built around the ring's averaged position. The centre is
                        // appended after the rings, so the existing indices stay valid.
                        var center=new Point3D(result.Vertices.Skip(baseIndex).Take(profile.Count).Average(v=>v.X),
                            result.Vertices.Skip(baseIndex).Take(profile.Count).Average(v=>v.Y),result.Vertices.Skip(baseIndex).Take(profile.Count).Average(v=>v.Z));
                        int ci=result.Vertices.Count;result.Vertices.Add(center);
                        for(int k=0;k<profile.Count;k++)
                        {
                            int l=(k+1)%profile.Count;
                            if(start)Triangle(ci,baseIndex+l,baseIndex+k);else Triangle(ci,baseIndex+k,baseIndex+l);
                        }
                    }
                }
            }
        }
        // The axis is drawn whether or not a surface or triangles were requested.
        if(p.DrawAxis)
            for(int n=1;n<path.Count;n++)result.Axis.Add(new(){StartPoint=path[n-1].Point,EndPoint=path[n].Point,LineWidth=2});
        return result;
    }
    /// <summary>
    /// Ear clipping: ids holds the vertices not yet cut. Each pass removes the first convex vertex
    /// whose triangle contains no other remaining vertex. For the square (0,0),(1,0),(1,1),(0,1),
    /// this yields (3,0,1) and then (1,2,3).
    /// </summary>
    static List<(int A,int B,int C)> TriangulateProfile(List<SectionPoint> profile,CancellationToken token)
    {
        var ids=Enumerable.Range(0,profile.Count).ToList();var r=new List<(int,int,int)>();
        // This is twice the signed area, which is positive when a→b→c turns left.
        double Area(int a,int b,int c)=>(profile[b].Lateral-profile[a].Lateral)*(profile[c].Vertical-profile[a].Vertical)-
            (profile[b].Vertical-profile[a].Vertical)*(profile[c].Lateral-profile[a].Lateral);
        while(ids.Count>3)
        {
            token.ThrowIfCancellationRequested();bool cut=false;
            for(int i=0;i<ids.Count;i++)
            {
                int a=ids[(i+ids.Count-1)%ids.Count],b=ids[i],c=ids[(i+1)%ids.Count];if(Area(a,b,c)<=0)continue;
                // Points on an edge count as inside, so a touching vertex also blocks the ear.
                if(ids.Any(d=>d!=a&&d!=b&&d!=c&&Area(a,b,d)>=0&&Area(b,c,d)>=0&&Area(c,a,d)>=0))continue;
                r.Add((a,b,c));ids.RemoveAt(i);cut=true;break;
            }
            // A full pass with no ear found ends with an error.
            if(!cut)throw new ArgumentException("InvalidCustomSection");
        }
        r.Add((ids[0],ids[1],ids[2]));return r;
    }
}
public sealed class LinearGeometryPreview
{
    public List<LineSegment> Axis { get; }=[];
    public List<LineSegment> Outline { get; }=[];
    public int ColorArgb { get; private init; }
    public static LinearGeometryPreview Build(IReadOnlyList<AlignmentStation> stations,LinearGeometryParameters parameters)
    {
        var r = new LinearGeometryPreview { ColorArgb = parameters.SurfaceColorArgb };
        if (stations.Count < 2) return r;
        var profile = LinearGeometryGenerator.Profile(parameters);
        // About a dozen profile points are kept, plus the last; 63 points give step 5, so indices
        // 0,5,…,60 and 62.
        var sample = Enumerable.Range(0, profile.Count).Where(i => i % Math.Max(1, profile.Count / 12) == 0 || i == profile.Count - 1).ToArray();
        for (int i = 1; i < stations.Count; i++)
        {
            r.Axis.Add(new() { StartPoint = stations[i - 1].Point, EndPoint = stations[i].Point });
            foreach (int j in sample) r.Outline.Add(new() { StartPoint = At(i - 1, j), EndPoint = At(i, j) });
        }
        // Cross-sections are drawn at about every twentieth station plus the last; 100 stations
        // give 0,5,…,95 and 99.
        for (int i = 0; i < stations.Count; i++)
            if (i % Math.Max(1, stations.Count / 20) == 0 || i == stations.Count - 1)
                for (int j = 0, n = parameters.IsClosedSection ? profile.Count : profile.Count - 1; j < n; j++)
                    r.Outline.Add(new() { StartPoint = At(i, j), EndPoint = At(i, (j + 1) % profile.Count) });
        return r;
        Point3D At(int i, int j) => LinearGeometryGenerator.SectionPosition(stations[i], profile[j], parameters.VerticalSections);
    }
}
