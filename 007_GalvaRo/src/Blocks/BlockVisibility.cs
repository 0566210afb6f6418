using GarmeRen;
namespace GalvaRo.Blocks;
/// <summary>Progress snapshot reported during block cone visibility.</summary>
public readonly record struct BlockConeProgress(string Stage,long Processed,long Total,long Blocks);
/// <summary>Result of deterministic block cone visibility.</summary>
/// <param name="Blocks">Exposed ore blocks.</param>
/// <param name="OreBlocks">Ore blocks recognized before visibility.</param>
/// <param name="ColumnSeeds">Ore top cells used as ray positions.</param>
/// <param name="ExaminedColumns">Columns actually sampled, including empty space.</param>
/// <param name="MissingTerrainColumns">Columns without terrain data.</param>
/// <param name="OreWithoutTerrain">Compatible ore blocks without terrain.</param>
/// <param name="OreAboveTerrain">Compatible ore blocks above terrain.</param>
/// <param name="Volume">Summed voxel volume before percentage scaling.</param>
public sealed record BlockConeResult(List<BlockEntity> Blocks,int OreBlocks,int ColumnSeeds,long ExaminedColumns,long MissingTerrainColumns,int OreWithoutTerrain,int OreAboveTerrain,double Volume);
