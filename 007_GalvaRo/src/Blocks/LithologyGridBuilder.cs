/*
 * Defines lithology modelling inputs and outputs: interval segments, a mutable parameter set with
 * defaults, and the result shape. Grid validates the parameters, rejecting undefined enum values
 * and out-of-range numbers, and returns the cell count on each axis. Radii turns Range and the
 * three ratios into per-axis radii.
 */
using GarmeRen;

namespace GalvaRo.Blocks;

public sealed record LithologySegment(
    Point3D A,Point3D B,string Category,int ColorArgb,string Borehole,string? BoreholeKey=null)
{
    /// <summary>The same interval of the same hole and category, whatever its display colour and hole key.</summary>
    public bool Matches(LithologySegment other) =>
        A.Equals(other.A) && B.Equals(other.B) && Borehole == other.Borehole &&
        string.Equals(Category, other.Category, StringComparison.OrdinalIgnoreCase);
}

/// <summary>
/// The properties are plain setters, and nothing checks them until Grid runs.
/// </summary>
public sealed class LithologyModelParameters
{
    public LithologyModelMethod Method{get;set;}
    public int Neighbours{get;set;}=8;
    public int MinimumNeighbours{get;set;}=1;
    public double VotePower{get;set;}=2;
    public double MinX{get;set;}
    public double MinY{get;set;}
    public double MinZ{get;set;}
    public double MaxX{get;set;}=100;
    public double MaxY{get;set;}=100;
    public double MaxZ{get;set;}=100;
    public double SizeX{get;set;}=10;
    public double SizeY{get;set;}=10;
    public double SizeZ{get;set;}=10;
    public double Range{get;set;}=100;
    public double AverageDensity{get;set;}=1;
    public bool Anisotropic{get;set;}
    public double Azimuth{get;set;}
    public double Dip{get;set;}
    public double Roll{get;set;}
    public double RatioA{get;set;}=1;
    public double RatioB{get;set;}=1;
    public double RatioC{get;set;}=1;
    public string[]? IncludedCategories{get;set;}
    public string UpperSurfaceName{get;set;}="";
    public LithologyUpperLimitMode UpperLimitMode{get;set;}
    public double RbfRegularization{get;set;}=0.00001;
    public ImplicitSamplingMode ImplicitSampling{get;set;}
    public ImplicitDetailLevel ImplicitDetail{get;set;}=ImplicitDetailLevel.Normal;
    public string ImplicitSourceField{ get; set; } = "@lithology";
    public bool UseLocalEllipsoids{get;set;}
    public double AdvancedControlSpacing{get;set;}
    public double AdvancedContactTolerance{get;set;}

    /// <summary>
    /// Validates user supplied grid values and returns the number of X, Y and
    /// Z cells.
    /// </summary>
    public (int x,int y,int z)Grid()
    {
        // Neighbours must be 1 to 256, MinimumNeighbours from 1 to Neighbours, and VotePower
        // greater than 0 and at most 10.
        if(!Enum.IsDefined(Method)||!Enum.IsDefined(UpperLimitMode)||!Enum.IsDefined(ImplicitSampling)||!Enum.IsDefined(ImplicitDetail)||
            Neighbours is<1 or>256||MinimumNeighbours<1||MinimumNeighbours>Neighbours||!double.IsFinite(VotePower)||VotePower<=0||VotePower>10)
            throw new ArgumentException("InvalidParameters");
        double[]all=[MinX,MinY,MinZ,MaxX,MaxY,MaxZ,SizeX,SizeY,SizeZ,Range,RatioA,RatioB,RatioC,Azimuth,Dip,Roll];
        // Cell sizes must also convert to float without overflowing or rounding to zero, because
        // they are passed on as floats.
        if(all.Any(v=>!double.IsFinite(v))||MaxX<=MinX||MaxY<=MinY||MaxZ<=MinZ||SizeX<=0||SizeY<=0||SizeZ<=0||Range<=0||
            RatioA<=0||RatioB<=0||RatioC<=0||Math.Abs(Dip)>90||new double[]{SizeX,SizeY,SizeZ}.Any(v=>v>float.MaxValue||(float)v==0))
            throw new ArgumentException("InvalidParameters");
        BlockMass.Weight((float)SizeX,(float)SizeY,(float)SizeZ,AverageDensity);
        // Ceiling keeps a partial last cell. An X extent of 100 with SizeX 30 gives 4 cells.
        var count=new[]{Math.Ceiling((MaxX-MinX)/SizeX),Math.Ceiling((MaxY-MinY)/SizeY),Math.Ceiling((MaxZ-MinZ)/SizeZ)};
        // Each count must fit in int for the casts on return. The product is checked as a double.
        if(count.Any(n=>!double.IsFinite(n)||n>int.MaxValue)||count[0]*count[1]*count[2]>=long.MaxValue)
            throw new ArgumentException("TooManyCells");
        // A cell larger than the extent is clamped to the extent. The check below then rejects
        // origins so large that adding the cell size leaves them unchanged, such as MinX 1e20 with
        // size 1.
        double finalSizeX=Math.Min(SizeX,MaxX-MinX), finalSizeY=Math.Min(SizeY,MaxY-MinY), finalSizeZ=Math.Min(SizeZ,MaxZ-MinZ);
        if(MinX+finalSizeX==MinX||MinY+finalSizeY==MinY||MinZ+finalSizeZ==MinZ)
            throw new ArgumentException("InvalidParameters");
        return((int)count[0],(int)count[1],(int)count[2]);
    }
    public Point3D[]Axes()=>new EllipsoidDefinition{Azimuth=Azimuth,Dip=Dip,Roll=Roll}.Axes();
    public double[]Radii()
    {
        // Isotropic settings use Range on all three axes, ignoring the ratios.
        if(!Anisotropic)return [Range,Range,Range];
        // The ratios are scaled by the largest so the longest radius equals Range. For example,
        // Range 100 with ratios 2, 1 and 0.5 gives 100, 50 and 25.
        double m=Math.Max(RatioA,Math.Max(RatioB,RatioC));
        return [Range*(RatioA/m),Range*(RatioB/m),Range*(RatioC/m)];
    }
}

public sealed record LithologyModelResult(List<BlockEntity>Blocks,int Assigned,long Unknown,
    Dictionary<string,int>Counts);
