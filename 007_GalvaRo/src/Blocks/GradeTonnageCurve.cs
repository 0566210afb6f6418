/*
 * Builds grade–tonnage curves from blocks. Prepare reads each block's grade and weight, skips
 * blocks with no grade, rejects missing or negative weights, and sorts the pairs by descending
 * grade. Calculate then walks the cutoffs from high to low over that sorted array with one index
 * that only moves forward. Each point's tonnage and mean grade therefore cover every block at or
 * above its cutoff.
 */
using System.Threading;
using GarmeRen;

namespace GalvaRo.Blocks;

public sealed record GradeTonnagePoint(double Cutoff,double Tonnes,double? MeanGrade,long Blocks);
public sealed record GradeTonnageResult(IReadOnlyList<GradeTonnagePoint> Points,long SourceBlocks,long MissingGrades);
public sealed class GradeTonnageCurve
{
 /// <summary>
 /// The first entry holds the highest grade. Prepare throws rather than build a curve with no
 /// entries, so Minimum and Maximum always have an element to read.
 /// </summary>
 readonly(double Grade,double Weight)[]values;
 public double Minimum=>values[^1].Grade; public double Maximum=>values[0].Grade; public long MissingGrades{get;} public long SourceBlocks{get;}
 GradeTonnageCurve((double,double)[]values,long missing,long source){this.values=values;MissingGrades=missing;SourceBlocks=source;}
 public static GradeTonnageCurve Prepare(IEnumerable<BlockEntity>blocks,BlockFieldDef grade,BlockFieldDef weight,CancellationToken cancellation=default)
 {
  if(grade==null||weight==null||!BlockFieldFilter.IsNumeric(grade)||!BlockFieldFilter.IsNumeric(weight))throw new ArgumentException("InvalidFields");
  var list=new List<(double Grade,double Weight)>();long source=0,missing=0;
  // Every block counts toward SourceBlocks. A block with no grade only adds to MissingGrades, but
  // a graded block with no weight is an error.
  foreach(var block in blocks){cancellation.ThrowIfCancellationRequested();source++;double? g=BlockReport.Number(block,grade,"InvalidGrade");if(g==null){missing++;continue;}
  var w=BlockReport.Number(block,weight,"InvalidWeight")??throw new BlockReportValueException("MissingWeight",weight.Name,block);if(w<0)throw new BlockReportValueException("InvalidWeight",weight.Name,block);
  if(!double.IsFinite(g.Value*w))throw new ArgumentException("InvalidTotals");list.Add((g.Value,w));}
  if(list.Count==0)throw new ArgumentException("NoGrades");var values=list.ToArray();Array.Sort(values,(a,b)=>b.Grade.CompareTo(a.Grade));cancellation.ThrowIfCancellationRequested();return new(values,missing,source);
 }
 public GradeTonnageResult Calculate(double minimum,double maximum,int intervals,CancellationToken cancellation=default)
 {
  if(!double.IsFinite(minimum)||!double.IsFinite(maximum)||maximum<minimum||intervals is<1 or>10000)throw new ArgumentException("InvalidParameters");
  // Equal bounds give a single point whatever intervals is. Otherwise there are intervals+1
  // cutoffs, including both bounds.
  int count=minimum==maximum?1:intervals+1;var result=new GradeTonnagePoint[count];int i=0;double weight=0,error=0,weightedGrade=0,gradeError=0;
  for(int interval=count-1;interval>=0;interval--)
  {
   // The bounds are assigned exactly, not interpolated. For minimum 0, maximum 2 and intervals 4,
   // the cutoffs visited are 2, 1.5, 1, 0.5 and 0.
   cancellation.ThrowIfCancellationRequested();var fraction=count==1?0.0:interval/(double)intervals;double cutoff=interval==0?minimum:interval==count-1?maximum:minimum*(1-fraction)+maximum*fraction;
   // Cutoffs fall while grades descend, so each block is summed once and the totals carry over to
   // lower cutoffs. Blocks above maximum fall into the first point.
   while(i<values.Length&&values[i].Grade>=cutoff){cancellation.ThrowIfCancellationRequested();var value=values[i++];Add(ref weight,ref error,value.Weight);Add(ref weightedGrade,ref gradeError,value.Grade*value.Weight);}
   // The mean grade is null when the weight at or above the cutoff totals zero.
   if(!double.IsFinite(cutoff)||!double.IsFinite(weight)||!double.IsFinite(weightedGrade))throw new ArgumentException("InvalidTotals");result[interval]=new(cutoff,weight,weight>0? weightedGrade/weight:null,i);
  }
  return new(result,SourceBlocks,MissingGrades);
 }
 static void Add(ref double sum,ref double error,double value)
 {
  // Kahan-compensated summation.
  double adjusted=value-error,next=sum+adjusted;error=(next-sum)-adjusted;sum=next;
 }
}
