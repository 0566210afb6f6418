/*
 * Snaps the input blocks onto an integer grid set by the first block, then reworks an initial
 * block selection in three passes. First it prunes selected cells that sit in runs shorter than
 * the minimum along any axis whose minimum exceeds one, re-checking crossing rows after each
 * removal. Then it drops every face-connected body whose tonnage-weighted grade is at or below the
 * cutoff. Next, each unselected input block above cutoff, taken by descending surplus metal, tries
 * every minimum-sized box containing it, optionally filling gaps with zero-grade cells. It keeps
 * the best box that stays above cutoff together with the bodies it touches. Union-find groups in
 * owners carry body totals across the last two passes.
 */
using GarmeRen;

namespace GalvaRo.Blocks;

internal static class EconomicBlockThickness
{
    /// <summary>
    /// Requires at least one input block, because the first one defines the grid origin and the
    /// cell size used by CellOf.
    /// </summary>
    internal static EconomicBlockResult Apply(IReadOnlyList<EconomicBlockInput> input, EconomicBlockResult initial, double cutoff, EconomicBlockMinimums minimum, CancellationToken cancellation)
    {
        var first = input[0].Block;
        int[] minimums = [minimum.X, minimum.Y, minimum.Z];
        var origin = new double[] { first.Center.X, first.Center.Y, first.Center.Z };
        var sizes = new float[] { first.SizeX, first.SizeY, first.SizeZ };
        var available = new Dictionary<Cell, EconomicBlockInput>();
        foreach (var b in input)
        {
            cancellation.ThrowIfCancellationRequested();
            // Two blocks that snap to the same cell are rejected, so each grid cell holds at most
            // one input.
            if (!available.TryAdd(CellOf(b.Block), b)) throw new ArgumentException("DuplicateBlocks");
        }
        var lower = new int[3];
        var upper = new int[3];
        for (var a = 0; a < 3; a++)
        {
            // Widens the bounding box by minimum minus one on each side, so a box that holds an
            // edge cell can reach past the data. Example: cells spanning 0..9 with a minimum of 3
            // give bounds -2..11. The long arithmetic and the one-cell margin from the int limits
            // keep later box origins and Neighbors from overflowing.
            var lowerValue = (long)available.Keys.Min(c => c.At(a)) - minimums[a] + 1;
            var upperValue = (long)available.Keys.Max(c => c.At(a)) + minimums[a] - 1;
            if (lowerValue < int.MinValue + 1 || upperValue > int.MaxValue - 1) throw new ArgumentException("InvalidMinimums");
            lower[a] = (int)lowerValue;
            upper[a] = (int)upperValue;
        }
        // Every initial block is expected to map onto an input cell; otherwise the later
        // available[cell] lookups throw.
        var modelled = initial.Blocks.Select(CellOf).ToHashSet();
        var touched = new Dictionary<Row, SortedSet<int>>();
        var pending = new HashSet<Row>();
        var queue = new Queue<Row>();
        void Touch(Row row)
        {
            if (pending.Add(row)) queue.Enqueue(row);
        }
        // Indexes each selected cell into one row per constrained axis, storing only its
        // coordinate along that axis in a sorted set. Axes whose minimum is 1 are skipped, since a
        // single cell already meets them.
        foreach (var cell in modelled)
            for (var axis = 0; axis < 3; axis++)
            {
                if (minimums[axis] == 1) continue;
                var row = Row.Of(cell, axis);
                if (!touched.TryGetValue(row, out var coordinates)) touched.Add(row, coordinates = []);
                coordinates.Add(cell.At(axis));
                Touch(row);
            }
        // Worklist loop: pending keeps a row from being queued twice at once. Removing a cell
        // re-queues every row through it, including the current row, which simply re-validates
        // when dequeued again.
        while (queue.TryDequeue(out var row))
        {
            cancellation.ThrowIfCancellationRequested();
            pending.Remove(row);
            // The sorted coordinates are copied to an array because removals below modify
            // touched[row] while the runs are scanned.
            var coordinates = touched[row].ToArray();
            for (var start = 0; start < coordinates.Length;)
            {
                var end = start + 1;
                while (end < coordinates.Length && coordinates[end] == coordinates[end - 1] + 1) end++;
                if (end - start >= minimums[row.Axis]) { start = end; continue; }
                for (var index = start; index < end; index++)
                {
                    var cell = row.Cell(coordinates[index]);
                    // A cell already removed through another row is skipped, so its rows are not
                    // updated twice.
                    if (!modelled.Remove(cell)) continue;
                    for (var coordinateAxis = 0; coordinateAxis < 3; coordinateAxis++)
                    {
                        if (minimums[coordinateAxis] == 1) continue;
                        var otherRow = Row.Of(cell, coordinateAxis);
                        // The row entry always exists here, because every selected cell was
                        // registered in all its constrained rows above.
                        touched[otherRow].Remove(cell.At(coordinateAxis));
                        Touch(otherRow);
                    }
                }
                start = end;
            }
        }
        var owners = new Dictionary<Cell, Group>();
        // Builds one group per face-connected body of surviving cells, summing tonnes and metal.
        foreach (var cell in modelled) AddGroup(cell, available[cell]);
        // A body is removed as a whole, since all its cells share one root. The query is
        // materialized with ToArray before the dictionaries are modified.
        foreach (var cell in owners.Where(p => p.Value.Root().Metal / p.Value.Root().Weight <= cutoff).Select(p => p.Key).ToArray())
        {
            modelled.Remove(cell);
            owners.Remove(cell);
        }
        var sterile = input
            .Select((b, i) => (Value: b, Index: i))
            .Where(p => p.Value.Grade <= cutoff)
            .Select(p => p.Index)
            .ToArray();
        // The tree holds only input blocks at or below cutoff and supplies tonnage for filler
        // cells.
        var nearest = new NearestWaste(input, sterile, cancellation);
        var createdCache = new Dictionary<Cell, EconomicBlockInput>();
        var missingReference = false;
        // Above-cutoff blocks are visited by descending (grade - cutoff) * tonnes, with centre
        // coordinates as tie-breakers so the order is deterministic.
        foreach (var b in input.Where(b => b.Grade > cutoff).OrderByDescending(b => (b.Grade - cutoff) * b.Tonnes).ThenBy(b => b.Block.Center.X).ThenBy(b => b.Block.Center.Y).ThenBy(b => b.Block.Center.Z))
        {
            cancellation.ThrowIfCancellationRequested();
            var cell = CellOf(b.Block);
            if (modelled.Contains(cell)) continue;
            Candidate? chosen = null;
            // Each offset (x, y, z) places the box origin so that the current cell sits at that
            // position inside the box. That gives minimums X*Y*Z candidate placements.
            for (var x = 0; x < minimums[0]; x++)
                for (var y = 0; y < minimums[1]; y++)
                    for (var z = 0; z < minimums[2]; z++)
                    {
                        cancellation.ThrowIfCancellationRequested();
                        var originX = (long)cell.X - x;
                        var originY = (long)cell.Y - y;
                        var originZ = (long)cell.Z - z;
                        // Boxes must lie entirely inside the widened bounds.
                        if (originX < lower[0] || originY < lower[1] || originZ < lower[2]
                            || originX + minimums[0] - 1 > upper[0] || originY + minimums[1] - 1 > upper[1] || originZ + minimums[2] - 1 > upper[2])
                            continue;
                        var selected = new Dictionary<Cell, EconomicBlockInput>();
                        var neighbors = new HashSet<Group>();
                        double weight = 0, metal = 0, newWeight = 0, newMetal = 0;
                        var created = 0;
                        var newWaste = 0;
                        var complete = true;
                        // The break only leaves the dz loop; the complete flag stops the outer two
                        // loops.
                        for (var dx = 0; dx < minimums[0] && complete; dx++)
                            for (var dy = 0; dy < minimums[1] && complete; dy++)
                                for (var dz = 0; dz < minimums[2]; dz++)
                                {
                                    cancellation.ThrowIfCancellationRequested();
                                    var source = new Cell((int)(originX + dx), (int)(originY + dy), (int)(originZ + dz));
                                    // A missing cell rejects the whole placement: either it is
                                    // unknown with filler disabled, or filler is enabled but no
                                    // sterile reference exists.
                                    if (!TryFetch(source, out var data)) { complete = false; break; }
                                    selected.Add(source, data);
                                    weight += data.Tonnes;
                                    metal += data.Tonnes * data.Grade;
                                    // Counts cells that would be newly created. Cells created for
                                    // earlier boxes are already in available and no longer count.
                                    if (!available.ContainsKey(source)) created++;
                                    // new totals cover only cells not already selected; selected
                                    // cells enter through their groups on the next lines instead.
                                    if (!modelled.Contains(source)) { newWeight += data.Tonnes; newMetal += data.Tonnes * data.Grade; if (data.Grade <= cutoff) newWaste++; }
                                    // Collects the roots of bodies that contain or face-touch any
                                    // box cell. The hash set counts a body once even when several
                                    // box cells touch it.
                                    foreach (var n in source.Neighbors().Prepend(source)) if (owners.TryGetValue(n, out var group)) neighbors.Add(group.Root());
                                }
                        // The box on its own must average above cutoff, and non-finite sums are
                        // rejected.
                        if (!complete || !double.IsFinite(weight) || !double.IsFinite(metal) || metal / weight <= cutoff) continue;
                        foreach (var group in neighbors) { newWeight += group.Weight; newMetal += group.Metal; }
                        // Checks the grade of the body that would result: new material plus every
                        // touched body.
                        if (!double.IsFinite(newWeight) || !double.IsFinite(newMetal) || newMetal / newWeight <= cutoff) continue;
                        // Imbalance measures how far the box is shifted from centring on the cell,
                        // in doubled units. With minimum 3, offset 1 gives 0 and offsets 0 or 2
                        // give 2.
                        var candidate = new Candidate(selected, weight, metal, created, newWaste, Math.Abs(2L * x - minimums[0] + 1) + Math.Abs(2L * y - minimums[1] + 1) + Math.Abs(2L * z - minimums[2] + 1));
                        // Prefers fewer created cells, then fewer new waste cells, then higher box
                        // grade, then the more centred placement. Later equal candidates never
                        // replace an earlier one.
                        if (chosen is null || candidate.Created < chosen.Created
                            || (candidate.Created == chosen.Created && (candidate.Waste < chosen.Waste
                                || (candidate.Waste == chosen.Waste && (candidate.Metal / candidate.Weight > chosen.Metal / chosen.Weight
                                    || (candidate.Metal / candidate.Weight == chosen.Metal / chosen.Weight && candidate.Imbalance < chosen.Imbalance))))))
                            chosen = candidate;
                    }
                    if (chosen is not null)
                        foreach (var (j, data) in chosen.Cells)
                        {
                            // Box cells, including created filler, become available and selected.
                            // AddGroup merges them into touching bodies so later boxes see the
                            // combined totals.
                            available[j] = data;
                            if (modelled.Add(j)) AddGroup(j, data);
                        }
        }
        var blocks = new List<BlockEntity>(modelled.Count);
        var createdModel = new List<EconomicBlockInput>();
        double volume = 0, tonnes = 0, totalMetal = 0;
        var keptWaste = 0;
        var excludedOre = 0;
        var originalKeys = input.Select(b => CellOf(b.Block)).ToHashSet();
        // Output order: kept input blocks in input order, then cells not in the input sorted by X,
        // Y, Z.
        foreach (var cell in input.Select(b => CellOf(b.Block)).Concat(modelled.Where(c => !originalKeys.Contains(c)).OrderBy(c => c.X).ThenBy(c => c.Y).ThenBy(c => c.Z)))
        {
            cancellation.ThrowIfCancellationRequested();
            if (!modelled.Contains(cell)) continue;
            var data = available[cell];
            var block = data.Block;
            blocks.Add(block);
            volume += block.SizeX * (double)block.SizeY * block.SizeZ;
            tonnes += data.Tonnes;
            totalMetal += data.Tonnes * data.Grade;
            // Cells outside the input can only come from filler creation, so they are reported as
            // created waste.
            if (!originalKeys.Contains(cell)) createdModel.Add(data);
            else if (data.Grade > cutoff) excludedOre++;
            else keptWaste++;
        }
        // The waste count adds kept input waste to created cells. ExcludedOre is InitialOre minus
        // the tally of kept input cells above cutoff.
        return new EconomicBlockResult(
            blocks,
            initial.InitialOre,
            keptWaste + createdModel.Count,
            initial.Cycles,
            volume,
            tonnes,
            tonnes == 0 ? 0 : totalMetal / tonnes)
        {
            CreatedWaste = createdModel,
            ExcludedOre = initial.InitialOre - excludedOre,
            MissingWasteReference = missingReference
        };
        Cell CellOf(BlockEntity b)
        {
            var centre = new[] { b.Center.X, b.Center.Y, b.Center.Z };
            var sizeValues = new[] { b.SizeX, b.SizeY, b.SizeZ };
            var result = new int[3];
            for (var axis = 0; axis < 3; axis++)
            {
                // Example: origin 0 and size 10 with centre 30 give index 3. A centre of 35 rounds
                // to index 4 but lies 5 off the grid point, beyond the tolerance, so it throws.
                var raw = (centre[axis] - origin[axis]) / sizes[axis];
                var rounded = Math.Round(raw);
                // The tolerance is the larger of a small fraction of the cell size and a relative
                // error on large coordinates. Block sizes must also equal the first block's sizes
                // exactly.
                if (sizeValues[axis] != sizes[axis] || !double.IsFinite(raw) || rounded < int.MinValue + 1 || rounded > int.MaxValue - 1
                    || Math.Abs(centre[axis] - (origin[axis] + rounded * sizes[axis])) > Math.Max(sizes[axis] * 1e-7, Math.Abs(centre[axis]) * 2e-15)) throw new ArgumentException("MinimumGridRequired");
                result[axis] = (int)rounded;
            }
            return new Cell(result[0], result[1], result[2]);
        }
        bool TryFetch(Cell cell, out EconomicBlockInput data)
        {
            if (available.TryGetValue(cell, out data!)) return true;
            // With filler disabled, only input cells can fill a box.
            if (!minimum.CreateWaste) return false;
            if (createdCache.TryGetValue(cell, out data!)) return true;
            // Records that filler was needed but no block at or below cutoff exists to supply
            // tonnage.
            if (sterile.Length is 0) { missingReference = true; return false; }
            var centre = new Point3D(origin[0] + cell.X * sizes[0], origin[1] + cell.Y * sizes[1], origin[2] + cell.Z * sizes[2]);
            var nearestData = nearest.Find(centre, cancellation);
            // Filler ids are offset from the first block's ids by the cell index and must fit in
            // int.
            var key1 = (long)first.Idx + cell.X;
            var key2 = (long)first.Idy + cell.Y;
            var key3 = (long)first.Idz + cell.Z;
            if (key1 is < int.MinValue or > int.MaxValue || key2 is < int.MinValue or > int.MaxValue || key3 is < int.MinValue or > int.MaxValue) throw new ArgumentException("InvalidMinimums");
            // The filler block is centred on its grid point, coloured gray, built with zero and
            // the nearest sterile block's tonnes, and cached so repeated fetches return the same
            // instance.
            data = new EconomicBlockInput(new()
            {
                Center = centre,
                SizeX = sizes[0],
                SizeY = sizes[1],
                SizeZ = sizes[2],
                Idx = (int)key1,
                Idy = (int)key2,
                Idz = (int)key3,
                Active = true,
                ColorArgb = System.Drawing.Color.Gray.ToArgb(),
                HasColorValue = true,
                ColorNumericValue = 0
            }, 0, nearestData.Tonnes);
            createdCache.Add(cell, data);
            return true;
        }
        void AddGroup(Cell cell, EconomicBlockInput data)
        {
            // A cell already owned is left alone, so re-adding cannot double-count its tonnage.
            if (owners.ContainsKey(cell)) return;
            var group = new Group { Weight = data.Tonnes, Metal = data.Tonnes * data.Grade };
            foreach (var n in cell.Neighbors())
                if (owners.TryGetValue(n, out var owner))
                {
                    var root = owner.Root();
                    // The new group becomes the root of each touching body. The ReferenceEquals
                    // check skips a body already merged through another neighbour, which would now
                    // resolve to this group.
                    if (!ReferenceEquals(root, group)) { group.Weight += root.Weight; group.Metal += root.Metal; root.Parent = group; }
                }
            owners[cell] = group;
        }
    }

