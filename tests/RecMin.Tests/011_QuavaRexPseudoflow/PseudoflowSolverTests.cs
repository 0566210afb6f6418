using QuavaRex.Pseudoflow;

namespace RecMin.Tests;

public class PseudoflowSolverTests
{
    // Ore block 0 lies under waste 1, 2 and 3; ore block 4 under waste 2 (shared with 0) and 5;
    // block 6 is waste on its own. Precedence(block, antecedent): mining block takes antecedent.
    private static readonly Precedence[] Arcs =
        [new(0, 1), new(0, 2), new(0, 3), new(4, 2), new(4, 5)];

    private static readonly long[] Waste = [0, -2, -3, -4, 0, -3, -1];

    [Fact]
    public void MaximumClosureTakesOreWhoseSharedWastePays()
    {
        // Built as 008 builds it: arcs in a CompactArcDictionary, some added after Seal.
        var arcs = new CompactArcDictionary();
        foreach (var arc in Arcs.Take(3)) Assert.True(arcs.TryAdd((arc.Block, arc.Antecedent)));
        Assert.False(arcs.TryAdd((0, 1)));
        arcs.Seal();
        foreach (var arc in Arcs.Skip(3)) Assert.True(arcs.TryAdd((arc.Block, arc.Antecedent)));
        Assert.False(arcs.TryAdd((4, 5)));
        Assert.True(arcs.ContainsKey((4, 2)) && !arcs.ContainsKey((2, 4)));
        var graph = PrecedenceGraph.Create(7, arcs);
        Assert.Equal(5, graph.ArcCount);

        // 0 with 1, 2, 3: 12 - 9 = 3. Block 4 alone with 2 and 5 would lose 4 - 6 = -2, but with 2
        // already paid it adds 4 - 3 = 1. Block 6 stays out.
        long[] values = [12, -2, -3, -4, 4, -3, -1];
        var pit = PseudoflowSolver.Solve(graph, values);

        Assert.Equal([0, 1, 2, 3, 4, 5], pit.SelectedBlocks);
        Assert.Equal(4, pit.EconomicValue);
    }

    [Fact]
    public void NestedPitsGrowWithThePrice()
    {
        var graph = PrecedenceGraph.Create(7, () => Arcs);
        long[][] ore = [[6, 2], [10, 2], [12, 4]];   // values of blocks 0 and 4 at price index 0, 1, 2
        long Value(int price, int block) => block switch { 0 => ore[price][0], 4 => ore[price][1], _ => Waste[block] };
        var reported = new List<int>();

        var pits = NestedPitSolver.Solve(graph, 3, Value, 2, default, (price, _) => { lock (reported) reported.Add(price); });

        // Price 0: 6 - 9 < 0 and 2 - 6 < 0, nothing pays. Price 1: 10 - 9 = 1, block 4 adds 2 - 3 < 0.
        // Price 2: 12 - 9 = 3, block 4 adds 4 - 3 = 1.
        Assert.Empty(pits[0].SelectedBlocks);
        Assert.Equal(0, pits[0].EconomicValue);
        Assert.Equal([0, 1, 2, 3], pits[1].SelectedBlocks);
        Assert.Equal(1, pits[1].EconomicValue);
        Assert.Equal([0, 1, 2, 3, 4, 5], pits[2].SelectedBlocks);
        Assert.Equal(4, pits[2].EconomicValue);
        Assert.Equal([0, 1, 2], reported.OrderBy(p => p));
    }

    [Fact]
    public void SolversStopOnCancellationAndRejectBadArguments()
    {
        var graph = PrecedenceGraph.Create(7, () => Arcs);
        using var cancelled = new CancellationTokenSource();
        cancelled.Cancel();

        Assert.ThrowsAny<OperationCanceledException>(() => PseudoflowSolver.Solve(graph, Waste, cancelled.Token));
        Assert.ThrowsAny<OperationCanceledException>(() => NestedPitSolver.Solve(graph, 2, (_, b) => Waste[b], 1, cancelled.Token));
        Assert.ThrowsAny<OperationCanceledException>(() => PrecedenceGraph.Create(7, () => Arcs, cancelled.Token));

        Assert.Throws<ArgumentException>(() => PseudoflowSolver.Solve(graph, new long[6]));
        Assert.Throws<ArgumentOutOfRangeException>(() => NestedPitSolver.Solve(graph, 0, (_, b) => Waste[b]));
        Assert.Throws<ArgumentOutOfRangeException>(() => NestedPitSolver.Solve(graph, 2, (_, b) => Waste[b], 3));
        // Block 0 is worth less at the higher price index: nested pits need values that never fall.
        Assert.Throws<InvalidOperationException>(() => NestedPitSolver.Solve(graph, 2, (p, b) => b == 0 ? 20 - p : Waste[b]));

        Assert.Throws<ArgumentOutOfRangeException>(() => PrecedenceGraph.Create(3, () => Arcs));
        var passes = 0;
        Assert.Throws<ArgumentException>(() => PrecedenceGraph.Create(7, () => ++passes == 1 ? Arcs : Arcs.Skip(1)));
        var dictionary = new CompactArcDictionary { [(0, 1)] = true };
        Assert.Throws<ArgumentException>(() => dictionary[(0, 2)] = false);
        Assert.Throws<ArgumentException>(() => dictionary.Add((0, 1), true));
    }
}
