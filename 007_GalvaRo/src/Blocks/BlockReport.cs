using GarmeRen;
namespace GalvaRo.Blocks;
/// <summary>Classified and total block-model report computed from loaded source blocks.</summary>
/// <param name="Total">All valid blocks.</param><param name="Below">Valid blocks below the cut-off.</param><param name="Above">Valid blocks at or above the cut-off.</param><param name="MissingCutoff">Valid blocks whose selected cut-off grade is missing.</param><param name="CutoffField">Selected cut-off grade name.</param><param name="Cutoff">Cut-off value.</param>
public sealed record BlockReportResult(
 BlockReportSummary Total, BlockReportSummary Below, BlockReportSummary Above, BlockReportSummary MissingCutoff,
 string? CutoffField, double? Cutoff);
/// <summary>Actionable block-level report failure.</summary>
public sealed class BlockReportValueException:ArgumentException
{
 /// <summary>Gets the invalid field name.</summary>
 public string Field{get;}
 /// <summary>Gets the invalid block X.</summary>
 public int X{get;}
 /// <summary>Gets the invalid block Y.</summary>
 public int Y{get;}
 /// <summary>Gets the invalid block Z.</summary>
 public int Z{get;}
 /// <summary>Creates an error for block-specific validation.</summary>
 public BlockReportValueException(string code,string field,BlockEntity block):base(code)
 {Field=field;X=block.Idx;Y=block.Idy;Z=block.Idz;}
}
/// <summary>Streams source blocks and accumulates grade-domain report totals.</summary>
public static partial class BlockReport
{
 /// <summary>
 /// Computes report totals and optional classification. Source blocks are never mutated.
 /// </summary>
 /// <param name="source">Loaded source block stream.</param>
 /// <param name="weight">Valid tonnage field.</param>
 /// <param name="factor">Optional validated estimation/percent factor.</param>
 /// <param name="grades">Ordered report grade fields.</param>
 /// <param name="cutoffField">Optional classification grade field.</param>
 /// <param name="cutoff">Classification value; grade is Above when equal.</param>
 /// <param name="cancellation">Cooperative cancellation token.</param>
 public static BlockReportResult Calculate(IEnumerable<BlockEntity> source,BlockFieldDef weight,BlockFieldDef? factor,IReadOnlyList<BlockFieldDef> grades,BlockFieldDef? cutoffField=null,double cutoff=0.0,CancellationToken cancellation=default)
 {
  // Four scopes share one grade buffer, refilled for each block before any Add.
  if(!double.IsFinite(cutoff))throw new ArgumentException("InvalidCutoff");var t=new Totals(grades);var below=new Totals(grades);var above=new Totals(grades);var missing=new Totals(grades);var vals=new double?[grades.Count];int cutoffIndex=-1;
  if(cutoffField is not null)for(int i=0;i<grades.Count;i++)if(grades[i].Index==cutoffField.Index){cutoffIndex=i;break;}
  foreach(var b in source)
  {
   // A factor field whose value is missing counts as 1.0, the whole block, instead of failing.
   cancellation.ThrowIfCancellationRequested();double factorValue=factor is null?1.0:Number(b,factor,"InvalidFactor")??1.0;
   if(factorValue<0||factorValue>1)throw new BlockReportValueException("InvalidFactor",factor!.Name,b);
   var w=Number(b,weight,"InvalidWeight");if(w is null)throw new BlockReportValueException("MissingWeight",weight.Name,b);if(w<0)throw new BlockReportValueException("InvalidWeight",weight.Name,b);
   // Volume and tonnes are both scaled by the factor, so a factor of 0.5 on a block of 1000 m³ and
   // 2600 t counts as 500 m³ and 1300 t.
   var volume=BlockSolid.Volume(b)*factorValue;if(b.SizeX<=0||b.SizeY<=0||b.SizeZ<=0||!double.IsFinite(volume))throw new ArgumentException("InvalidSize");var tonnes=w.Value*factorValue;
   for(int i=0;i<vals.Length;i++)vals[i]=Number(b,grades[i],"InvalidGrade");t.Add(volume,tonnes,vals);
   // Classification reuses the already read grade when the cut-off field is one of the report
   // grades, and reads it separately only otherwise.
   if(cutoffField is not null){var c=cutoffIndex>=0?vals[cutoffIndex]:Number(b,cutoffField,"InvalidGrade");if(c is null)missing.Add(volume,tonnes,vals);else if(c>=cutoff)above.Add(volume,tonnes,vals);else below.Add(volume,tonnes,vals);}
  }var r=new BlockReportResult(t.Result(),below.Result(),above.Result(),missing.Result(),cutoffField?.Name,cutoffField is null?null:cutoff);if(r.Total.Blocks==0)throw new ArgumentException("EmptySource");return r;
 }
 /// <summary>Mutable aggregate counters for one report scope.</summary>
 sealed class Totals(IReadOnlyList<BlockFieldDef> grades)
 {
  public void Add(double v,double t,double?[] values)
  {
   blocks++;volume+=v;tonnes+=t;
   for(int i=0;i<grades.Count;i++)
   {
    // A missing grade is counted, and its block's tonnes are left out of that grade's average
    // weight.
    if(values[i] is not {} value){missing[i]++;continue;}
    weighted[i]+=value*t;weights[i]+=t;
   }
  }
  public BlockReportSummary Result()
  {
   // Sums can overflow to infinity over large models even when each block is finite.
   if(!double.IsFinite(volume)||!double.IsFinite(tonnes)||weighted.Any(n=>!double.IsFinite(n)))throw new ArgumentException("InvalidTotals");
   // The average is tonnage-weighted: grades 2 and 4 on 100 t and 300 t give (200+1200)/400 = 3.5.
   // With zero weight the average is null.
   return new(blocks,volume,tonnes,[.. grades.Select((g,i)=>new BlockReportGrade(g.Name,weights[i]>0?weighted[i]/weights[i]:null,missing[i],weights[i],g.DisplayAsPercentage))]);
  }
  long blocks;double volume,tonnes;
  readonly double[] weighted=new double[grades.Count],weights=new double[grades.Count];
  readonly long[] missing=new long[grades.Count];
 }
}