    private readonly record struct Cell(int X, int Y, int Z)
    {
        public int At(int axis) => axis is 0 ? X : axis is 1 ? Y : Z;
        public Cell Set(int axis, int v) => axis is 0 ? this with { X = v } : axis is 1 ? this with { Y = v } : this with { Z = v };
        public IEnumerable<Cell> Neighbors()
        {
            for (var axis = 0; axis < 3; axis++)
            {
                // The bounds checks stop a coordinate from wrapping past the int limits.
                if (At(axis) > int.MinValue) yield return Set(axis, At(axis) - 1);
                if (At(axis) < int.MaxValue) yield return Set(axis, At(axis) + 1);
            }
        }
    }

    private readonly record struct Row(int Axis, int A, int B)
    {
        /// <summary>
        /// A row is named by its axis and the two other coordinates. Example: Of((5,6,7), 0) is
        /// (0,6,7).
        /// </summary>
        public static Row Of(Cell c, int axis) => new(axis, c.At((axis + 1) % 3), c.At((axis + 2) % 3));
        /// <summary>
        /// Rebuilds the cell at position v along the row.
        /// </summary>
        public Cell Cell(int v) => default(Cell).Set(Axis, v).Set((Axis + 1) % 3, A).Set((Axis + 2) % 3, B);
    }

