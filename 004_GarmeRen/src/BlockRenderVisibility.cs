/*
 * Works out which faces of a block group's boxes stay visible once faces shared by touching
 * neighbours are removed. TryBuild rejects groups it cannot handle, places each displayed block on
 * one AxisGrid per axis, and uses their contact sets to clear the shared faces of touching pairs
 * with equal Active state, keeping one byte of BlockFaces flags per block. These masks and totals
 * stay fixed after construction. A second mask set with faces between exterior neighbours restored
 * is built lazily, and per-axis projections are computed once under a lock.
 */
using System.Numerics;

namespace GarmeRen;
public sealed class BlockRenderVisibility
{
    private readonly IReadOnlyList<BlockEntity> _blocks;
    private readonly int _start;
    /// <summary>
    /// Face flags indexed by block index minus _start; zero for skipped or fully hidden blocks.
    /// </summary>
    private readonly byte[] _faces;
    /// <summary>
    /// Built at most once, thread-safe, on the first separated FacesAt call or SeparatedFaceCount
    /// read.
    /// </summary>
    private readonly Lazy<(byte[] Faces, long Count)> _separated;
    /// <summary>
    /// Absolute block-list indices, in ascending order, of blocks with at least one face left.
    /// </summary>
    public int[] ExteriorBlockIndices { get; }
    public int VisibleBlockCount { get; }
    public long FaceCount { get; }
    public bool HasInactiveBlocks { get; private set; }
    private readonly int[][] _projections = new int[6][];
    private readonly object _projectionLock = new();
    private BlockRenderVisibility(
        IReadOnlyList<BlockEntity> blocks,
        int start,
        byte[] faces,
        int[] exterior,
        int count,
        long faceCount)
    {
        _blocks = blocks; _start = start; _faces = faces; ExteriorBlockIndices = exterior; VisibleBlockCount = count; FaceCount = faceCount;
        _separated = new Lazy<(byte[], long)>(BuildSeparatedFaces, System.Threading.LazyThreadSafetyMode.ExecutionAndPublication);
    }
    /// <summary>
    /// blockIndex is absolute; one outside the group's range throws from the array access.
    /// </summary>
    public BlockFaces FacesAt(int blockIndex, bool separated = false) =>
        (BlockFaces)(separated ? _separated.Value.Faces : _faces)[blockIndex - _start];
    public long SeparatedFaceCount => _separated.Value.Count;

    /// <summary>
    /// Restores, for exterior blocks only, each face whose grid neighbour is also exterior, even if
    /// contact or Active state hid it; faces against interior neighbours stay hidden. Example:
    /// exterior blocks at (3,0,0) and (4,0,0) get PositiveX and NegativeX back.
    /// </summary>
    private (byte[] Faces, long Count) BuildSeparatedFaces()
    {
        var coordinates = new HashSet<(int X, int Y, int Z)>(ExteriorBlockIndices.Length);
        foreach (int i in ExteriorBlockIndices)
        {
            var b = _blocks[i];
            coordinates.Add((b.Idx, b.Idy, b.Idz));
        }

        var faces = new byte[_faces.Length];
        long count = 0;
        foreach (int i in ExteriorBlockIndices)
        {
            var b = _blocks[i];
            byte value = _faces[i - _start];
            // The MinValue and MaxValue guards keep the ±1 neighbour keys from overflowing.
            if (b.Idx > int.MinValue && coordinates.Contains((b.Idx - 1, b.Idy, b.Idz))) value |= (byte)BlockFaces.NegativeX;
            if (b.Idx < int.MaxValue && coordinates.Contains((b.Idx + 1, b.Idy, b.Idz))) value |= (byte)BlockFaces.PositiveX;
            if (b.Idy > int.MinValue && coordinates.Contains((b.Idx, b.Idy - 1, b.Idz))) value |= (byte)BlockFaces.NegativeY;
            if (b.Idy < int.MaxValue && coordinates.Contains((b.Idx, b.Idy + 1, b.Idz))) value |= (byte)BlockFaces.PositiveY;
            if (b.Idz > int.MinValue && coordinates.Contains((b.Idx, b.Idy, b.Idz - 1))) value |= (byte)BlockFaces.NegativeZ;
            if (b.Idz < int.MaxValue && coordinates.Contains((b.Idx, b.Idy, b.Idz + 1))) value |= (byte)BlockFaces.PositiveZ;
            faces[i - _start] = value;
            count += BitOperations.PopCount(value);
        }
        return (faces, count);
    }

