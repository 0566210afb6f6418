/*
 * Estimates, for each axis-aligned block, the fraction of its volume that lies in the requested
 * region; entries stay null when a block is skipped, invalid or unresolved. Above and below blocks
 * must first pass the coverage-only vertical test. Inside and outside blocks first try an exact
 * whole-block test that settles them at 0 or 1. The rest are sampled on a
 * subdivisions-by-subdivisions grid of lines through the block along the prepared axis. Each
 * line's share of the region, clipped to the block's extent, is summed and then normalised.
 */
using GalvaRo.Lines;

namespace GalvaRo.Blocks;

/// <summary>
/// Calculates coverage of regular-block volumes by a scene.
/// </summary>
public static class BlockT3Fractions
{
    /// <summary>
    /// Calculates estimated covered fractions in parallel with blocks.
    /// A null value marks an unresolved block.
    /// </summary>
    public static double?[] Calculate(
        IReadOnlyList<GarmeRen.BlockEntity> blocks,
        IReadOnlyList<ProjectionFace> mesh,
        BlockT3Region region,
        int subdivisions = 10,
        IReadOnlyList<bool>? skip = null,
        CancellationToken cancellation = default,
        IProgress<int>? progress = null)
    {
        // Precision 2 to 100 means 4 to 10,000 sample lines per block.
        if (!Enum.IsDefined(region) ||
            subdivisions < 2 ||
            subdivisions > 100)
            throw new ArgumentException("InvalidPrecision");
        GarmeRen.BlockSolid.RequireAxisAligned(blocks);
        // skip, when given, must run parallel to blocks.
        if (skip is not null && skip.Count != blocks.Count)
            throw new ArgumentException("InvalidSource");

        bool Above = region is BlockT3Region.Above
            or BlockT3Region.Below;
        var prepared = VolumeBlockFiller.Prepare(
            mesh, cancellation, Above);
        var whole = new BlockT3WholeBlock(prepared, cancellation);
        var result = new double?[blocks.Count];
        var hits = new List<double>();
        var intervals = new List<double>();
        for (int i = 0; i < blocks.Count; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            var entity = blocks[i];
            var size = new double[]
            {
                entity.SizeX, entity.SizeY, entity.SizeZ
            };
            var center = new double[]
            {
                entity.Center.X, entity.Center.Y, entity.Center.Z
            };
            // Skipped blocks, and blocks with a non-finite or non-positive size or a non-finite
            // centre, keep a null entry.
            if (skip?[i] == true ||
                size.Any(s => !double.IsFinite(s) || s <= 0) ||
                center.Any(c => !double.IsFinite(c)))
                continue;

            var low = Enumerable.Range(0, 3)
                .Select(a => center[a] - size[a] / 2)
                .ToArray();
            // With coverageOnly, Vertical answers true or null, never false. A block whose
            // footprint the scene does not cover is left null.
            if (Above)
            {
                var vertical = whole.Vertical(
                    entity,
                    region,
                    coverageOnly: true);
                if (!(vertical ?? false))
                    continue;
            }
            // Once the centroid side is known, a true from Volume means the whole block shares
            // that side, so the fraction is exactly 1 or 0. Example: region Outside, centroid
            // inside and whole block inside gives 0.
            if (!Above)
            {
                prepared.Intervals(
                    center[prepared.UAxis],
                    center[prepared.VAxis],
                    hits,
                    intervals);
                // An odd number of crossings cannot be paired, so the block stays null.
                if ((intervals.Count & 1) != 0)
                    continue;
                bool inside = false;
                for (int j = 0; j < intervals.Count; j += 2)
                {
                    if (center[prepared.Axis] >=
                            intervals[j] - prepared.Tolerance &&
                        center[prepared.Axis] <=
                            intervals[j + 1] + prepared.Tolerance)
                    {
                        inside = true;
                        break;
                    }
                }
                var isWhole = whole.Volume(
                    entity,
                    inside ? BlockT3Region.Inside :
                             BlockT3Region.Outside,
                    inside);
                if (isWhole == true)
                {
                    result[i] = region == BlockT3Region.Inside
                        ? inside ? 1 : 0
                        : inside ? 0 : 1;
                    continue;
                }
            }

            // low2 and high bound the block along the prepared axis; Overlap clips any interval to
            // that extent.
            double covered = 0;
            bool ok = true;
            double low2 = low[prepared.Axis];
            double high = low2 + size[prepared.Axis];
            // The inner break only leaves the k loop; the ok check in the outer condition then
            // stops the j loop.
            for (int j = 0; j < subdivisions && ok; j++)
            for (int k = 0; k < subdivisions; k++)
            {
                cancellation.ThrowIfCancellationRequested();
                // Samples sit at cell centres. Example: low 100, size 10, 10 subdivisions gives u
                // = 100.5, 101.5, …, 109.5.
                double u = low[prepared.UAxis] +
                    (j + .5) * size[prepared.UAxis] / subdivisions;
                double v = low[prepared.VAxis] +
                    (k + .5) * size[prepared.VAxis] / subdivisions;
                prepared.Intervals(u, v, hits, intervals);
                if (Above)
                {
                    // A sample line with no crossing leaves the block unresolved.
                    if (intervals.Count == 0)
                    {
                        ok = false;
                        break;
                    }
                    // Below covers from minus infinity up to the lowest crossing; Above covers
                    // from the highest crossing upward.
                    covered += region == BlockT3Region.Below
                        ? Overlap(
                            double.NegativeInfinity,
                            intervals[0])
                        : Overlap(intervals[^1], double.PositiveInfinity);
                }
                else
                {
                    // Any odd crossing count along any sample line marks the whole block
                    // unresolved.
                    if ((intervals.Count & 1) != 0)
                    {
                        ok = false;
                        break;
                    }
                    double inside = 0;
                    for (int m = 0; m < intervals.Count; m += 2)
                        inside += Overlap(intervals[m], intervals[m + 1]);
                    covered += region == BlockT3Region.Inside
                        ? inside
                        : size[prepared.Axis] - inside;
                }
            }
            // Normalises by the length of every sample line combined, and the clamp absorbs
            // rounding. Example: size 10, 2 subdivisions, covered lengths 10, 10, 5 and 5 give 30
            // / 40 = 0.75.
            if (ok)
                result[i] = Math.Clamp(
                    covered / (size[prepared.Axis] * subdivisions * subdivisions),
                    0,
                    1);

            // Progress is reported every 64 blocks.
            if (i % 64 == 0)
                progress?.Report((int)(i * 100L /
                    Math.Max(1, blocks.Count)));

            // Captures low2 and high from the current block, so it always clips to that block's
            // extent.
            double Overlap(double a, double b)
                => Math.Max(
                    0,
                    Math.Min(high, b) - Math.Max(low2, a));
        }

        cancellation.ThrowIfCancellationRequested();
        progress?.Report(100);
        return result;
    }
}
