/*
 * Solves a maximum-value closure with a pseudoflow algorithm: Solve checks the inputs, runs an
 * Engine, and reports every block whose label reached the node count together with their summed
 * value. The Engine starts with one tree per block, each hung on that block's own source or sink
 * arc, and queues the positive blocks as strong roots by label. Each processed root searches its
 * tree depth-first for an arc to a node labelled one lower. Finding one merges the trees and
 * pushes excess toward the weak root, splitting where reverse flow runs short; otherwise labels
 * rise and the root is requeued. A label gap moves a bucket's trees to the selected label.
 */
namespace QuavaRex.Pseudoflow;

/// <summary>Outcome of one max-pit run. The initial forest is rebuilt in every call.</summary>
public sealed record PitSolution(long EconomicValue, int[] SelectedBlocks, TimeSpan Elapsed, long RootIterations);

/// <summary>
/// Pseudoflow max-pit engine over the compact precedence graph.
/// </summary>
public static class PseudoflowSolver
{
    public static PitSolution Solve(PrecedenceGraph graph, ReadOnlySpan<long> values,
        CancellationToken cancellationToken = default)
    {
        ArgumentNullException.ThrowIfNull(graph);
        if (values.Length != graph.NodeCount) throw new ArgumentException("One value is required per graph node.", nameof(values));
        cancellationToken.ThrowIfCancellationRequested();
        var stopwatch = System.Diagnostics.Stopwatch.StartNew();
        long positive = 0, negative = 0;
        for (int i = 0; i < values.Length; ++i)
        {
            // The checked sums throw OverflowException before any engine is built when the
            // positive values, or the negated negative values, overflow a long; negating
            // long.MinValue also throws here.
            if (values[i] >= 0) positive = checked(positive + values[i]);
            else negative = checked(negative + -values[i]);
            if ((i & 0x1FFF) == 0) cancellationToken.ThrowIfCancellationRequested();
        }
        // An empty input returns value 0 and no blocks without building an engine.
        if (values.Length == 0) return new PitSolution(0, [], stopwatch.Elapsed, 0);
        var engine = new Engine(graph, values, cancellationToken);
        engine.Run();
        var selected = new List<int>();
        long value = 0;
        for (int i = 0; i < values.Length; ++i)
        {
            // The reported value is recomputed from the chosen blocks' original values, not read
            // from engine excesses.
            if (engine.IsSelected(i)) { selected.Add(i); value = checked(value + values[i]); }
            if ((i & 0x1FFF) == 0) cancellationToken.ThrowIfCancellationRequested();
        }
        cancellationToken.ThrowIfCancellationRequested();
        return new PitSolution(value, selected.ToArray(), stopwatch.Elapsed, engine.Iterations);
    }

    private sealed class Engine
    {
        private readonly Node[] nodes;
        /// <summary>
        /// Slots 0..n-1 hold each block's own source or sink arc; slots from n upward are merger
        /// arcs handed out by NewArc and returned through freeArcs when Split cuts them.
        /// </summary>
        private readonly Arc[] arcs;
        /// <summary>
        /// offsets is the graph's shared array and is only read; targets is a private copy because
        /// FindWeak removes used arcs from rows and Split puts them back.
        /// </summary>
        private readonly int[] offsets, targets;
        private readonly int[] freeArcs;
        /// <summary>
        /// buckets[L] queues strong roots whose label is L.
        /// </summary>
        private readonly List<Queue<int>> buckets;
        /// <summary>
        /// labelCount[L] counts nodes at label L; gap relabeling sets labels to n, so the array
        /// reaches past it.
        /// </summary>
        private readonly int[] labelCount;
        private readonly Stack<int> traversal;
        private readonly CancellationToken token;
        private int nextArc, freeCount, operations;
        public long Iterations { get; private set; }