    /// <summary>
    /// Returns null for a bad group index, any oriented block, a bad start or count, a translucent
    /// or non-finite or non-positive-sized displayed block, shared grid coordinates, or grid
    /// extents that disagree or overlap.
    /// </summary>
    public static BlockRenderVisibility? TryBuild(BlockManager manager, int groupIndex)
    {
        if ((uint)groupIndex >= (uint)manager.Groups.Count) return null;
        var group = manager.Groups[groupIndex];
        if (manager.GetBlocksOfGroup(groupIndex).Any(BlockSolid.IsOriented)) return null;
        int start = group.StartIndex;
        if (start < 0 || start > manager.Blocks.Count || group.Count < 0) return null;
        int count = (int)Math.Min((long)group.Count, manager.Blocks.Count - start);
        var faces = new byte[count];
        var lookup = new Dictionary<(int, int, int), int>(count);
        var x = new AxisGrid(); var y = new AxisGrid(); var z = new AxisGrid();
        for (int offset = 0; offset < count; offset++)
        {
            var block = manager.Blocks[start + offset];
            // Skipped blocks keep a zero mask, so they neither hide faces nor count as exterior.
            if (block.GroupIndex != groupIndex || !group.IsBlockDisplayed(block)) continue;
            // ColorArgb >>> 24 is the alpha byte; any value below 255 rejects the whole group.
            if (block.ColorArgb >>> 24 != 255 || !float.IsFinite(block.SizeX) || !float.IsFinite(block.SizeY) || !float.IsFinite(block.SizeZ) ||
                block.SizeX <= 0 || block.SizeY <= 0 || block.SizeZ <= 0 ||
                !double.IsFinite(block.Center.X) || !double.IsFinite(block.Center.Y) || !double.IsFinite(block.Center.Z))
                return null;
            // Every block at one grid index must share that index's extent within tolerance.
            if (!x.Add(block.Idx, block.Center.X, block.SizeX) ||
                !y.Add(block.Idy, block.Center.Y, block.SizeY) ||
                !z.Add(block.Idz, block.Center.Z, block.SizeZ) ||
                !lookup.TryAdd((block.Idx, block.Idy, block.Idz), offset)) return null;
            faces[offset] = (byte)BlockFaces.All;
        }
        if (!x.BuildContacts() || !y.BuildContacts() || !z.BuildContacts()) return null;
        // Each pair is handled once, from its lower block toward +1, clearing the facing bit on
        // both. Example: (2,5,1) and (3,5,1) with an x contact at 2 and equal Active lose
        // PositiveX and NegativeX; unequal Active keeps both faces.
        foreach (var pair in lookup)
        {
            var (i, j, k) = pair.Key; int offset = pair.Value;
            if (i < int.MaxValue && x.Contacts.Contains(i) && lookup.TryGetValue((i + 1, j, k), out int other) &&
                manager.Blocks[start + offset].Active == manager.Blocks[start + other].Active)
            { faces[offset] &= (byte)~BlockFaces.PositiveX; faces[other] &= (byte)~BlockFaces.NegativeX; }
            if (j < int.MaxValue && y.Contacts.Contains(j) && lookup.TryGetValue((i, j + 1, k), out other) &&
                manager.Blocks[start + offset].Active == manager.Blocks[start + other].Active)
            { faces[offset] &= (byte)~BlockFaces.PositiveY; faces[other] &= (byte)~BlockFaces.NegativeY; }
            if (k < int.MaxValue && z.Contacts.Contains(k) && lookup.TryGetValue((i, j, k + 1), out other) &&
                manager.Blocks[start + offset].Active == manager.Blocks[start + other].Active)
            { faces[offset] &= (byte)~BlockFaces.PositiveZ; faces[other] &= (byte)~BlockFaces.NegativeZ; }
        }
        var exterior = new List<int>(); long faceCount = 0;
        // Exterior means at least one face bit remains; faceCount adds the set bits.
        for (int offset = 0; offset < faces.Length; offset++) if (faces[offset] != 0)
        { exterior.Add(start + offset); faceCount += BitOperations.PopCount(faces[offset]); }
        return new BlockRenderVisibility(manager.Blocks, start, faces, exterior.ToArray(), lookup.Count, faceCount)
        {
            HasInactiveBlocks = lookup.Values.Any(offset => !manager.Blocks[start + offset].Active)
        };
    }

