/*
 * Stores each block's antecedent list in compressed-row form. Offsets holds nodeCount + 1 running
 * row starts and Targets holds all antecedents back to back, so row b is Targets[Offsets[b]] up to
 * Targets[Offsets[b+1]]. One factory enumerates a caller-supplied arc sequence twice: it first
 * counts arcs per block, then fills the rows, and throws if the second enumeration disagrees with
 * the first. The other factory copies rows from a CompactArcDictionary. Both factories check node
 * indices and poll the cancellation token, and Antecedents hands out read-only slices of the
 * finished arrays.
 */
namespace QuavaRex.Pseudoflow;

/// <summary>
/// Immutable compressed explicit-precedence graph. The dependency storage is shared and read-only;
/// solver-specific mutable state never aliases it.
/// </summary>
public sealed class PrecedenceGraph
{
    /// <summary>
    /// Row starts are nondecreasing and Offsets[0] stays 0, so NodeCount is one less than the array
    /// length.
    /// </summary>
    internal readonly int[] Offsets;
    internal readonly int[] Targets;

    public int NodeCount => checked(Offsets.Length - 1);
    public int ArcCount => Targets.Length;
    /// <summary>
    /// Both arrays count four bytes per int; for 3 nodes and 5 arcs that is (4 + 5) * 4 = 36 bytes.
    /// </summary>
    public long StorageBytes => (checked(Offsets.LongLength) + Targets.LongLength) * sizeof(int);
    private PrecedenceGraph(int[] offsets, int[] targets) { Offsets = offsets; Targets = targets; }
    /// <summary>Returns an immutable span over the requested row.</summary>
    public ReadOnlySpan<int> Antecedents(int block)
    {
        ArgumentOutOfRangeException.ThrowIfNegative(block);
        ArgumentOutOfRangeException.ThrowIfGreaterThanOrEqual(block, NodeCount);
        // The row length is the gap between adjacent offsets, so a block without antecedents gets
        // an empty span.
        return Targets.AsSpan(Offsets[block], checked(Offsets[block + 1] - Offsets[block]));
    }
    /// <summary>Builds a graph by replaying the caller-supplied arc source in two deterministic passes.</summary>
    public static PrecedenceGraph Create(int nodeCount, Func<IEnumerable<Precedence>> readArcs,
        CancellationToken cancellationToken = default)
    {
        ArgumentNullException.ThrowIfNull(readArcs);
        ArgumentOutOfRangeException.ThrowIfNegative(nodeCount);
        if (nodeCount >= Array.MaxLength) throw new ArgumentOutOfRangeException(nameof(nodeCount));
        cancellationToken.ThrowIfCancellationRequested();
        var offsets = new int[checked(nodeCount + 1)];
        long count = 0;
        foreach (Precedence arc in readArcs())
        {
            Validate(arc, nodeCount);
            // Counts are stored one slot ahead so the prefix sum below turns each entry into its
            // row start; arcs from blocks 0, 2 and 2 on three nodes give [0,1,0,2], then
            // [0,1,1,3].
            ++offsets[checked(arc.Block + 1)];
            if (++count > Array.MaxLength)
                throw new ArgumentException("Too many explicit arcs for a .NET array.");
            // The mask checks the token once every 8192 arcs.
            if ((count & 0x1FFF) == 0) cancellationToken.ThrowIfCancellationRequested();
        }
        for (int i = 1; i < offsets.Length; ++i) offsets[i] += offsets[i - 1];
        int[] targets = new int[checked((int)count)];
        // The copies act as per-row write cursors so offsets stays intact; each row keeps the
        // order in which its arcs were enumerated.
        var positions = (int[])offsets.Clone();
        long offset = 0;
        foreach (Precedence arc in readArcs())
        {
            Validate(arc, nodeCount);
            // A row overflowing its counted space means the replay produced different arcs; rows
            // that come up short are caught after the loop.
            if (positions[arc.Block] >= offsets[arc.Block + 1])
                throw new ArgumentException("The arc factory changed between passes.");
            targets[positions[arc.Block]++] = arc.Antecedent;
            if ((++offset & 0x1FFF) == 0) cancellationToken.ThrowIfCancellationRequested();
        }
        for (int i = 0; i < nodeCount; ++i)
            if (positions[i] != offsets[i + 1]) throw new ArgumentException("The arc factory changed between passes.");
        cancellationToken.ThrowIfCancellationRequested();
        return new PrecedenceGraph(offsets, targets);
    }
    /// <summary>Compresses a dictionary of rows keyed by block 0..<paramref name="nodeCount"/> - 1.</summary>
    public static PrecedenceGraph Create(int nodeCount, CompactArcDictionary arcs,
        CancellationToken cancellationToken = default)
    {
        ArgumentNullException.ThrowIfNull(arcs);
        ArgumentOutOfRangeException.ThrowIfNegative(nodeCount);
        if (nodeCount >= Array.MaxLength) throw new ArgumentOutOfRangeException(nameof(nodeCount));
        if (arcs.Count > Array.MaxLength) throw new ArgumentException("Too many explicit arcs.");
        var offsets = new int[checked(nodeCount + 1)];
        foreach (var row in arcs.Rows)
        {
            cancellationToken.ThrowIfCancellationRequested();
            if (row.Key < 0 || row.Key >= nodeCount) throw new ArgumentOutOfRangeException(nameof(arcs));
            // Row lengths go one slot ahead, and the prefix sum below turns them into row starts.
            offsets[checked(row.Key + 1)] = row.Value.Count;
        }
        for (int i = 1; i <= nodeCount; ++i) offsets[i] += offsets[i - 1];
        var targets = new int[arcs.Count];
        foreach (var row in arcs.Rows)
        {
            cancellationToken.ThrowIfCancellationRequested();
            foreach (int target in row.Value)
                if (target < 0 || target >= nodeCount) throw new ArgumentOutOfRangeException(nameof(arcs));
            // Each row is copied whole to its start offset once all of its targets pass the bounds
            // check.
            row.Value.CopyTo(targets, offsets[row.Key]);
        }
        cancellationToken.ThrowIfCancellationRequested();
        return new PrecedenceGraph(offsets, targets);
    }
    /// <summary>
    /// Both endpoints must lie in 0..count - 1.
    /// </summary>
    private static void Validate(Precedence arc, int count)
    {
        if (arc.Block < 0 || arc.Block >= count || arc.Antecedent < 0 || arc.Antecedent >= count)
            throw new ArgumentOutOfRangeException(nameof(arc), "Every arc endpoint must be an existing node.");
    }
}