        public Engine(PrecedenceGraph graph, ReadOnlySpan<long> values, CancellationToken cancellationToken)
        {
            buckets = [new Queue<int>(), new Queue<int>()];
            traversal = new Stack<int>();
            token = cancellationToken;
            int n = values.Length;
            if (checked(n * 2L) > Array.MaxLength) throw new ArgumentException("Too many nodes for indexed forest storage.");
            nodes = new Node[n];
            arcs = new Arc[checked(n * 2)];
            freeArcs = new int[n];
            labelCount = new int[checked(n + 2)];
            offsets = graph.Offsets;
            targets = (int[])graph.Targets.Clone();
            nextArc = n;
            for (int i = 0; i < n; ++i)
            {
                // A positive block starts as a strong root at label 1 with its value as excess;
                // every other block starts at label 0 with nonpositive excess.
                nodes[i] = new Node { Excess = values[i], ToRoot = i, Label = values[i] > 0 ? 1 : 0,
                    FirstChild = -1, NextChild = -1, NextScan = -1, NextArc = 0, OutCount = checked(offsets[i + 1] - offsets[i]) };
                ++labelCount[nodes[i].Label];
                // Tail -1 marks the source side and Head -1 the sink side: value 5 gives a source
                // arc with Flow 5, and value -3 gives a sink arc with Flow 3.
                arcs[i] = values[i] > 0 ? new Arc { Tail = -1, Head = i, Flow = values[i] }
                    : new Arc { Tail = i, Head = -1, Flow = checked(-values[i]) };
                if (values[i] > 0) PushRoot(i);
                Poll();
            }
        }
        /// <summary>
        /// One counter is shared by every engine step, and the token is checked on each 8192nd
        /// call.
        /// </summary>
        private void Poll() { if (++operations == 8192) { operations = 0; token.ThrowIfCancellationRequested(); } }
        /// <summary>
        /// Only gap relabeling in NextRoot sets a label to n, so those nodes form the selection.
        /// </summary>
        public bool IsSelected(int node) => nodes[node].Label == nodes.Length;
        public void Run()
        {
            while (NextRoot(out int root)) { ProcessRoot(root); ++Iterations; Poll(); }
            token.ThrowIfCancellationRequested();
        }
        private void PushRoot(int node) { while (buckets.Count <= nodes[node].Label) buckets.Add(new Queue<int>()); buckets[nodes[node].Label].Enqueue(node); }
        private bool NextRoot(out int root)
        {
            for (int label = buckets.Count - 1; label > 0; --label)
            {
                var bucket = buckets[label];
                if (bucket.Count > 0)
                {
                    // A root at label L is handed out only while some node has label L - 1,
                    // because only such nodes can take a merge from it.
                    if (labelCount[label - 1] > 0) { root = bucket.Dequeue(); return true; }
                    // Otherwise label L - 1 is empty, so each root in this bucket and all of its
                    // tree descendants move to label n and end up selected.
                    while (bucket.Count > 0)
                    {
                        traversal.Push(bucket.Dequeue());
                        while (traversal.TryPop(out int current))
                        {
                            --labelCount[nodes[current].Label];
                            nodes[current].Label = nodes.Length;
                            for (int child = nodes[current].FirstChild; child != -1; child = nodes[child].NextChild)
                            { traversal.Push(child); Poll(); }
                            Poll();
                        }
                    }
                }
                else buckets.RemoveAt(buckets.Count - 1);
                Poll();
            }
            // No strong root remains above label 0, and with bucket 0 also empty the run ends.
            if (buckets[0].Count == 0) { root = -1; return false; }
            // Roots left at label 0 are all raised to label 1 and requeued, and then one of them
            // is returned.
            while (buckets[0].TryDequeue(out int sink)) { IncrementLabel(sink); PushRoot(sink); Poll(); }
            root = buckets[1].Dequeue();
            return true;
        }
        private void IncrementLabel(int node) { --labelCount[nodes[node].Label]; ++nodes[node].Label; ++labelCount[nodes[node].Label]; }
        private int FindWeak(int node)
        {
            int start = offsets[node];
            // Scanning resumes at NextArc. A match is swap-removed by moving the row's last live
            // arc into its slot and shrinking OutCount, so the row stays packed and the moved arc
            // is checked on the next call.
            for (int i = nodes[node].NextArc; i < nodes[node].OutCount; ++i)
            {
                int candidate = targets[start + i];
                Poll();
                if (nodes[candidate].Label == nodes[node].Label - 1)
                {
                    nodes[node].NextArc = i; targets[start + i] = targets[start + --nodes[node].OutCount]; return candidate;
                }
            }
            // With no match the row counts as exhausted until ProcessChildren resets NextArc after
            // a relabel.
            nodes[node].NextArc = nodes[node].OutCount;
            return -1;
        }
        private void AddChild(int parent, int child) { nodes[child].NextChild = nodes[parent].FirstChild; nodes[parent].FirstChild = child; }
        /// <summary>
        /// The sibling walk stops only on finding child, so child must be in parent's list.
        /// </summary>
        private void RemoveChild(int parent, int child)
        {
            if (nodes[parent].FirstChild == child) nodes[parent].FirstChild = nodes[child].NextChild;
            else { int before = nodes[parent].FirstChild; while (nodes[before].NextChild != child) { before = nodes[before].NextChild; Poll(); } nodes[before].NextChild = nodes[child].NextChild; }
            nodes[child].NextChild = -1;
        }
        private int NewArc(int tail, int head)
        {
            // Freed merger-arc slots are reused before fresh slots from index n upward.
            int i = freeCount > 0 ? freeArcs[--freeCount] : nextArc++;
            arcs[i] = new Arc { Tail = tail, Head = head, Flow = 0 };
            return i;
        }
        private int WalkToRoot(int strong, int weak, int newArc)
        {
            int current = strong, parent = weak, oldArc = nodes[current].ToRoot;
            // The path from strong to its root is reversed: each node takes the arc of the node
            // below and is rehung under it. This goes on until the node whose arc touches the
            // source or sink, which is returned with the whole tree now under weak.
            while (arcs[oldArc].Tail != -1 && arcs[oldArc].Head != -1)
            {
                int pending = nodes[current].ToRoot; nodes[current].ToRoot = newArc;
                int grand = arcs[oldArc].Tail == current ? arcs[oldArc].Head : arcs[oldArc].Tail;
                RemoveChild(grand, current); AddChild(parent, current);
                parent = current; current = grand; newArc = pending; oldArc = nodes[current].ToRoot;
                Poll();
            }
            nodes[current].ToRoot = newArc; AddChild(parent, current); return current;
        }
        private void Split(int current, int parent, int arc)
        {
            // The arc is cut when its flow cannot absorb the excess: parent takes the arc's flow
            // and the rest stays at current. The slot is freed, current returns to parent's arc
            // row, and it becomes a strong root on its own arc. Excess 7 over flow 4 leaves 3 at
            // current and adds 4 to parent.
            nodes[current].Excess -= arcs[arc].Flow; nodes[parent].Excess += arcs[arc].Flow; freeArcs[freeCount++] = arc;
            targets[offsets[parent] + nodes[parent].OutCount++] = current; RemoveChild(parent, current); nodes[current].ToRoot = current; PushRoot(current);
        }
        private void PushFlow(int root)
        {
            long bottleneck = 1;
            int current = root;
            while (true)
            {
                int arc = nodes[current].ToRoot;
                int parent = arcs[arc].Tail;
                if (parent == current) parent = arcs[arc].Head;
                // The push stops once a node has no excess left or the tree root is reached, where
                // the arc's other end is -1.
                if (nodes[current].Excess <= 0 || parent == -1) break;
                bottleneck = nodes[parent].Excess;
                // Pushing from an arc's tail is unbounded; pushing from its head can cancel at
                // most the flow the arc already carries.
                if (arcs[arc].Tail == current) { nodes[parent].Excess += nodes[current].Excess; arcs[arc].Flow += nodes[current].Excess; nodes[current].Excess = 0; }
                else if (arcs[arc].Flow >= nodes[current].Excess) { nodes[parent].Excess += nodes[current].Excess; arcs[arc].Flow -= nodes[current].Excess; nodes[current].Excess = 0; }
                else Split(current, parent, arc);
                current = parent; Poll();
            }
            // bottleneck holds the last node's excess before it received flow, so a node that
            // turns positive becomes a new strong root; the starting value 1 means no requeue if
            // nothing was pushed.
            if (nodes[current].Excess > 0 && bottleneck <= 0) PushRoot(current);
        }
        private void Merge(int strong, int weak) { int arc = NewArc(strong, weak); PushFlow(WalkToRoot(strong, weak, arc)); }
        private void ProcessChildren(int node)
        {
            // The scan pointer moves past children on other labels. Stopping at a same-label child
            // lets ProcessRoot descend into it; when none remain, the node's label rises by one
            // and its arc scan restarts.
            while (nodes[node].NextScan != -1) { if (nodes[nodes[node].NextScan].Label == nodes[node].Label) return; nodes[node].NextScan = nodes[nodes[node].NextScan].NextChild; Poll(); }
            IncrementLabel(node); nodes[node].NextArc = 0;
        }
        private void ProcessRoot(int root)
        {
            // The strong tree is walked depth-first with each node's NextScan as its place among
            // its children, and the first node with an arc one label lower triggers a merge that
            // ends the call.
            nodes[root].NextScan = nodes[root].FirstChild;
            int weak = FindWeak(root);
            if (weak != -1) { Merge(root, weak); return; }
            int current = root; ProcessChildren(root);
            while (current != -1)
            {
                while (nodes[current].NextScan != -1)
                {
                    int next = nodes[current].NextScan; nodes[current].NextScan = nodes[next].NextChild; current = next;
                    nodes[current].NextScan = nodes[current].FirstChild;
                    weak = FindWeak(current);
                    if (weak != -1) { Merge(current, weak); return; }
                    ProcessChildren(current); Poll();
                }
                // Once its children are done, a node returns to its parent through its tree arc;
                // at the root that arc ends at -1, which ends the walk.
                int rootArc = nodes[current].ToRoot;
                int parent = arcs[rootArc].Head;
                if (parent == current) parent = arcs[rootArc].Tail;
                current = parent;
                if (current != -1) ProcessChildren(current);
                Poll();
            }
            // With no merge found, the root is queued in the bucket of its raised label.
            PushRoot(root);
        }
        /// <summary>
        /// Tail or Head -1 stands for the source or sink; Flow is the amount carried from Tail to
        /// Head.
        /// </summary>
        private struct Arc { public long Flow; public int Tail, Head; }
        /// <summary>
        /// ToRoot indexes the arc to the parent, or the node's own source or sink arc at a root.
        /// FirstChild and NextChild form child lists ended by -1, and NextArc and OutCount bound
        /// the unscanned live part of the node's targets row.
        /// </summary>
        private struct Node { public long Excess; public int ToRoot, Label, FirstChild, NextChild, NextScan, NextArc, OutCount; }
    }
}
