/*
 * Marks blocks for removal by where each block's centroid falls relative to a projection scene.
 * The scene is prepared once by VolumeBlockFiller.Prepare; Intervals then gives the crossings of a
 * line through each centroid along the prepared axis. For the above and below regions, the
 * centroid height is compared with the lowest or highest crossing. For inside and outside, it is
 * tested against paired entry and exit values. The WholeBlock criterion replaces that centroid
 * answer with a BlockT3WholeBlock test. The returned array runs parallel to the blocks, with
 * counts of removed, near-boundary and unresolved blocks.
 */
using GalvaRo.Lines;

namespace GalvaRo.Blocks;

/// <summary>
/// Vertical region relative to a projection scene.
/// </summary>
public enum BlockT3Region
{
    Inside,
    Outside,
    Above,
    Below,
    /// <summary>No region chosen: what a field records when its caller names none.</summary>
    All
}

/// <summary>
/// Decision criterion for block/scene relation.
/// </summary>
public enum BlockT3Criterion
{
    Centroid,
    WholeBlock
}

/// <summary>
/// Result of preview execution.
/// </summary>
public sealed record BlockT3FilterResult(
    bool[] Remove,
    int Removed,
    int Boundary,
    int Uncertain)
{
    /// <summary>
    /// Orthogonal horizontal axis of prepared scene.
    /// </summary>
    public int Axis { get; init; }
}

/// <summary>
/// Previews block deletion from projection scene.
/// </summary>
public static class BlockT3Filter
{
    /// <summary>
    /// Previews centroid deletion.
    /// </summary>
    public static BlockT3FilterResult Calculate(
        IReadOnlyList<GarmeRen.BlockEntity> blocks,
        IReadOnlyList<ProjectionFace> mesh,
        bool deleteInside,
        CancellationToken cancellation = default,
        IProgress<int>? progress = null)
        => Calculate(
            blocks,
            mesh,
            deleteInside ? BlockT3Region.Inside : BlockT3Region.Outside,
            BlockT3Criterion.Centroid,
            cancellation,
            progress);

