/*
 * Keeps the parts of 3D line segments that lie on one source's triangles in a surface envelope,
 * within an elevation tolerance. Clip gathers that source's triangles and indexes their XY boxes
 * in a tree that Build creates and Query searches. It clips each segment's 0..1 parameter range
 * against every candidate triangle in plan and keeps fragments whose height offset stays within
 * tolerance. Overlapping kept ranges are then merged, and each merged range becomes one output
 * segment.
 */
using System.Runtime.CompilerServices;
using GarmeRen;
namespace GalvaRo.Surfaces; public static class RetainedSurfaceSegments { private sealed class Face { public readonly Point3D A,B,C; public readonly double MinX,MaxX,MinY,MaxY; public Face(Point3D a,Point3D b,Point3D c){A=a;B=b;C=c;MinX=Math.Min(a.X,Math.Min(b.X,c.X));MaxX=Math.Max(a.X,Math.Max(b.X,c.X));MinY=Math.Min(a.Y,Math.Min(b.Y,c.Y));MaxY=Math.Max(a.Y,Math.Max(b.Y,c.Y));} public double Height(Point3D p){double d=Cross(A,B,C),l1=((p.X-A.X)*(C.Y-A.Y)-(p.Y-A.Y)*(C.X-A.X))/d,l2=((B.X-A.X)*(p.Y-A.Y)-(B.Y-A.Y)*(p.X-A.X))/d;return A.Z+l1*(B.Z-A.Z)+l2*(C.Z-A.Z);}} private sealed class Node { public double MinX,MinY,MaxX,MaxY; public Face[] Faces=Array.Empty<Face>(); public Node? Left,Right;}
 /// <summary>
 /// Returns an empty list when the source owns no triangles; the extents computed here set the
 /// scale of the tolerances below.
 /// </summary>
 public static List<SurfaceSegment> Clip(SurfaceEnvelopeResult result,int source,IEnumerable<SurfaceSegment> originals,CancellationToken cancellation=default,double elevationTolerance=0){cancellation.ThrowIfCancellationRequested();var faces=result.Triangles.Where(t=>t.Source==source).Select(t=>new Face(result.Vertices[t.A],result.Vertices[t.B],result.Vertices[t.C])).ToArray();if(faces.Length==0)return new();double xMin=faces.Min(f=>f.MinX),xMax=faces.Max(f=>f.MaxX),yMin=faces.Min(f=>f.MinY),yMax=faces.Max(f=>f.MaxY),zMin=faces.SelectMany(f=>new[]{f.A,f.B,f.C}).Min(p=>p.Z),zMax=faces.SelectMany(f=>new[]{f.A,f.B,f.C}).Max(p=>p.Z);
// A relative tolerance alone approaches float64 spacing for large projected
// coordinate spans. Keep an absolute minimum and operation-scale floor as well.
double eps=Math.Max(1e-8,Math.Max(xMax-xMin,yMax-yMin)*1e-10);
// elevationTolerance can only widen the height test, never push it below the scale-derived floor.
double elevationEps=Math.Max(1e-8,(zMax-zMin)*1e-10),minTolerance=Math.Max(elevationEps,elevationTolerance);
// Segments with non-finite endpoints or a span within tolerance are skipped. parameterTolerance
// turns the distance tolerance into a 0..1 parameter step, e.g. span 1000 with tolerance 1e-8
// gives 1e-11.
var root=Build(faces,cancellation);var output=new List<SurfaceSegment>();foreach(var original in originals){cancellation.ThrowIfCancellationRequested();Point3D a=original.StartPoint,b=original.EndPoint;if(!Finite(a)||!Finite(b))continue;double span=Math.Max(Math.Abs(b.X-a.X),Math.Max(Math.Abs(b.Y-a.Y),Math.Abs(b.Z-a.Z)));if(span<=Math.Max(eps,elevationEps))continue;double parameterTolerance=Math.Max(eps,elevationEps)/span;
// Each edge is a half-plane test, with inside made positive by orientation. Both ends outside one
// edge means no overlap; one end outside moves enter or exit to the crossing, e.g. left -2, right
// 6 gives enter 2/8 = 0.25.
var candidates=new List<Face>();Query(root,Math.Min(a.X,b.X),Math.Min(a.Y,b.Y),Math.Max(a.X,b.X),Math.Max(a.Y,b.Y),eps,candidates);var ranges=new List<(double S,double E)>();foreach(var f in candidates){cancellation.ThrowIfCancellationRequested();double enter=0,exit=1;var ring=new[]{f.A,f.B,f.C};double orientation=Cross(f.A,f.B,f.C)>0?1:-1;bool overlapsXY=true;for(int i=0;i<3;i++){var p=ring[i];var q=ring[(i+1)%3];double left=orientation*Cross(p,q,a),right=orientation*Cross(p,q,b);double edgeEps=eps*Math.Max(Math.Abs(q.X-p.X),Math.Abs(q.Y-p.Y));if(left<-edgeEps&&right<-edgeEps){overlapsXY=false;break;}if(left<-edgeEps)enter=Math.Max(enter,-left/(right-left));else if(right<-edgeEps)exit=Math.Min(exit,-left/(right-left));}if(!overlapsXY||exit-enter<=parameterTolerance)continue;
// h0 is the start's height above the face plane and h1 how that offset changes by the end. Since
// the offset is linear in t, both fragment ends within minTolerance means the whole fragment is.
double h0=a.Z-f.Height(a),h1=b.Z-f.Height(b)-h0;if(!(Math.Abs(h0+enter*h1)>minTolerance)&&!(Math.Abs(h0+exit*h1)>minTolerance)&&exit-enter>parameterTolerance)ranges.Add((Math.Max(0.0,enter),Math.Min(1.0,exit)));}
// Contiguous arrangements retain one segment per retained fragment.
if(ranges.Count==0)continue;ranges.Sort((x,y)=>x.S.CompareTo(y.S));var merged=ranges[0];for(int i=1;i<ranges.Count;i++){var next=ranges[i];if(next.S<=merged.E+parameterTolerance)merged=(merged.S,Math.Max(merged.E,next.E));else{Append(merged);merged=next;}}
// Ends within parameterTolerance of 0 or 1 reuse the original points instead of interpolating, so
// unclipped ends stay exact.
Append(merged);void Append((double S,double E) range){var s=original;s.StartPoint=range.S<=parameterTolerance?a:Lerp(a,b,range.S);s.EndPoint=range.E>=1-parameterTolerance?b:Lerp(a,b,range.E);output.Add(s);}}return output;}
/// <summary>
/// Leaves hold at most 16 faces; every node's box encloses all of its faces.
/// </summary>
private static Node Build(Face[] faces,CancellationToken token){token.ThrowIfCancellationRequested();var n=new Node{MinX=faces.Min(f=>f.MinX),MinY=faces.Min(f=>f.MinY),MaxX=faces.Max(f=>f.MaxX),MaxY=faces.Max(f=>f.MaxY)};if(faces.Length<=16){n.Faces=faces;return n;}
// Sorts by box centre along the wider axis and splits at the median. The sort reorders the array
// passed in.
bool xLong=n.MaxX-n.MinX>=n.MaxY-n.MinY;Array.Sort(faces,(a,b)=>(xLong?a.MinX+a.MaxX:a.MinY+a.MaxY).CompareTo(xLong?b.MinX+b.MaxX:b.MinY+b.MaxY));int mid=faces.Length/2;n.Left=Build(faces[..mid],token);n.Right=Build(faces[mid..],token);return n;}
/// <summary>
/// Prunes any node whose box misses the query box widened by e, then tests leaf faces one by one;
/// inner nodes always have both children.
/// </summary>
private static void Query(Node node,double minX,double minY,double maxX,double maxY,double e,List<Face> found){if(node.MaxX<minX-e||node.MinX>maxX+e||node.MaxY<minY-e||node.MinY>maxY+e)return;if(node.Left!=null){Query(node.Left,minX,minY,maxX,maxY,e,found);Query(node.Right!,minX,minY,maxX,maxY,e,found);return;}foreach(var f in node.Faces)if(f.MaxX>=minX-e&&f.MinX<=maxX+e&&f.MaxY>=minY-e&&f.MinY<=maxY+e)found.Add(f);}
private static bool Finite(Point3D p)=>double.IsFinite(p.X)&&double.IsFinite(p.Y)&&double.IsFinite(p.Z);
/// <summary>
/// Twice the signed XY area of a, b, c; positive when c lies left of a→b.
/// </summary>
private static double Cross(Point3D a,Point3D b,Point3D c)=>(b.X-a.X)*(c.Y-a.Y)-(b.Y-a.Y)*(c.X-a.X);
/// <summary>
/// t of 0 gives a, and t of 1 gives b.
/// </summary>
private static Point3D Lerp(Point3D a,Point3D b,double t)=>new(a.X+t*(b.X-a.X),a.Y+t*(b.Y-a.Y),a.Z+t*(b.Z-a.Z));}
