/*
 * Stores each active ore block as its eight corners plus its Z range, rejecting non-positive
 * sizes, non-finite corners, or a set with no active blocks. Level slices and swept slices collect
 * corner points and edge-crossing points, then reduce them to a 2D convex hull with a monotone
 * chain to give plan footprints. Static helpers provide a point-in-polygon test with boundary
 * tolerance, segment intersection, and the list of footprint points lying outside a contour. The
 * ore generator uses that list to decide whether and where to widen a contour.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GarmeRen;
namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>Active ore blocks, sliced into plan footprints by elevation.</summary>
public sealed class OreBlockEnvelope
{
    private readonly (Point3D[] Corners, double Min, double Max)[] blocks;
    public int Count => blocks.Length;
    public OreBlockEnvelope(IEnumerable<BlockEntity> source, CancellationToken token = default)
    {
        var list = new List<(Point3D[], double, double)>();
        foreach (var b in source)
        {
            token.ThrowIfCancellationRequested(); if (!b.Active) continue;
            // Written as !(x > 0) so NaN sizes are rejected along with zero and negative ones.
            if (!(b.SizeX > 0) || !(b.SizeY > 0) || !(b.SizeZ > 0)) throw new ArgumentException("Ore.InvalidBlocks");
            var c = BlockSolid.Corners(b, 1); if (c.Any(p => !double.IsFinite(p.X) || !double.IsFinite(p.Y) || !double.IsFinite(p.Z))) throw new ArgumentException("Ore.InvalidBlocks");
            list.Add((c, c.Min(p => p.Z), c.Max(p => p.Z)));
        }
        if (list.Count == 0) throw new ArgumentException("Ore.NoActiveBlocks");
        blocks = [.. list];
    }
    /// <summary>Horizontal footprints of blocks spanning the level, with necessary plan vertices added by clipping lateral faces.</summary>
    public IReadOnlyList<Point3D[]> Sections(double level, CancellationToken token = default)
    {
        var result = new List<Point3D[]>();
        foreach (var b in blocks)
        {
            // Blocks whose Z range misses the level by more than 1e-7 are skipped.
            token.ThrowIfCancellationRequested(); if (level < b.Min - 1e-7 || level > b.Max + 1e-7) continue;
            var pts = new List<Point3D>();
            // Corners whose indices differ in one bit are treated as the ends of an edge, and j <
            // i is skipped so each of the 12 edges is visited once. Endpoints on the level are
            // kept, and strict crossings are interpolated: a.Z=0, q.Z=10 and level 4 give t=0.4.
            for (int i=0;i<8;i++) foreach (int bit in new[]{1,2,4}){int j=i^bit;if(j<i)continue;var a=b.Corners[i];var q=b.Corners[j];if(Math.Abs(a.Z-level)<=1e-7)pts.Add(new Point3D(a.X,a.Y,level));if(Math.Abs(q.Z-level)<=1e-7)pts.Add(new Point3D(q.X,q.Y,level));if((a.Z<level&&q.Z>level)||(a.Z>level&&q.Z<level)){double t=(level-a.Z)/(q.Z-a.Z);pts.Add(new Point3D(a.X+(q.X-a.X)*t,a.Y+(q.Y-a.Y)*t,level));}}
            // Fewer than three distinct points means a degenerate slice, for example one touching
            // only an edge, and it is skipped.
            var distinct = pts.Distinct().OrderBy(v=>v.X).ThenBy(v=>v.Y).ToArray(); if(distinct.Length<3)continue;
            var hull = new List<Point3D>();
            // Builds the lower hull. A cross product of zero or less pops the last point, so
            // collinear points are dropped and the hull runs counterclockwise.
            foreach(var pt in distinct){while(hull.Count>=2&&Cross(hull[^2],hull[^1],pt)<=0)hull.RemoveAt(hull.Count-1);hull.Add(pt);}
            // Builds the upper hull. k stops the pops from eating into the lower hull.
            int k=hull.Count;for(int i=distinct.Length-2;i>=0;i--){while(hull.Count>k&&Cross(hull[^2],hull[^1],distinct[i])<=0)hull.RemoveAt(hull.Count-1);hull.Add(distinct[i]);}
            // The last point added repeats the first, so it is removed.
            hull.RemoveAt(hull.Count-1);result.Add([.. hull]);
        }
        return result;
    }
    /// <summary>Distinct block corner elevations strictly between the bounds, for blocks overlapping the range.</summary>
    public double[] ElevationBreaks(double from, double to, CancellationToken token = default)
    {
        var breaks = new SortedSet<double>();
        foreach (var b in blocks)
        {
            token.ThrowIfCancellationRequested();
            // Only blocks strictly overlapping the range contribute.
            if (b.Max <= from || b.Min >= to) continue;
            foreach (var p in b.Corners) if (p.Z > from + 1e-6 && p.Z < to - 1e-6) breaks.Add(p.Z);
        }
        var list = new List<double>();
        // Breaks closer than 1e-6 are merged, keeping the lowest: 5.0, 5.0000005 and 7 give 5.0
        // and 7.
        foreach (double z in breaks) if (list.Count == 0 || z - list[^1] > 1e-6) list.Add(z);
        return list.ToArray();
    }
    /// <summary>Plan footprints of blocks overlapping the slice: corners inside the slice and edge crossings of both bounds, projected to the lower bound.</summary>
    public IReadOnlyList<Point3D[]> SweptSections(double from, double to, CancellationToken token = default)
    {
        var result = new List<Point3D[]>();
        foreach (var b in blocks)
        {
            token.ThrowIfCancellationRequested(); if (b.Max <= from+1e-7 || b.Min >= to-1e-7) continue;
            // Corners inside the inclusive slice are flattened to the lower bound.
            var pts = b.Corners.Where(p => p.Z >= from && p.Z <= to).Select(p => new Point3D(p.X, p.Y, from)).ToList();
            // Crossings of both bounding planes are added, also projected to from.
            for (int i=0;i<8;i++) foreach (int bit in new[]{1,2,4}){int j=i^bit;if(j<i)continue;var a=b.Corners[i];var q=b.Corners[j];foreach(double z in new[]{from,to}) if((a.Z<z&&q.Z>z)||(a.Z>z&&q.Z<z)){double t=(z-a.Z)/(q.Z-a.Z);pts.Add(new Point3D(a.X+(q.X-a.X)*t,a.Y+(q.Y-a.Y)*t,from));}}
            var distinct = pts.Distinct().OrderBy(v=>v.X).ThenBy(v=>v.Y).ToArray(); if(distinct.Length<3)continue;
            var hull = new List<Point3D>();
            foreach(var pt in distinct){while(hull.Count>=2&&Cross(hull[^2],hull[^1],pt)<=0)hull.RemoveAt(hull.Count-1);hull.Add(pt);}
            int k=hull.Count;for(int i=distinct.Length-2;i>=0;i--){while(hull.Count>k&&Cross(hull[^2],hull[^1],distinct[i])<=0)hull.RemoveAt(hull.Count-1);hull.Add(distinct[i]);}
            hull.RemoveAt(hull.Count-1);result.Add([.. hull]);
        }
        return result;
    }
    /// <summary>
    /// Gives the Z component of (b−a)×(p−a), which is positive when p lies left of a→b in plan.
    /// </summary>
    internal static double Cross(Point3D a,Point3D b,Point3D p)=>(b.X-a.X)*(p.Y-a.Y)-(b.Y-a.Y)*(p.X-a.X);
    /// <summary>
    /// The wrap-around edge is always tested, so the line is treated as closed. Points within 1e-7
    /// of any edge count as inside. Otherwise the test is even-odd ray casting towards +X, and its
    /// division runs only when the edge straddles point.Y, so b.Y−a.Y is never zero there.
    /// </summary>
    public static bool Contains(OrderedPolyline3D line, Point3D point)
    {
        bool inside=false;
        for(int i=0;i<line.Count;i++)
        {
            var a=line.Vertices[i];var b=line.Vertices[(i+1)%line.Count];
            double dx=b.X-a.X,dy=b.Y-a.Y,len=dx*dx+dy*dy;
            double t=len==0?0:Math.Clamp(((point.X-a.X)*dx+(point.Y-a.Y)*dy)/len,0,1);
            if(Math.Pow(point.X-a.X-t*dx,2)+Math.Pow(point.Y-a.Y-t*dy,2)<=1e-14)return true;
            if((a.Y>point.Y)!=(b.Y>point.Y)&&point.X<a.X+(b.X-a.X)*(point.Y-a.Y)/(b.Y-a.Y))inside=!inside;
        }
        return inside;
    }
    internal static bool Intersection(Point3D a,Point3D b,Point3D c,Point3D d,out double t,out double u)
    {
        double rx=b.X-a.X,ry=b.Y-a.Y,sx=d.X-c.X,sy=d.Y-c.Y,denominator=rx*sy-ry*sx;t=u=0;
        // Treats the segments as parallel when the cross product is tiny relative to their
        // lengths. A zero-length segment also returns false.
        if(Math.Abs(denominator)<=1e-12*Math.Sqrt((rx*rx+ry*ry)*(sx*sx+sy*sy)))return false;
        // t is the position along a→b and u along c→d. The result is true only when both are in
        // [0,1].
        t=((c.X-a.X)*sy-(c.Y-a.Y)*sx)/denominator;u=((c.X-a.X)*ry-(c.Y-a.Y)*rx)/denominator;
        return t>=0&&t<=1&&u>=0&&u<=1;
    }
    internal static List<Point3D> OutsideTargets(OrderedPolyline3D line,IReadOnlyList<Point3D[]> sections,CancellationToken token)
    {
        var targets=new HashSet<Point3D>();
        foreach(var section in sections)for(int i=0;i<section.Length;i++)
        {
            token.ThrowIfCancellationRequested();var a=section[i];var b=section[(i+1)%section.Length];
            if(!Contains(line,a))targets.Add(a);
            // Splits each footprint edge at its crossings with the contour and tests each piece's
            // midpoint. This catches an edge that leaves and re-enters between inside vertices: ts
            // {0,0.3,0.7,1} gives midpoints 0.15, 0.5 and 0.85.
            var ts=new List<double>{0,1};
            for(int j=0;j<line.Count;j++)if(Intersection(a,b,line.Vertices[j],line.Vertices[(j+1)%line.Count],out double t,out _))ts.Add(t);
            ts.Sort();
            // Midpoints keep a's Z, and the hash set drops repeated points.
            for(int j=1;j<ts.Count;j++){double middle=(ts[j-1]+ts[j])/2;var p=new Point3D(a.X+(b.X-a.X)*middle,a.Y+(b.Y-a.Y)*middle,a.Z);if(!Contains(line,p))targets.Add(p);}
        }
        return targets.ToList();
    }
}