    /// <summary>
    /// Previews volume-relative deletion.
    /// </summary>
    public static BlockT3FilterResult Calculate(
        IReadOnlyList<GarmeRen.BlockEntity> blocks,
        IReadOnlyList<ProjectionFace> mesh,
        BlockT3Region region,
        BlockT3Criterion criterion = BlockT3Criterion.Centroid,
        CancellationToken cancellation = default,
        IProgress<int>? progress = null,
        bool keepOnly = false)
    {
        // Enum.IsDefined rejects integers cast to either enum that name no member.
        if (!Enum.IsDefined(region) ||
            !Enum.IsDefined(criterion))
            throw new ArgumentOutOfRangeException();

        // Whole-block tests and the above/below regions work from per-axis block extents, so those
        // modes hand the block list to GarmeRen.BlockSolid.RequireAxisAligned before any scene
        // work.
        bool VerticalScene =
            criterion == BlockT3Criterion.WholeBlock ||
            region is BlockT3Region.Above or BlockT3Region.Below;
        if (VerticalScene)
            GarmeRen.BlockSolid.RequireAxisAligned(blocks);

        // Above is true for both Above and Below. It tells Prepare to build the scene for that use
        // and selects the first/last-crossing comparison below. Keep-only inverts the final
        // answer, which is only accepted for these two regions.
        bool Above = region is BlockT3Region.Above
            or BlockT3Region.Below;
        if (keepOnly && !Above)
            throw new ArgumentException(
                "Keep-only mode requires an above/below region.",
                nameof(keepOnly));

        // hits and intervals are reused buffers that each Intervals call overwrites.
        var prepared = VolumeBlockFiller.Prepare(
            mesh,
            cancellation,
            Above);
        var whole = new BlockT3WholeBlock(prepared, cancellation);
        var hits = new List<double>();
        var intervals = new List<double>();
        var result = new bool[blocks.Count];
        int removed =
            0,
            boundary =
            0,
            uncertain =
            0;
        // Caches the last queried column so consecutive blocks on the same U,V line reuse its
        // intervals. NaN never compares equal, so the first finite block always queries. Example:
        // blocks at (10, 20, z) for z = 1..5, with Z as the prepared axis, cost one Intervals
        // call.
        double lastU =
            double.NaN,
            lastV = double.NaN;

        for (int i = 0; i < blocks.Count; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            var center = blocks[i].Center;
            double Coordinate(int axis)
                => axis == 0 ? center.X :
                   axis == 1 ? center.Y :
                   center.Z;

            // A block with a non-finite centroid is counted as unresolved and left unmarked.
            if (!double.IsFinite(center.X) ||
                !double.IsFinite(center.Y) ||
                !double.IsFinite(center.Z))
                uncertain++;
            else
            {
                double U = Coordinate(prepared.UAxis);
                double V = Coordinate(prepared.VAxis);
                if (U != lastU || V != lastV)
                {
                    prepared.Intervals(U, V, hits, intervals);
                    lastU = U;
                    lastV = V;
                }

                if (Above)
                {
                    // No crossing in this column leaves the height undecided, so the block is
                    // unresolved and kept.
                    if (intervals.Count == 0)
                        uncertain++;
                    else
                    {
                        // The boundary count uses the centroid Z against the lowest and highest
                        // crossings, widened by Tolerance on either side.
                        if (Math.Abs(center.Z - intervals[0]) <= prepared.Tolerance ||
                            Math.Abs(center.Z - intervals[^1]) <= prepared.Tolerance)
                            boundary++;

                        // Below removes only blocks clearly under the lowest crossing, and Above
                        // only those clearly over the highest. Example: crossings [5, 12],
                        // Tolerance 0.01, Below. z = 4.98 is removed because it is under 4.99. z =
                        // 4.995 only counts as boundary.
                        result[i] = region == BlockT3Region.Below
                            ? center.Z < intervals[0] - prepared.Tolerance
                            : center.Z > intervals[^1] + prepared.Tolerance;
                        // The whole-block answer overrides the centroid one. A null answer keeps
                        // the block and counts it as unresolved.
                        if (criterion == BlockT3Criterion.WholeBlock)
                        {
                            var vertical = whole.Vertical(blocks[i], region);
                            result[i] = vertical ?? false;
                            if (vertical is null)
                                uncertain++;
                        }
                        if (result[i])
                            removed++;
                    }
                }
                else if ((intervals.Count & 1) != 0)
                    uncertain++;
                else
                {
                    // Intervals holds entry/exit pairs along the prepared axis. The centroid is
                    // inside if any pair, widened by Tolerance, contains it, and only that first
                    // matching pair feeds the boundary count. Example: [0, 3, 7, 9] at depth 7.005
                    // with Tolerance 0.01 is inside and on a boundary.
                    double Depth = Coordinate(prepared.Axis);
                    bool Inside = false;
                    for (int j = 0; j < intervals.Count; j += 2)
                    {
                        if (Depth >= intervals[j] - prepared.Tolerance &&
                            Depth <= intervals[j + 1] + prepared.Tolerance)
                        {
                            Inside = true;
                            if (Math.Abs(Depth - intervals[j]) <=
                                prepared.Tolerance ||
                                Math.Abs(Depth - intervals[j + 1]) <=
                                prepared.Tolerance)
                                boundary++;
                            break;
                        }
                    }

                    // Any region other than Inside that reaches this branch removes blocks whose
                    // centroid is not inside.
                    result[i] = region == BlockT3Region.Inside
                        ? Inside
                        : !Inside;
                    if (criterion == BlockT3Criterion.WholeBlock)
                    {
                        // Volume receives the centroid verdict so it can answer false at once when
                        // the centroid already contradicts the region.
                        var inside = whole.Volume(blocks[i], region, Inside);
                        result[i] = inside ?? false;
                        if (inside is null)
                            uncertain++;
                    }
                    if (result[i])
                        removed++;
                }
            }

            // Progress is reported every 1024 blocks. The product is formed in long so i * 100
            // cannot overflow int.
            if (i % 1024 == 0)
                progress?.Report((int)(i * 100L /
                    Math.Max(1, blocks.Count)));
        }

        // Inverting turns the above/below selection into the set to keep. Blocks left false as
        // unresolved or invalid therefore end up marked for removal.
        if (keepOnly)
        {
            for (int i = 0; i < result.Length; i++)
            {
                if ((i & 1023) == 0)
                    cancellation.ThrowIfCancellationRequested();
                result[i] = !result[i];
            }
            removed = blocks.Count - removed;
        }

        cancellation.ThrowIfCancellationRequested();
        progress?.Report(100);

        // Axis carries the prepared scene's depth axis back to the caller.
        return new BlockT3FilterResult(
            result,
            removed,
            boundary,
            uncertain)
        {
            Axis = prepared.Axis
        };
    }
}
