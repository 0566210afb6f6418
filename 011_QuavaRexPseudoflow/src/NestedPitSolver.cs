/*
 * Computes one pit per price index, with pits nested by price. The highest index is solved on the
 * full graph first. The remaining indices are solved by recursive bisection, where each middle pit
 * bounds its neighbours. Lower-index halves may only use blocks inside the middle pit.
 * Higher-index halves, when no arc filter is given, keep the middle pit's blocks pinned.
 * SolveRange builds a reduced precedence graph over the unpinned blocks for PseudoflowSolver, and
 * branches write distinct result indices.
 */
using System.Diagnostics;

namespace QuavaRex.Pseudoflow;
/// <summary>
/// VariableNodes and VariableArcs count the free blocks and the arcs of the reduced graph that was
/// actually solved. Corrected marks a pit that was re-solved to restore containment.
/// </summary>
public sealed record NestedPitSolution(int[] SelectedBlocks, long EconomicValue, int VariableNodes, int VariableArcs, long RootIterations, TimeSpan Elapsed, bool Corrected = false);

/// <summary>Nested pit decomposition that solves price indices by bisection around the midpoint.</summary>
public static class NestedPitSolver
{
    public static NestedPitSolution[] Solve(
        PrecedenceGraph graph, int priceCount, Func<int, int, long> value, int parallelism = 2,
        CancellationToken cancellationToken = default, Action<int, int>? progress = null,
        Func<int, int, int, bool>? includeArc = null)
    {
        ArgumentNullException.ThrowIfNull(graph);
        ArgumentNullException.ThrowIfNull(value);
        ArgumentOutOfRangeException.ThrowIfLessThan(priceCount, 1);
        // The parallelism value is a worker budget that is halved at each parallel split.
        if (parallelism is not (1 or 2 or 4)) { throw new ArgumentOutOfRangeException(nameof(parallelism)); }
        cancellationToken.ThrowIfCancellationRequested();
        NestedPitSolution[] result = new NestedPitSolution[priceCount];
        Stopwatch stopwatch = Stopwatch.StartNew();
        long[] values = new long[graph.NodeCount];
        // Cancellation is checked once every 8192 blocks, when the low 13 bits are zero.
        for (int block = 0; block < values.Length; block++) { values[block] = value(priceCount - 1, block); if ((block & 8191) == 0) { cancellationToken.ThrowIfCancellationRequested(); } }
        PitSolution largest = PseudoflowSolver.Solve(graph, values, cancellationToken);
        result[^1] = new NestedPitSolution(largest.SelectedBlocks, largest.EconomicValue, graph.NodeCount, graph.ArcCount, largest.RootIterations, stopwatch.Elapsed, false);
        int completed = 1;
        progress?.Invoke(priceCount - 1, completed);

        // Nested pits require block values that do not decrease with the price index.
        foreach (int block in largest.SelectedBlocks)
        {
            // Only the largest pit's blocks are checked, because every later upper bound is drawn
            // from them.
            long previous = value(0, block);
            for (int price = 1; price < priceCount; price++)
            {
                long current = value(price, block); if (current < previous) { throw new InvalidOperationException($"Non-monotone economic values at block {block}, price index {price}."); }
                previous = current;
            }
            cancellationToken.ThrowIfCancellationRequested();
        }

        // With priceCount 1 this range is empty.
        Solve(0, priceCount - 2, [], largest.SelectedBlocks, parallelism);

        if (includeArc != null)
        {
            // The set containment chain must follow the supplied precedence relation. The scheduling-specific filter
            // can otherwise make a previously computed pit contain blocks whose weaker prerequisite was excluded.
            int[] wider = largest.SelectedBlocks;
            for (int price = priceCount - 2; price >= 0; price--)
            {
                cancellationToken.ThrowIfCancellationRequested();
                int inner = 0;
                bool contained = true;
                foreach (int block in result[price].SelectedBlocks)
                {
                    // Two-pointer subset test over ascending arrays.
                    while (inner < wider.Length && wider[inner] < block) { inner++; }
                    if (inner == wider.Length || wider[inner] != block) { contained = false; break; }
                }
                // Re-solves with the wider pit as the only bound and no pinned blocks, which keeps
                // the result inside it.
                if (!contained) { result[price] = SolveRange(price, [], wider) with { Corrected = true }; }
                wider = result[price].SelectedBlocks;
            }
        }

        cancellationToken.ThrowIfCancellationRequested();
        return result;

        NestedPitSolution SolveRange(int middle, int[] lower, int[] upper)
        {
            // Dense active-pit local index. Lower-bound pits are already collapsed outside.
            cancellationToken.ThrowIfCancellationRequested();
            Stopwatch timer = Stopwatch.StartNew();
            // -1 marks blocks outside upper and -2 marks pinned lower blocks; any other value is
            // the dense local index.
            int[] map = new int[graph.NodeCount]; Array.Fill(map, -1);
            List<int> ids = new(upper.Length - lower.Length);
            int pinned = 0;
            foreach (int block in upper)
            {
                // Both bounds must be ascending, with lower inside upper. For example, upper
                // [1,3,5,8] with lower [3,8] gives locals 1→0 and 5→1.
                if (pinned < lower.Length && lower[pinned] == block) { map[block] = -2; pinned++; }
                else { map[block] = ids.Count; ids.Add(block); }
            }
            if (pinned != lower.Length) { throw new InvalidOperationException("Nested pit bounds are inconsistent."); }
            long[] local = new long[ids.Count];
            for (int i = 0; i < ids.Count; i++) { local[i] = value(middle, ids[i]); if ((i & 8191) == 0) { cancellationToken.ThrowIfCancellationRequested(); } }
            PrecedenceGraph localGraph = PrecedenceGraph.Create(ids.Count, Arcs, cancellationToken);
            PitSolution solved = PseudoflowSolver.Solve(localGraph, local, cancellationToken);
            int[] merged = new int[lower.Length + solved.SelectedBlocks.Length];
            for (int a = 0, b = 0, i = 0; i < merged.Length; i++)
            {
                // int.MaxValue is a sentinel once the local selection is used up, so the remaining
                // lower blocks drain into merged.
                int next = b < solved.SelectedBlocks.Length ? ids[solved.SelectedBlocks[b]] : int.MaxValue;
                if (a < lower.Length && lower[a] < next) { merged[i] = lower[a++]; }
                else { merged[i] = next; b++; }
            }
            long economic = solved.EconomicValue;
            // Pinned blocks are always selected, so their values at this price are added to the
            // local objective.
            foreach (int block in lower) { economic = checked(economic + value(middle, block)); }
            return new NestedPitSolution(merged, economic, ids.Count, localGraph.ArcCount, solved.RootIterations, timer.Elapsed, false);

            IEnumerable<Precedence> Arcs()
            {
                // Scheduling-specific policies may exclude some DAG arcs.
                long visited = 0;
                for (int mapped = 0; mapped < ids.Count; mapped++)
                {
                    for (int edge = graph.Offsets[ids[mapped]]; edge < graph.Offsets[ids[mapped] + 1]; edge++)
                    {
                        if (includeArc != null && !includeArc(middle, ids[mapped], graph.Targets[edge])) { continue; }
                        int target = map[graph.Targets[edge]];
                        // An arc leaving upper breaks the bounds. Arcs to pinned blocks are
                        // dropped because those blocks are already selected.
                        if (target == -1) { throw new InvalidOperationException("Outer pit violates a precedence."); }
                        if (target >= 0) { yield return new Precedence(mapped, target); }
                        if ((++visited & 8191) == 0) { cancellationToken.ThrowIfCancellationRequested(); }
                    }
                }
            }
        }

        void Solve(int start, int end, int[] lower, int[] upper, int budget)
        {
            cancellationToken.ThrowIfCancellationRequested();
            if (start > end) { return; }
            // For example, a range of 0..5 gives a middle of 2.
            int middle = start + (end - start) / 2;
            NestedPitSolution item = SolveRange(middle, lower, upper);
            result[middle] = item;
            int[] selected = item.SelectedBlocks;
            progress?.Invoke(middle, Interlocked.Increment(ref completed));
            // With an arc filter, the right half gets no pinned blocks, and the containment pass
            // repairs any break.
            int[] nextLower = includeArc == null ? selected : [];
            // Total workers stay within the requested budget.
            if (budget > 1 && start < middle && middle < end)
            {
                Parallel.Invoke(
                    new ParallelOptions { CancellationToken = cancellationToken, MaxDegreeOfParallelism = 2 },
                    () => Solve(start, middle - 1, lower, selected, budget / 2),
                    () => Solve(middle + 1, end, nextLower, upper, budget - budget / 2));
            }
            else
            {
                Solve(start, middle - 1, lower, selected, budget);
                Solve(middle + 1, end, nextLower, upper, budget);
            }
        }
    }
}
