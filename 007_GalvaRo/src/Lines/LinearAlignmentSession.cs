/*
 * Builds a route of stations through user-picked target points. Each leg is a circular turn of
 * fixed radius, tangent to the incoming heading, followed by a straight run to the target. The
 * targets, the extra loop count for each target, the built stations and the index where each leg
 * ends are kept in step. Commit appends one leg with per-segment grades, while CommitUniform and
 * Rebuild rerun Build over every target so that one constant grade spans the whole route. The
 * Preview methods compute the same results without storing them, and GetDrawingInformation
 * measures the stored or previewed route for display.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using GarmeRen;
namespace GalvaRo.Lines;
public sealed class LinearAlignmentSession {
 /// <summary>
 /// Each leg's first station replaces the previous leg's end station, so consecutive legs share one
 /// station.
 /// </summary>
 readonly List<AlignmentStation> stations = new();
 readonly List<Point3D> targets = new();
 /// <summary>
 /// legEnds holds the station index where each leg ends, with 0 for the first target. manualTurns
 /// holds one extra-loop count per target, at the same index as targets.
 /// </summary>
 readonly List<int> legEnds = new(), manualTurns = new();
 /// <summary>
 /// True while the stations carry the single grade fitted by Build; Commit clears it.
 /// </summary>
 bool fitted;
 LinearGeometryParameters? lastParameters;
 public bool IsUniformFitted => fitted;
 public IReadOnlyList<AlignmentStation> Stations => stations;
 public bool CanFinish => stations.Count >= 2;
 public void Reset() { stations.Clear(); targets.Clear(); legEnds.Clear(); manualTurns.Clear(); fitted = false; }
 public void UndoPoint() {
  if (targets.Count == 0) return;
  // Fitting is dropped and the whole route is rebuilt from the remaining targets with the
  // parameters used last, so routes built by Commit and by CommitUniform are undone the same way.
  targets.RemoveAt(targets.Count - 1); fitted = false; manualTurns.RemoveAt(manualTurns.Count - 1); Rebuild(lastParameters!);
 }
 public void Rebuild(LinearGeometryParameters p) {
  // Fitting carries over only while the slope mode stays Uniform; in any other mode the rebuild
  // uses per-segment grades.
  var fit = fitted && p.SlopeMode == LinearSlopeMode.Uniform; var legs = new List<int>();
  var result = Build(targets, p, fit, legs, manualTurns);
  fitted = fit; legEnds.Clear(); legEnds.AddRange(legs); stations.Clear(); stations.AddRange(result);
  lastParameters = p;
 }
 public LinearRouteExtension PreviewUniform(Point3D target, LinearGeometryParameters p, int extraTurns = 0) {
  var legs = new List<int>();
  var route = Build(targets.Append(target).ToList(), p, true, legs, manualTurns.Append(extraTurns).ToList());
  // The second-to-last leg end is the station where the new final leg begins; with fewer than two
  // leg ends it is 0.
  return new(route, null, 0, 0, legs.Count >= 2 ? legs[^2] : 0);
 }
 public void CommitUniform(Point3D target, LinearGeometryParameters p, int extraTurns = 0) {
  var legs = new List<int>();
  // The route is built before any state changes, so an exception from Build leaves the session as
  // it was.
  var route = Build(targets.Append(target).ToList(), p, true, legs, manualTurns.Append(extraTurns).ToList());
  legEnds.Clear(); legEnds.AddRange(legs); manualTurns.Add(extraTurns); targets.Add(target);
  fitted = true; lastParameters = p; stations.Clear(); stations.AddRange(route);
 }
 public LinearRouteExtension Preview(Point3D target, LinearGeometryParameters parameters, int extraTurns = 0) {
  parameters.Validate();
  if (stations.Count == 0) {
   // With no route yet, the preview is a single station at the target with zero heading and grade.
   // SetCount sizes the list so the span slot can be written directly.
   var empty = new List<AlignmentStation>(1); CollectionsMarshal.SetCount(empty, 1);
   CollectionsMarshal.AsSpan(empty)[0] = new AlignmentStation(target, 0, 0, 0); return new(empty, null, 0, 0, 0);
  }
  // A heading is used only once two stations exist; from a lone first station the leg is a plain
  // straight.
  return Extend(stations[^1], target, parameters, stations.Count > 1, extraTurns);
 }
 public void Commit(Point3D target, LinearGeometryParameters parameters, int extraTurns = 0) {
  if (!double.IsFinite(target.X) || !double.IsFinite(target.Y) || !double.IsFinite(target.Z)) throw new ArgumentException("InvalidPoint");
  // Preview runs first, so an invalid leg throws before targets or turns change.
  var route = Preview(target, parameters, extraTurns); manualTurns.Add(extraTurns); targets.Add(target);
  lastParameters = parameters; fitted = false;
  if (stations.Count == 0) { stations.Add(route.Stations[0]); legEnds.Add(0); return; }
  // The extension's first station replaces the old end station, which gives it the grade averaged
  // across the joint.
  stations[^1] = route.Stations[0];
  stations.AddRange(route.Stations.Skip(1)); legEnds.Add(stations.Count - 1);
 }
 public LinearGeometryDrawingInformation? GetDrawingInformation(LinearRouteExtension? preview = null, bool fullPreview = false) {
  if (stations.Count == 0 || lastParameters is null) return null;
  // By default the last leg starts at the second-to-last leg end.
  var route = stations.ToList(); var lastLegStart=legEnds.Count>=2?legEnds[^2]:0;
  if (preview is not null) {
   // A full preview, as PreviewUniform returns, replaces the whole route and brings its own leg
   // start. A partial preview drops the stored end station, which the extension's first station
   // repeats, and its last leg starts at that index.
   if(fullPreview){route.Clear();lastLegStart=preview.LastLegStartIndex;}else{lastLegStart=route.Count-1;route.RemoveAt(route.Count-1);}
   route.AddRange(preview.Stations);
  }
  double total = 0, last = 0;
  for (var i = 1; i < route.Count; i++) {
    var a = route[i - 1]; var b = route[i];
    // atan2(cross, dot) of consecutive headings gives the unsigned turn between them, in the range
    // [0, π].
    var angle = Math.Abs(Math.Atan2(a.DirectionX*b.DirectionY - a.DirectionY*b.DirectionX, a.DirectionX*b.DirectionX + a.DirectionY*b.DirectionY));
    // A step that turns is measured as an arc, radius times angle; for example, radius 10 and a
    // 0.1 rad turn give 1. A step that does not turn is measured by its plan chord.
    var distance = angle > 1e-10 ? lastParameters.TurnRadius*angle : Math.Sqrt(Math.Pow(b.Point.X-a.Point.X,2) + Math.Pow(b.Point.Y-a.Point.Y,2));
    // Each plan distance is combined with the height change; only steps past lastLegStart count
    // toward the last-leg length.
    var segment = Math.Sqrt(distance*distance + Math.Pow(b.Point.Z-a.Point.Z,2)); total += segment;
    if (i > lastLegStart) last += segment;
  }
  return new(total, last, route[^1].Point.Z);
 }
 /// <summary>
 /// Works in two passes. The first extends every leg without loops to learn sweeps, straight
 /// lengths and circle centres; the second extends again with the requested and fitted loops.
 /// requestedTurns is aligned with points, so leg i reads entry i+1.
 /// </summary>
 static List<AlignmentStation> Build(IReadOnlyList<Point3D> points, LinearGeometryParameters p, bool fit, List<int>? ends = null, IReadOnlyList<int>? requestedTurns = null) {
  p.Validate();
  if (points.Count == 0) return new List<AlignmentStation>();
  if (points.Any(v => !double.IsFinite(v.X) || !double.IsFinite(v.Y) || !double.IsFinite(v.Z))) throw new ArgumentException("InvalidPoint");
  var legs = new List<LinearRouteExtension>(); var start = new AlignmentStation(points[0],0,0,0); var current = start;
  for (var i=1;i<points.Count;i++) { var leg = Extend(current, points[i], p, i>1); legs.Add(leg); current = leg.Stations[^1]; }
  var turns = new int[legs.Count];double totalDistance=0;
  // Loops are allowed only on legs that turn, because a straight leg has no circle centre.
  for (var i=0;i<turns.Length;i++) { turns[i]=requestedTurns is null?0:requestedTurns[i+1]; if(turns[i]<0||turns[i]>10000)throw new ArgumentException("TooDense"); if(turns[i]>0&&legs[i].CircleCenter is null)throw new ArgumentException("NoSpiralCurve"); }
  var requestedLength=turns.Sum()*2*Math.PI*p.TurnRadius;
  // The overall rise must match the Ascending flag. horizontal is the plan length of all arcs and
  // straights, without loops.
  if(fit&&legs.Count>0){var dz=points[^1].Z-points[0].Z;if(dz*(p.Ascending?1:-1)<0)throw new ArgumentException("SlopeDirectionMismatch");var horizontal=legs.Sum(e=>e.StraightLength+p.TurnRadius*Math.Abs(e.SweepAngle));var length=horizontal+requestedLength;
    var turned=legs.Select((e,i)=>(e,i)).Where(x=>Math.Abs(x.e.SweepAngle)>1e-10).Select(x=>x.i).ToArray();var desired=(turned.Length>0?Math.Min(p.StraightSlope,p.CurveSlope):p.StraightSlope)/100;
    // Adds the loops needed to reach the desired slope, spread round-robin over the turning legs.
    // Example: a rise of 10 at 2% needs 500 of length; with 300 horizontal and radius 10, each
    // loop is about 62.83, the ratio 3.18 rounds up to 4 loops, and the grade becomes 10/551.3.
    // The 1e-10 stops an exact fit from gaining a loop.
    var needed=Math.Max(0,Math.Ceiling((Math.Abs(dz)/desired-horizontal)/(2*Math.PI*p.TurnRadius)-1e-10));if(needed>0&&turned.Length==0)throw new ArgumentException("NoSpiralCurve");if(needed>10000)throw new ArgumentException("TooDense");for(var i=0;i<needed;i++)turns[turned[i%turned.Length]]++;length+=needed*2*Math.PI*p.TurnRadius;totalDistance=dz/length;if(Math.Abs(totalDistance)*100<p.MinimumSlope-1e-8)throw new ArgumentException("BelowMinimumSlope");
  } if(legs.Sum(e=>e.Stations.Count)+turns.Sum()*Math.Ceiling(2*Math.PI/p.AngleStep)>200000)throw new ArgumentException("TooDense");
  var result=new List<AlignmentStation>{start}; ends?.Add(0);
  // Legs are joined as in Commit: each leg's first station replaces the previous end station.
  for(var i=0;i<legs.Count;i++){var leg=Extend(result[^1],points[i+1],p,i>0,turns[i]);result[^1]=leg.Stations[0];result.AddRange(leg.Stations.Skip(1));ends?.Add(result.Count-1);}
  if(fit&&result.Count>1){double z=0;int k=0;var first=result[0];first.Grade=totalDistance;result[0]=first;
   // z accumulates path length leg by leg. Each arc segment adds radius*angle/segments and the
   // leg's end station adds the straight length, so each height is the start Z plus grade times z.
   // The segment counts match those Extend makes for the same sweep including loops.
   for(var j=0;j<legs.Count;j++){var angle=Math.Abs(legs[j].SweepAngle)+turns[j]*2*Math.PI;var segments=angle>0?Math.Max(1,(int)Math.Ceiling(angle/p.AngleStep)):0;for(var s=1;s<=segments+1;s++){z+=s<=segments?p.TurnRadius*angle/segments:legs[j].StraightLength;var station=result[++k];station.Point=new(station.Point.X,station.Point.Y,points[0].Z+totalDistance*z);station.Grade=totalDistance;result[k]=station;}}
   // The last station is snapped to the exact final target so that rounding in z cannot move it.
   var end=result[^1];end.Point=points[^1];result[^1]=end;
  }
  if(result.Count>200000)throw new ArgumentException("TooDense");
  return result;
 }
 /// <summary>
 /// Builds a straight when there is no heading or the target lies dead ahead. Otherwise it builds
 /// an arc of TurnRadius on the target's side, tangent to the heading, then a straight from the
 /// tangent point to the target.
 /// </summary>
 public static LinearRouteExtension Extend(AlignmentStation start, Point3D target, LinearGeometryParameters p, bool hasHeading = true, int extraTurns = 0) {
  p.Validate(); var o=start.Point; var dx=target.X-o.X;var dy=target.Y-o.Y;
  if(extraTurns<0||extraTurns>10000)throw new ArgumentException("TooDense");
  var length=Math.Sqrt(dx*dx+dy*dy); if(length<=1e-8) throw new ArgumentException("PointTooClose");
  var straightGrade=p.SignedStraightSlope/100;
  LinearRouteExtension Straight(double hx,double hy){
   if(extraTurns>0)throw new ArgumentException("NoSpiralCurve");
   // On a leg with a heading, the first station averages the incoming grade with this leg's grade.
   var last=new Point3D(target.X,target.Y,o.Z+length*straightGrade);return new([new(o,hx,hy,hasHeading?(start.Grade+straightGrade)/2:straightGrade),new(last,hx,hy,straightGrade)],null,0,length,0);
  }
  var curveGrade=p.SignedCurveSlope/100;if(!hasHeading)return Straight(dx/length,dy/length);
  var dirX=start.DirectionX;var dirY=start.DirectionY;var cross=dirX*dy-dirY*dx;
  // A target straight behind falls through to the turn; with cross near zero and not negative it
  // turns left.
  if(Math.Abs(cross)<=length*1e-10&&dirX*dx+dirY*dy>0)return Straight(dirX,dirY);
  // sign +1 turns counterclockwise. For heading (1,0) and a target to the left, cross > 0 and the
  // centre is at (o.X, o.Y+R).
  var sign=cross<0?-1:1;var radius=p.TurnRadius;var cx=o.X-sign*dirY*radius;var cy=o.Y+sign*dirX*radius;
  var tx=target.X-cx;var ty=target.Y-cy;var targetDistance=Math.Sqrt(tx*tx+ty*ty);
  if(targetDistance<=radius+1e-8)throw new ArgumentException("InsideTurnCircle");
  // acos(R/d) is the angle at the centre between the target and each tangent point.
  var targetAngle=Math.Atan2(ty,tx);var halfTangent=Math.Acos(Math.Clamp(radius/targetDistance,-1,1));var startAngle=Math.Atan2(o.Y-cy,o.X-cx);
  double endAngle=0;Point3D tangentPoint=default;bool found=false;
  foreach(var candidate in new[]{targetAngle-halfTangent,targetAngle+halfTangent}){
   var px=cx+radius*Math.Cos(candidate);var py=cy+radius*Math.Sin(candidate);
   var tangentX=-sign*Math.Sin(candidate);var tangentY=sign*Math.Cos(candidate);
   // Keeps the tangent point whose direction of travel points toward the target.
   if(!(tangentX*(target.X-px)+tangentY*(target.Y-py)<=0)){endAngle=candidate;tangentPoint=new(px,py,0);found=true;break;}
  }
  if(!found)throw new ArgumentException("InsideTurnCircle");
  // The sweep is normalised to [0, 2π) in the turning direction, and each extra loop then adds a
  // full circle.
  var sweep=sign*(endAngle-startAngle);while(sweep<0)sweep+=2*Math.PI;while(sweep>=2*Math.PI)sweep-=2*Math.PI;sweep+=extraTurns*2*Math.PI;
  var segments=Math.Max(1,(int)Math.Ceiling(sweep/p.AngleStep));if(segments>200000)throw new ArgumentException("TooDense");
  var result=new List<AlignmentStation>{new(o,dirX,dirY,(start.Grade+curveGrade)/2)};
  for(var i=1;i<=segments;i++){var fraction=sweep*i/segments;var a=startAngle+sign*fraction;
   // Height rises by arc length times the curve grade.
   var point=new Point3D(cx+radius*Math.Cos(a),cy+radius*Math.Sin(a),o.Z+radius*fraction*curveGrade);
   result.Add(new(point,-sign*Math.Sin(a),sign*Math.Cos(a),curveGrade));}
  var straightLength=Math.Sqrt(Math.Pow(target.X-tangentPoint.X,2)+Math.Pow(target.Y-tangentPoint.Y,2));
  // The final arc station averages the curve and straight grades.
  var finalCurve=result[^1];result[^1]=finalCurve with{Grade=(curveGrade+straightGrade)/2};
  var last=new Point3D(target.X,target.Y,finalCurve.Point.Z+straightLength*straightGrade);result.Add(new(last,finalCurve.DirectionX,finalCurve.DirectionY,straightGrade));
  if(!double.IsFinite(last.Z))throw new ArgumentException("InvalidPoint");return new(result,new Point3D(cx,cy,o.Z),sign*sweep,straightLength,0);
 }
}
