/*
 * Fills with new gray blocks every grid cell whose center lies between a terrain surface above and
 * a slope cone that rises outward from the lowest active block of each column. The first source
 * block anchors the grid, and every other block must sit on whole-cell offsets from it with the
 * same size. Terrain triangles and per-column seeds go into two bounding-box trees: one answers
 * terrain height at a point, the other the lowest cone height there. Generate first plans
 * inclusive z spans for each candidate column, then creates blocks for them while skipping
 * occupied cells, reporting progress and honoring cancellation.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using GarmeRen;
namespace GalvaRo.Blocks;
public static class BlockSurfaceCone
{
 readonly record struct Cell(int X,int Y,int Z);
 /// <summary>
 /// Inclusive range of z cell indices, First to Last, to fill in column X,Y, with offsets taken
 /// from the anchor.
 /// </summary>
 readonly record struct Span(int X,int Y,int First,int Last);
 /// <summary>
 /// X and Y give the column center relative to the anchor, and Bottom is the bottom face of that
 /// column's lowest active block.
 /// </summary>
 readonly record struct Seed(double X,double Y,double Bottom);
 sealed class Face{public required Lines.ProjectionFace Triangle;public double MinX,MinY,MaxX,MaxY,Det;
  /// <summary>
  /// Solves barycentric u and v by Cramer's rule with the cached determinant. For a=(0,0), b=(1,0),
  /// c=(0,1), Det=1 and the point (0.25,0.5), this gives u=0.25 and v=0.5, so
  /// z=a.Z+0.25(b.Z-a.Z)+0.5(c.Z-a.Z); points on edges pass through the small epsilon.
  /// </summary>
  public bool Height(double x,double y,out double z){var(a,b,c)=Triangle;double d=x-a.X,e=y-a.Y,u=(d*(c.Y-a.Y)-e*(c.X-a.X))/Det,v=((b.X-a.X)*e-(b.Y-a.Y)*d)/Det;z=a.Z+u*(b.Z-a.Z)+v*(c.Z-a.Z);return u>=-1e-10&&v>=-1e-10&&u+v<=1.0000000001;}}
 /// <summary>
 /// Only leaves hold Items, and Left and Right are either both set or both null; MinZ matters only
 /// for the seed tree.
 /// </summary>
 sealed class Node<T>{public double MinX,MinY,MaxX,MaxY,MinZ;public Node<T>? Left,Right;public T[] Items=System.Array.Empty<T>();}
 [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Auto)]struct HeightQuery{public double x,y,value;}
 [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Auto)]struct ConeQuery{public double x,y,best;}
 /// <summary>
 /// Shared by all queries; heightRoot, seedRoot and tangent must be assigned before TryHeight or
 /// RequiredTop is called.
 /// </summary>
 sealed class ConeContext{public BlockEntity anchor;public double sx,sy,sz,tolerance,tangent;public Node<Face> heightRoot=null!;public Node<Seed> seedRoot=null!;
  /// <summary>
  /// Offsets are computed in double so huge indices fail the range check rather than wrap. Each
  /// center must match anchor plus offset times size within tolerance, or a relative 2e-15 for
  /// large coordinates.
  /// </summary>
  internal Cell CellOf(BlockEntity b){double dx=(double)b.Idx-anchor.Idx,dy=(double)b.Idy-anchor.Idy,dz=(double)b.Idz-anchor.Idz;if(b.SizeX!=sx||b.SizeY!=sy||b.SizeZ!=sz||dx is<int.MinValue or >int.MaxValue||dy is<int.MinValue or >int.MaxValue||dz is<int.MinValue or >int.MaxValue||!double.IsFinite(b.Center.X+b.Center.Y+b.Center.Z)||Math.Abs(b.Center.X-(anchor.Center.X+dx*sx))>Math.Max(tolerance,Math.Abs(b.Center.X)*2e-15)||Math.Abs(b.Center.Y-(anchor.Center.Y+dy*sy))>Math.Max(tolerance,Math.Abs(b.Center.Y)*2e-15)||Math.Abs(b.Center.Z-(anchor.Center.Z+dz*sz))>Math.Max(tolerance,Math.Abs(b.Center.Z)*2e-15))throw new ArgumentException("InvalidGrid");return new((int)dx,(int)dy,(int)dz);}
  internal Point3D Relative(Point3D p){if(!double.IsFinite(p.X+p.Y+p.Z))throw new ArgumentException("InvalidTerrain");return new(p.X-anchor.Center.X,p.Y-anchor.Center.Y,p.Z-anchor.Center.Z);}
  /// <summary>
  /// Starts at NaN, so false means no face covers x,y.
  /// </summary>
  internal bool TryHeight(double x,double y,out double height){var state=new HeightQuery{x=x,y=y,value=double.NaN};VisitHeight(heightRoot,ref state);height=state.value;return double.IsFinite(state.value);}
  /// <summary>
  /// Skips any subtree whose padded box misses the point; inner nodes always recurse into both
  /// children.
  /// </summary>
  internal void VisitHeight(Node<Face> node,ref HeightQuery a){if(a.x<node.MinX-tolerance||a.x>node.MaxX+tolerance||a.y<node.MinY-tolerance||a.y>node.MaxY+tolerance)return;if(node.Left is not null){VisitHeight(node.Left,ref a);VisitHeight(node.Right!,ref a);return;}
   // Faces that share edges may both match; heights within tolerance are merged by taking the
   // higher one, and larger gaps throw.
   foreach(var f in node.Items){if(f.Height(a.x,a.y,out var h)){if(double.IsFinite(a.value)&&Math.Abs(a.value-h)>tolerance)throw new ArgumentException("OverlappingTerrain");a.value=double.IsFinite(a.value)?Math.Max(a.value,h):h;}}}
  internal(double MinX,double MinY,double MaxX,double MaxY,double MinZ)SeedBounds(Seed s)=>(s.X-sx/2,s.Y-sy/2,s.X+sx/2,s.Y+sy/2,s.Bottom);
  internal double RequiredTop(double x,double y,double ceiling){var search=new ConeQuery{x=x,y=y,best=ceiling};VisitSeeds(seedRoot,ref search);return search.best;}
  /// <summary>
  /// No seed under this node can give less than its lowest bottom plus the slope times the distance
  /// to the node box, so this is a safe lower bound.
  /// </summary>
  internal double MinimumCone(Node<Seed> node,ref ConeQuery a)=>node.MinZ+tangent*Distance(a.x,a.y,node.MinX,node.MinY,node.MaxX,node.MaxY);
  /// <summary>
  /// Visiting the cheaper child first lowers best sooner, which lets the second child be pruned
  /// more often.
  /// </summary>
  internal void VisitSeeds(Node<Seed> node,ref ConeQuery a){if(MinimumCone(node,ref a)>a.best)return;if(node.Left is not null){var l=node.Left;var r=node.Right!;if(MinimumCone(r,ref a)<MinimumCone(l,ref a)){var tmp=r;r=l;l=tmp;}VisitSeeds(l,ref a);VisitSeeds(r,ref a);return;}
   // Cone height uses the distance to the seed's cell footprint, so it is flat over the seed cell
   // itself.
   foreach(var s in node.Items)a.best=Math.Min(a.best,s.Bottom+tangent*Distance(a.x,a.y,s.X-sx/2,s.Y-sy/2,s.X+sx/2,s.Y+sy/2));}}
 public static BlockConeResult Generate(IReadOnlyList<BlockEntity> source,IReadOnlyList<Lines.ProjectionFace> terrain,double slopeDegrees,CancellationToken cancellation=default,IProgress<BlockConeProgress>? progress=null){cancellation.ThrowIfCancellationRequested();if(!double.IsFinite(slopeDegrees)||slopeDegrees<=0||slopeDegrees>=90)throw new ArgumentException("InvalidAngle");if(source.Count==0||!source.Any(b=>b.Active))throw new ArgumentException("EmptySource");
 // Tolerance scales with the largest cell size: 5 gives 5e-8, while 0.1 is clamped to 1e-8.
 BlockSolid.RequireAxisAligned(source);var a=new ConeContext{anchor=source[0],sx=source[0].SizeX,sy=source[0].SizeY,sz=source[0].SizeZ};if(!double.IsFinite(a.sx+a.sy+a.sz)||a.sx<=0||a.sy<=0||a.sz<=0)throw new ArgumentException("InvalidGrid");a.tolerance=Math.Max(Math.Max(a.sx,Math.Max(a.sy,a.sz))*1e-8,1e-8);
 var keys=new HashSet<Cell>();var seeds=new Dictionary<(int,int),Seed>();var columns=new Dictionary<(int,int),List<int>>();int active=0;
 // Keeps the lowest active cell per column as the seed; every block, active or not, is recorded as
 // occupied.
 foreach(var b in source){cancellation.ThrowIfCancellationRequested();var k=a.CellOf(b);if(!keys.Add(k))throw new ArgumentException("DuplicateBlocks");if(!columns.TryGetValue((k.X,k.Y),out var column))columns.Add((k.X,k.Y),column=new());column.Add(k.Z);if(b.Active){active++;var c=new Seed(k.X*a.sx,k.Y*a.sy,k.Z*a.sz-a.sz/2);if(!seeds.TryGetValue((k.X,k.Y),out var old)||c.Bottom<old.Bottom)seeds[(k.X,k.Y)]=c;}}
 // LowerBound and UpperBound need each column sorted.
 foreach(var column in columns.Values)column.Sort();var faces=new List<Face>();double top=double.NegativeInfinity;
 // Triangles near-degenerate in plan view are dropped by comparing the determinant with the
 // product of edge lengths. top tracks the highest kept vertex.
 foreach(var t in terrain){cancellation.ThrowIfCancellationRequested();var p=a.Relative(t.A);var q=a.Relative(t.B);var r=a.Relative(t.C);double det=(q.X-p.X)*(r.Y-p.Y)-(q.Y-p.Y)*(r.X-p.X);double scale=Math.Sqrt((Math.Pow(q.X-p.X,2)+Math.Pow(q.Y-p.Y,2))*(Math.Pow(r.X-p.X,2)+Math.Pow(r.Y-p.Y,2)));if(scale==0||Math.Abs(det)<=scale*1e-14)continue;top=Math.Max(top,Math.Max(p.Z,Math.Max(q.Z,r.Z)));faces.Add(new Face{Triangle=new(p,q,r),Det=det,MinX=Math.Min(p.X,Math.Min(q.X,r.X)),MaxX=Math.Max(p.X,Math.Max(q.X,r.X)),MinY=Math.Min(p.Y,Math.Min(q.Y,r.Y)),MaxY=Math.Max(p.Y,Math.Max(q.Y,r.Y))});}
 if(faces.Count==0)throw new ArgumentException("InvalidTerrain");a.heightRoot=Build(faces.ToArray(),f=>(f.MinX,f.MinY,f.MaxX,f.MaxY,0),cancellation);a.seedRoot=Build(seeds.Values.ToArray(),a.SeedBounds,cancellation);a.tangent=Math.Tan(slopeDegrees*Math.PI/180);
 // inside counts active blocks with no terrain over their column; outside counts those whose
 // center is above the terrain.
 int inside=0,outside=0;foreach(var b in source.Where(b=>b.Active)){cancellation.ThrowIfCancellationRequested();var k=a.CellOf(b);if(!a.TryHeight(k.X*a.sx,k.Y*a.sy,out var h))inside++;else if(k.Z*a.sz>h+a.tolerance)outside++;}
 // Beyond reach, every cone exceeds top. For example, top=10, a lowest bottom of -2 and 45 degrees
 // give reach 12 around the seed box.
 double reach=Math.Max(0,(top-a.seedRoot.MinZ)/a.tangent);int minX=Index(a.seedRoot.MinX-reach,a.sx,true),maxX=Index(a.seedRoot.MaxX+reach,a.sx,false),minY=Index(a.seedRoot.MinY-reach,a.sy,true),maxY=Index(a.seedRoot.MaxY+reach,a.sy,false);long candidateColumns=(long)maxX-minX+1,rows=(long)maxY-minY+1,candidates;try{candidates=checked(candidateColumns*rows);}catch(OverflowException){throw new ArgumentException("GridTooLarge");}if(candidateColumns<=0||rows<=0||candidates>int.MaxValue)throw new ArgumentException("GridTooLarge");
 var spans=new List<Span>();long blocks=0;long sampled=0;long missed=0;var watch=System.Diagnostics.Stopwatch.StartNew();
 // With requiredTop 3.2, terrain 7.9 and sz 1, the span is 4..7, giving 4 cells, minus existing
 // cells in that range. The ceiling top+tolerance+1 marks columns whose cone never drops to the
 // terrain.
 for(long gy=minY;gy<=maxY;gy++)for(long gx=minX;gx<=maxX;gx++){cancellation.ThrowIfCancellationRequested();double centerX=gx*a.sx,centerY=gy*a.sy;double requiredTop=a.RequiredTop(centerX,centerY,top+a.tolerance+1);if(requiredTop<=top+a.tolerance){if(!a.TryHeight(centerX,centerY,out var terrainHeight))missed++;else if(requiredTop<=terrainHeight+a.tolerance){int first=Index(requiredTop-a.tolerance,a.sz,true);int last=Index(terrainHeight+a.tolerance,a.sz,false);if(last>=first){long count=(long)last-first+1;if(columns.TryGetValue(((int)gx,(int)gy),out var column))count-=UpperBound(column,last)-LowerBound(column,first);if(count>0){spans.Add(new((int)gx,(int)gy,first,last));blocks+=count;}if(blocks>Array.MaxLength)throw new ArgumentException("GridTooLarge");}}}
  sampled++;if(watch.ElapsedMilliseconds>=100){progress?.Report(new("Planning",sampled,candidates,blocks));watch.Restart();}}
 progress?.Report(new("Planning",candidates,candidates,blocks));cancellation.ThrowIfCancellationRequested();var generated=new List<BlockEntity>((int)blocks);
 // Cancellation is checked about every 1024 generated blocks to keep the loop cheap.
 foreach(var row in spans)for(long z=row.First;z<=row.Last;z++){if((generated.Count&1023)==0)cancellation.ThrowIfCancellationRequested();if(keys.Contains(new(row.X,row.Y,(int)z)))continue;
 // Absolute indices are summed in long so overflow past int range is reported.
 long bx=(long)a.anchor.Idx+row.X,by=(long)a.anchor.Idy+row.Y,bz=a.anchor.Idz+z;if(bx is<int.MinValue or >int.MaxValue||by is<int.MinValue or >int.MaxValue||bz is<int.MinValue or >int.MaxValue)throw new ArgumentException("GridTooLarge");generated.Add(new BlockEntity{Idx=(int)bx,Idy=(int)by,Idz=(int)bz,Center=new(a.anchor.Center.X+row.X*a.sx,a.anchor.Center.Y+row.Y*a.sy,a.anchor.Center.Z+z*a.sz),SizeX=(float)a.sx,SizeY=(float)a.sy,SizeZ=(float)a.sz,Active=true,ColorArgb=Color.Gray.ToArgb()});
 if(watch.ElapsedMilliseconds>=100){progress?.Report(new("Generating",generated.Count,blocks,blocks));watch.Restart();}}
 // Volume is generated count times one cell's volume.
 cancellation.ThrowIfCancellationRequested();progress?.Report(new("Generating",blocks,blocks,blocks));return new(generated,active,seeds.Count,candidates,missed,inside,outside,generated.Count*a.sx*a.sy*a.sz);}
 /// <summary>
 /// Horizontal distance from the point to the rectangle; 0 inside it.
 /// </summary>
 static double Distance(double x,double y,double minX,double minY,double maxX,double maxY){double dx=Math.Max(0,Math.Max(minX-x,x-maxX)),dy=Math.Max(0,Math.Max(minY-y,y-maxY));return Math.Sqrt(dx*dx+dy*dy);}
 /// <summary>
 /// Coordinate 2.5 with size 1 gives 3 when rounding up and 2 when rounding down.
 /// </summary>
 static int Index(double coordinate,double size,bool ceiling){double value=ceiling?Math.Ceiling(coordinate/size):Math.Floor(coordinate/size);if(!double.IsFinite(value)||value<int.MinValue||value>int.MaxValue)throw new ArgumentException("GridTooLarge");return(int)value;}
 /// <summary>
 /// First index whose value is at least value.
 /// </summary>
 static int LowerBound(List<int>values,int value){int low=0,high=values.Count;while(low<high){int mid=low+(high-low)/2;if(values[mid]<value)low=mid+1;else high=mid;}return low;}
 /// <summary>
 /// First index whose value exceeds value.
 /// </summary>
 static int UpperBound(List<int>values,int value){int low=0,high=values.Count;while(low<high){int mid=low+(high-low)/2;if(values[mid]<=value)low=mid+1;else high=mid;}return low;}
 static Node<T> Build<T>(T[] items,Func<T,(double MinX,double MinY,double MaxX,double MaxY,double MinZ)>bounds,CancellationToken token){token.ThrowIfCancellationRequested();var n=new Node<T>{MinX=double.PositiveInfinity,MinY=double.PositiveInfinity,MaxX=double.NegativeInfinity,MaxY=double.NegativeInfinity,MinZ=double.PositiveInfinity};foreach(var item in items){var b=bounds(item);n.MinX=Math.Min(n.MinX,b.MinX);n.MinY=Math.Min(n.MinY,b.MinY);n.MaxX=Math.Max(n.MaxX,b.MaxX);n.MaxY=Math.Max(n.MaxY,b.MaxY);n.MinZ=Math.Min(n.MinZ,b.MinZ);}
 // Leaves hold up to 16 items. Larger sets are sorted by center along the wider axis and split at
 // the median.
 if(items.Length<=16){n.Items=items;return n;}bool byX=n.MaxX-n.MinX>=n.MaxY-n.MinY;Array.Sort(items,(a,b)=>{var ba=bounds(a);var bb=bounds(b);double ca=byX?ba.MinX+ba.MaxX:ba.MinY+ba.MaxY,cb=byX?bb.MinX+bb.MaxX:bb.MinY+bb.MaxY;return ca.CompareTo(cb);});int mid=items.Length/2;n.Left=Build(items[..mid],bounds,token);n.Right=Build(items[mid..],bounds,token);return n;}
}
