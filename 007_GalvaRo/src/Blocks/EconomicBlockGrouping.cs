/*
 * Validates blocks carrying grade and tonnes, marks those above the cut-off as ore, then fills
 * short runs of waste lying between ore along lines of touching blocks on each axis. A run is
 * filled only when its grade combined with the ore on each side stays above the cut-off. Lines are
 * built once, and passes over the three axes repeat until a full pass changes nothing, because a
 * fill on one axis can join runs on another. The final ore set is summed into volume, tonnes and
 * weighted grade, and passed to EconomicBlockThickness when any minimum exceeds one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GarmeRen;

namespace GalvaRo.Blocks;

/// <summary>Economic block grouping: like-grade grouping with "added waste" — a
/// low-grade gap between two high-grade blocks is absorbed as waste when the
/// combined tonnage-weighted grade still justifies mining it.</summary>
public static class EconomicBlockGrouping
{
    /// <param name="cutoff">Cut-off grade; above the cut-off is ore, below is waste.</param>
    /// <param name="maximumWaste">Maximum number of waste blocks absorbed in a gap.</param>
    public static EconomicBlockResult Generate(
        IReadOnlyList<EconomicBlockInput> input, double cutoff, int maximumWaste,
        System.Threading.CancellationToken cancellation = default,
        IProgress<int>? progress = null, EconomicBlockMinimums? minimums = null)
    {
        // A maximumWaste of 0 is accepted, but no gap is ever absorbed because every gap holds at
        // least one block.
        if (!double.IsFinite(cutoff) || maximumWaste < 0)
            throw new ArgumentException("InvalidParameters");
        if (minimums != null && (minimums.X < 1 || minimums.Y < 1 || minimums.Z < 1))
            throw new ArgumentException("InvalidMinimums");
        int count = input.Count;
        BlockSolid.RequireAxisAligned(input.Select(i => i.Block));

        var ore = new bool[count];
        var tonnes = new double[count];
        var grade = new double[count];
        var weight = new double[count];
        // Keys compare exact values, so blocks differing only by rounding are not treated as
        // duplicates.
        var seen = new HashSet<(double, double, double, float, float, float)>();
        int initialOre = 0;
        for (int i = 0; i < count; i++)
        {
            // One slice per block bounds the work after cancellation, regardless of count.
            cancellation.ThrowIfCancellationRequested();
            var b = input[i].Block;
            if (!double.IsFinite(b.Center.X) || !double.IsFinite(b.Center.Y) || !double.IsFinite(b.Center.Z) ||
                !float.IsFinite(b.SizeX) || !float.IsFinite(b.SizeY) || !float.IsFinite(b.SizeZ) ||
                b.SizeX <= 0 || b.SizeY <= 0 || b.SizeZ <= 0 || !double.IsFinite(input[i].Grade))
                throw new ArgumentException("InvalidBlocks");
            if (!seen.Add((b.Center.X, b.Center.Y, b.Center.Z, b.SizeX, b.SizeY, b.SizeZ)))
                throw new ArgumentException("DuplicateBlocks");
            // The cast applies to SizeX, so the whole product is computed in double; this volume
            // feeds only the total volume.
            weight[i] = (double)b.SizeX * b.SizeY * b.SizeZ;
            if (!double.IsFinite(input[i].Tonnes) || input[i].Tonnes <= 0) throw new ArgumentException("InvalidWeight");
            tonnes[i] = input[i].Tonnes;
            // grade holds tonnes times grade (contained metal), so summed metal divided by summed
            // tonnes gives a tonnage-weighted grade.
            grade[i] = tonnes[i] * input[i].Grade;
            if (!double.IsFinite(grade[i])) throw new ArgumentException("InvalidBlocks");
            // The comparison is strict, so a block exactly at the cut-off starts as waste.
            ore[i] = input[i].Grade > cutoff;
            if (ore[i]) initialOre++;
        }

        // Lines along each axis, grouped by their position on the other two axes.
        var lines = new List<int[]>[3];
        for (int axis = 0; axis < 3; axis++)
        {
            cancellation.ThrowIfCancellationRequested();
            // a and c are the other two axes; for example, axis 0 pairs with 1 and 2.
            int a = (axis + 1) % 3, c = (axis + 2) % 3;
            lines[axis] = new List<int[]>();
            foreach (var cell in Enumerable.Range(0, count)
                .GroupBy(i => (Coordinate(input[i].Block, a), Coordinate(input[i].Block, c),
                               Size(input[i].Block, a), Size(input[i].Block, c))))
            {
                cancellation.ThrowIfCancellationRequested();

                // Blocks sharing position and size on the other axes form a column sorted along
                // this axis; it is split wherever neighbours do not touch, and only runs of two or
                // more are kept.
                var column = cell.OrderBy(i => Coordinate(input[i].Block, axis)).ToArray();
                int start = 0;
                // k reaches column.Length so that the last run is flushed.
                for (int k = 1; k <= column.Length; k++)
                {
                    if (k < column.Length && Adjacent(input[column[k - 1]].Block, input[column[k]].Block, axis))
                        continue;
                    if (k - start > 1) lines[axis].Add(column[start..k]);
                    start = k;
                }
            }
        }

        // Iterates until no axis changes anything else.
        int addedWaste = 0;
        int cycles = 0;
        int changes;
        do
        {
            changes = 0;
            cycles++;
            for (int axis = 0; axis < 3; axis++)
            {
                foreach (var line in lines[axis])
                {
                    cancellation.ThrowIfCancellationRequested();

                    int k = 0;
                    while (k < line.Length && !ore[line[k]]) k++;
                    if (k >= line.Length) continue;
                    // s and d are the tonnes and metal of the ore run to the left of the next gap.
                    double s = tonnes[line[k]], d = grade[line[k]];
                    k++;
                    while (k < line.Length)
                    {
                        if (ore[line[k]]) { s += tonnes[line[k]]; d += grade[line[k++]]; continue; }

                        // Start of a gap of waste blocks of length n.
                        cancellation.ThrowIfCancellationRequested();

                        int i = k;
                        double s1 = 0, d1 = 0;
                        while (k < line.Length && !ore[line[k]]) { s1 += tonnes[line[k]]; d1 += grade[line[k++]]; }
                        // Waste at the end of a line has no ore after it and is never absorbed.
                        if (k == line.Length) break;
                        double s2 = 0, d2 = 0;
                        int j = k;
                        while (k < line.Length && ore[line[k]]) { s2 += tonnes[line[k]]; d2 += grade[line[k++]]; }
                        // Example: left run 10 t at grade 2 (d=20), gap 5 t at grade 0.4 (d1=2),
                        // cut-off 1: (20+2)/15 ≈ 1.47, so the left side passes; the right run is
                        // tested the same way.
                        int n = j - i;
                        // Absorb the gap when it is small enough and the combined grade stays above the cut-off.
                        if (n <= maximumWaste && (d + d1) / (s + s1) > cutoff && (d2 + d1) / (s2 + s1) > cutoff)
                        {
                            // After absorbing, the left run grows to include the gap and the right
                            // run, so the next gap is tested against the whole merged run;
                            // otherwise testing restarts from the right run alone.
                            for (int m = i; m < j; m++) ore[line[m]] = true;
                            addedWaste += n;
                            s += s1 + s2;
                            d += d1 + d2;
                            // Blocks only ever turn from waste to ore, so changes eventually
                            // reaches zero and the loop ends.
                            changes += n;
                        }
                        else { s = s2; d = d2; }
                    }
                }
                // Reports 1, 2 and 3 in every cycle, so the values repeat across cycles.
                progress?.Report(axis + 1);
            }
        } while (changes > 0);

        // Blocks belonging to the final ore set, in the original input order.
        double totalVolume = 0, totalTonnes = 0, totalGrade = 0;
        // Each absorbed block was waste before, so the capacity equals the final ore count.
        var blocks = new List<BlockEntity>(initialOre + addedWaste);
        for (int i = 0; i < count; i++)
        {
            if (!ore[i]) continue;
            blocks.Add(input[i].Block);
            totalVolume += weight[i];
            totalTonnes += tonnes[i];
            totalGrade += grade[i];
        }

        cancellation.ThrowIfCancellationRequested();

        // Every tonnage is positive, so totalTonnes is zero only when no ore remains; MeanGrade is
        // then 0.
        var result = new EconomicBlockResult(blocks, initialOre, addedWaste, cycles,
            totalVolume, totalTonnes, totalTonnes == 0 ? 0 : totalGrade / totalTonnes);
        // The thickness step is skipped when all minimums are 1 or there is no ore.
        if (minimums != null && (minimums.X != 1 || minimums.Y != 1 || minimums.Z != 1) && blocks.Count > 0)
            return EconomicBlockThickness.Apply(input, result, cutoff, minimums, cancellation);
        return result;
    }

    private static double Coordinate(BlockEntity b, int axis)
        => axis == 0 ? b.Center.X : axis == 1 ? b.Center.Y : b.Center.Z;

    private static float Size(BlockEntity b, int axis)
        => axis == 0 ? b.SizeX : axis == 1 ? b.SizeY : b.SizeZ;

    private static bool Adjacent(BlockEntity a, BlockEntity b, int axis)
    {
        // Blocks touch when a's upper face meets b's lower face; for example, centres 5 and 15
        // with size 10 both give 10.
        double highA = Coordinate(a, axis) + Size(a, axis) / 2;
        double lowB = Coordinate(b, axis) - Size(b, axis) / 2;
        // The tolerance scales with the smaller block size, or with the coordinate magnitude when
        // coordinates are large enough for rounding to dominate.
        double tolerance = Math.Max(Math.Min(Size(a, axis), Size(b, axis)) * 1e-8,
                                    Math.Max(Math.Abs(highA), Math.Abs(lowB)) * 2e-15);
        return Math.Abs(highA - lowB) <= tolerance;
    }
}