    /// <summary>
    /// For each column of exterior blocks sharing the other two coordinates, gives the absolute
    /// index of the lowest-depth block, or the highest when fromPositive is true. Both arrays are
    /// built together in matching order, and the same cached array is returned on every call.
    /// </summary>
    public int[] GetProjection(BlockSliceAxis axis, bool fromPositive)
    {
        int index = (int)axis * 2;
        if ((uint)index >= 6) throw new ArgumentOutOfRangeException(nameof(axis));
        lock (_projectionLock)
        {
            if (_projections[index] is null)
            {
                var best = new Dictionary<(int, int), (int LowIndex, int HighIndex)>();
                foreach (int i in ExteriorBlockIndices)
                {
                    var block = _blocks[i];
                    var key = axis switch
                    {
                        BlockSliceAxis.X => (block.Idy, block.Idz),
                        BlockSliceAxis.Y => (block.Idx, block.Idz),
                        _ => (block.Idx, block.Idy)
                    };
                    if (!best.TryGetValue(key, out var range))
                    {
                        best.Add(key, (i, i));
                        continue;
                    }
                    int Depth(int blockIndex) => axis switch
                    {
                        BlockSliceAxis.X => _blocks[blockIndex].Idx,
                        BlockSliceAxis.Y => _blocks[blockIndex].Idy,
                        _ => _blocks[blockIndex].Idz
                    };
                    int depth = Depth(i);
                    // Strict comparisons keep the first block met on equal depth. Example, axis X:
                    // blocks at Idx 2 and 5 in column (0,0) give low the Idx 2 block and high the
                    // Idx 5 block.
                    if (depth < Depth(range.LowIndex)) range.LowIndex = i;
                    if (depth > Depth(range.HighIndex)) range.HighIndex = i;
                    best[key] = range;
                }
                var low = new int[best.Count]; var high = new int[best.Count]; int outputIndex = 0;
                foreach (var value in best.Values) { low[outputIndex] = value.LowIndex; high[outputIndex++] = value.HighIndex; }
                _projections[index] = low; _projections[index + 1] = high;
            }
            return _projections[index + (fromPositive ? 1 : 0)];
        }
    }
    /// <summary>
    /// Keeps one extent per integer index along an axis and finds which consecutive indices touch.
    /// </summary>
    private sealed class AxisGrid
    {
        private readonly Dictionary<int, Cell> cells = new();
        public HashSet<int> Contacts { get; } = new();
        /// <summary>
        /// Takes the larger of a millionth of the smaller size and a rounding-scale share of the
        /// larger centre; sizes 10 and 10 at centres near 1000 give 1e-5.
        /// </summary>
        private static double Tolerance(Cell a, Cell b) => Math.Max(Math.Min(a.Size, b.Size) * 1e-6, Math.Max(Math.Abs(a.Center), Math.Abs(b.Center)) * 2e-15);
        public bool Add(int index, double center, double size)
        {
            var candidate = new Cell(center, size);
            if (candidate.Min >= candidate.Max) return false;
            if (!cells.TryGetValue(index, out var existing)) { cells.Add(index, candidate); return true; }
            double tolerance = Tolerance(existing, candidate);
            return Math.Abs(existing.Min - candidate.Min) <= tolerance && Math.Abs(existing.Max - candidate.Max) <= tolerance;
        }

        public bool BuildContacts()
        {
            var ordered = cells.OrderBy(pair => pair.Key).ToArray();
            for (int n = 1; n < ordered.Length; n++)
            {
                var (lowIndex, low) = ordered[n - 1];
                var (highIndex, high) = ordered[n];
                double tolerance = Tolerance(low, high);
                double gap = high.Min - low.Max;
                // Example: index 3 at [0,10] and 4 at [10,20] give gap 0 and a contact at 3; 4 at
                // [9,19] gives gap -1 and fails; 5 at [10,20] is not marked, as the indices differ
                // by 2.
                if (gap < -tolerance) return false;
                if ((long)highIndex - lowIndex == 1 && Math.Abs(gap) <= tolerance) Contacts.Add(lowIndex);
            }
            return true;
        }

        private readonly record struct Cell(double Center, double Size)
        {
            public double Min => Center - Size / 2;
            public double Max => Center + Size / 2;
        }
    }

}
