using GarmeRen;

namespace GalvaRo.Blocks;

/// <summary>Block size, grid origin (the corner of block 0, 0, 0) and density of a volume fill.</summary>
public sealed class VolumeBlockParameters
{
    public double SizeX { get; set; }
    public double SizeY { get; set; }
    public double SizeZ { get; set; }
    public Point3D Origin { get; set; }
    public double AverageDensity { get; set; } = 1.0;

    /// <summary>Throws with the localization key of the first invalid value.</summary>
    public void Validate()
    {
        if (!(double.IsFinite(SizeX) && double.IsFinite(SizeY) && double.IsFinite(SizeZ) && SizeX > 0 && SizeY > 0 && SizeZ > 0))
            throw new ArgumentException("InvalidSize");
        if (!(double.IsFinite(Origin.X) && double.IsFinite(Origin.Y) && double.IsFinite(Origin.Z)))
            throw new ArgumentException("InvalidOrigin");
        BlockMass.ValidateDensity(AverageDensity);
    }
}

/// <summary>Progress of a volume fill: scan columns processed of the total, and blocks accepted so far.</summary>
public readonly record struct BlockFillProgress(long Processed, long Total, int Accepted);

/// <summary>Blocks whose centres lie inside the closed mesh; Axis is the scan axis and OpenColumns
/// counts the scan lines that crossed the mesh an odd number of times (left empty).</summary>
public sealed record VolumeBlockFillResult(List<BlockEntity> Blocks, int Axis, int OpenColumns);
