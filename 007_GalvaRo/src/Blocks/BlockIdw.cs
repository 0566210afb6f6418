/*
 * Holds the settings for a BlockIdw estimate and a Validate check against a field count, plus a
 * record that carries the estimate's results.
 */
namespace GalvaRo.Blocks;

public sealed class BlockIdwOptions {
    public double Power{get;set;}=2;public double Radius{get;set;}=100;public double FactorA{get;set;}=1;public double FactorB{get;set;}=1;public double FactorC{get;set;}=1;public bool AnisotropicDistance{get;set;}=true;public double Azimuth{get;set;}
    public double Dip{get;set;}public double Roll{get;set;}public int MaximumSamples{get;set;}=12;public int MinimumSamples{get;set;}=1;public int MaximumPerHole{get;set;}
    public bool MissingQuadrantsAsZero{get;set;}
    /// <summary>
    /// Defaults to four rules at distances 25, 50, 75 and 100, which is the exact count Validate
    /// requires.
    /// </summary>
    public BlockCategoryRule[] Categories{get;set;}=Enumerable.Range(1,4).Select(i=>new BlockCategoryRule{Distance=i*25}).ToArray();public bool CategoriesUseAllCandidates{get;set;}
    /// <summary>
    /// CategoryField starts at -1, so Validate throws until it is set within 0 to fields-1. A
    /// MaximumSamples of 0 or less skips the MinimumSamples ceiling, so Minimum 5 with Maximum 0
    /// passes.
    /// </summary>
    public int CategoryField{get;set;}=-1;public void Validate(int fields){if(!(new[]{Power,Radius,FactorA,FactorB,FactorC,Azimuth,Dip,Roll}.All(v=>double.IsFinite(v))&&Power>0&&Power<=32&&Radius>0&&FactorA>0&&FactorB>0&&FactorC>0&&Math.Abs(Dip)<=90&&MinimumSamples>=1&&MaximumSamples>=0&&(MaximumSamples<=0||MinimumSamples<=MaximumSamples)&&MaximumPerHole>=0&&CategoryField>=0&&CategoryField<fields&&Categories.Length==4))throw new ArgumentException("InvalidIdwOptions");if(!Categories.All(c=>double.IsFinite(c.Distance)&&c.Distance>0&&c.MinimumSamples>=1&&Enum.IsDefined(c.Condition)))throw new ArgumentException("InvalidCategories");}
}
public sealed record BlockIdwResult(double?[][] Values,int[] Categories,int[] Counts,double?[] Nearest,int Estimated);
