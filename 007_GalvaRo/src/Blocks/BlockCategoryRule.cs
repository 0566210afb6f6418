/*
 * Plain settings for one category rule, enabled by default, with distance 25 and one minimum
 * sample.
 */
namespace GalvaRo.Blocks;

public sealed class BlockCategoryRule
{
    public BlockCategoryCondition Condition { get; set; }
    public bool Enabled { get; set; } = true;
    public double Distance { get; set; } = 25;
    public int MinimumSamples { get; set; } = 1;
}
