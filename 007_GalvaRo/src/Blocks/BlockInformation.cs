/*
 * Summarizes blocks into figures for all, active and inactive groups. Calculate reads the optional
 * factor, weight and grade fields of each block and validates them. It scales volume and weight by
 * the factor, then feeds each block to the all accumulator and to one group accumulator. Each
 * accumulator's Result turns its sums into nullable summary values.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using GarmeRen;

namespace GalvaRo.Blocks;
public sealed record BlockInformationSummary(
    long Count,
    double Volume,
    double? Weight,
    double? Density,
    double? Content,
    double? Mean,
    long MissingWeight,
    long MissingGrade);
public sealed record BlockInformationResult(
    BlockInformationSummary All,
    BlockInformationSummary Active,
    BlockInformationSummary Inactive);

public static class BlockInformation
{
    /// <summary>
    /// With All every block matches; otherwise the block's Active flag must equal whether the scope
    /// is Active, so Inactive picks blocks whose Active is false.
    /// </summary>
    public static bool Matches(BlockEntity block, BlockActivityScope scope) => scope == BlockActivityScope.All || block.Active
        == (scope == BlockActivityScope.Active);

    public static BlockInformationResult Calculate(IEnumerable<BlockEntity> blocks,
        BlockFieldDef? weight,
        BlockFieldDef? grade,
        BlockFieldDef? factor = null,
        CancellationToken cancellation = default)
    {
        Totals all = new(), active = new(), inactive = new();
        foreach (BlockEntity block in blocks)
        {
            cancellation.ThrowIfCancellationRequested();
            // The factor is the proportion of the block that counts; no factor field or a null
            // value gives 1, and a value outside 0 to 1 throws below.
            double proportion = factor is null ? 1 : BlockReport.Number(block, factor, "InvalidFactor") ?? 1;
            if (proportion is < 0 or > 1)
            {
                throw new BlockReportValueException("InvalidFactor", factor!.Name, block);
            }

            double volume = BlockSolid.Volume(block) * proportion;
            // Sizes are checked only after the volume is computed, so a non-positive side or a
            // non-finite scaled volume rejects the block.
            if (block.SizeX <= 0 || block.SizeY <= 0 || block.SizeZ <= 0 || !double.IsFinite(volume))
            {
                throw new ArgumentException("InvalidSize");
            }

            // Weight is scaled by the same proportion as volume, but grade is not; a null weight
            // value stays null and is counted as missing, and a null entry passes the negative
            // test.
            double? entry = weight is null ? null : BlockReport.Number(block, weight, "InvalidWeight") * proportion;
            if (entry < 0)
            {
                throw new BlockReportValueException("InvalidWeight", weight!.Name, block);
            }

            double? facet = grade is null ? null : BlockReport.Number(block, grade, "InvalidGrade");
            // Each block goes into the all totals and into exactly one of active or inactive.
            all.Add(volume, entry, facet);
            (block.Active ? active : inactive).Add(volume, entry, facet);
        }

        return new(all.Result(weight is not null, grade is not null), active.Result(weight is not null, grade is not null),
            inactive.Result(weight is not null, grade is not null));
    }

    private sealed class Totals
    {
        private long count, missingWeight, missingGrade;
        /// <summary>
        /// Weight sums only known weights, while content and gradeWeight sum only blocks that have
        /// both weight and grade, so the mean ignores blocks missing either.
        /// </summary>
        private double volume, weight, content, gradeWeight;

        public void Add(double v, double? w, double? grade)
        {
            ++count;
            volume += v;
            if (w is not null) weight += w.Value; else ++missingWeight;
            if (grade is null) ++missingGrade;
            if (w is not null && grade is not null)
            {
                content += w.Value * grade.Value;
                gradeWeight += w.Value;
            }
        }

        /// <summary>
        /// Mean is weighted by weight: weight 2 with grade 1 and weight 3 with grade 2 give content
        /// 8, gradeWeight 5 and mean 1.6.
        /// </summary>
        public BlockInformationSummary Result(bool hasWeight, bool hasGrade)
        {
            if (!double.IsFinite(volume) || !double.IsFinite(weight) || !double.IsFinite(content))
            {
                throw new ArgumentException("InvalidTotals");
            }

            bool complete = hasWeight && missingWeight == 0;
            // Weight and density appear only when every block had a weight, and density also needs
            // a positive volume; an empty group gives Weight 0 and a null density.
            return new(count, volume, complete ? weight : null, complete && volume > 0 ? weight / volume : null,
                hasGrade && hasWeight && missingWeight == 0 && missingGrade == 0 ? content : null,
                hasGrade && gradeWeight > 0 ? content / gradeWeight : null, missingWeight, missingGrade);
        }
    }
}