    /// <summary>
    /// Union-find node whose root holds a body's total tonnes and metal; Root compresses the path
    /// so later lookups are short.
    /// </summary>
    private sealed class Group { public Group? Parent; public double Weight, Metal; public Group Root() { var root = this; while (root.Parent is not null) root = root.Parent; for (var c = this; c.Parent is not null;) { var next = c.Parent; c.Parent = root; c = next; } return root; } }
    /// <summary>
    /// One scored box placement; Cells holds the data for every box cell.
    /// </summary>
    private sealed record Candidate(Dictionary<Cell, EconomicBlockInput> Cells, double Weight, double Metal, int Created, int Waste, long Imbalance);

    private sealed class NearestWaste
    {
        /// <summary>
        /// Indices stored in the tree refer to positions in this list.
        /// </summary>
        private readonly IReadOnlyList<EconomicBlockInput> _source;
        private readonly Node? _root;
        /// <summary>
        /// Builds a k-d tree by sorting each index slice on the current axis, taking the median,
        /// and cycling axes X, Y, Z by depth. Ties are ordered by index.
        /// </summary>
        internal NearestWaste(IReadOnlyList<EconomicBlockInput> source, int[] indices, CancellationToken token)
        {
            _source = source;
            _root = Build(0, indices.Length, 0);
            Node? Build(int start, int count, int axis)
            {
                token.ThrowIfCancellationRequested();
                if (count is 0) return null;
                Array.Sort(indices, start, count, Comparer<int>.Create((i, j) =>
                {
                    var c = Coordinate(source[i].Block.Center, axis).CompareTo(Coordinate(source[j].Block.Center, axis));
                    return c is 0 ? i.CompareTo(j) : c;
                }));
                var middle = start + count / 2;
                return new(indices[middle], axis, Build(start, middle - start, (axis + 1) % 3), Build(middle + 1, start + count - middle - 1, (axis + 1) % 3));
            }
        }
        internal EconomicBlockInput Find(Point3D point, CancellationToken token)
        {
            // Find expects a non-empty tree; TryFetch only calls it when sterile blocks exist.
            var best = int.MaxValue;
            var distance = double.PositiveInfinity;
            Search(_root);
            return _source[best];
            void Search(Node? node)
            {
                token.ThrowIfCancellationRequested();
                if (node is null) return;
                var block = _source[node.Index].Block.Center;
                var dx = block.X - point.X;
                var dy = block.Y - point.Y;
                var dz = block.Z - point.Z;
                var candidate = dx * dx + dy * dy + dz * dz;
                // On equal distances the lower input index wins, so results are deterministic.
                if (candidate < distance || (candidate == distance && node.Index < best)) { best = node.Index; distance = candidate; }
                var delta = Coordinate(point, node.Axis) - Coordinate(block, node.Axis);
                Search(delta <= 0 ? node.Left : node.Right);
                // The far side is searched only if the squared distance to the splitting plane
                // does not exceed the best squared distance so far.
                if (delta * delta <= distance) Search(delta <= 0 ? node.Right : node.Left);
            }
        }
        private static double Coordinate(Point3D p, int axis) => axis is 0 ? p.X : axis is 1 ? p.Y : p.Z;
        private sealed record Node(int Index, int Axis, Node? Left, Node? Right);
    }
}
