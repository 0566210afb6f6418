namespace GarmeRen;

using System.Drawing;

/// <summary>
/// Manager for all organized block groups and individual block coordinates.
/// </summary>
public class BlockManager
{
    /// <summary>The list of block metadata groups.</summary>
    public List<BlockGroup> Groups { get; set; }
    /// <summary>The master block array.</summary>
    public List<BlockEntity> Blocks { get; set; }

    /// <summary>Default native color applied to new blocks as an encoded ARGB value.</summary>
    public int DefaultColor { get; set; } = Color.SandyBrown.ToArgb();
    
    /// <summary>Default block Width.</summary>
    public float DefaultSizeX { get; set; } = 1.0f;
    /// <summary>Default block Height.</summary>
    public float DefaultSizeY { get; set; } = 1.0f;
    /// <summary>Default block Depth.</summary>
    public float DefaultSizeZ { get; set; } = 1.0f;

    /// <summary>
    /// Gets the total number of managed block groups within the manager.
    /// </summary>
    public int GroupCount => Groups.Count;

    /// <summary>
    /// Gets the total number of individual blocks stored inside the master block map.
    /// </summary>
    public int BlockCount => Blocks.Count;

    /// <summary>
    /// Initializes a new instance of the BlockManager class.
    /// </summary>
    public BlockManager()
    {
        Groups = [];
        Blocks = [];
    }

    /// <summary>
    /// Pre-allocates capacity to accommodate additional memory requirements.
    /// </summary>
    /// <param name="dimension">The linear amount of additional items to plan for.</param>
    public void EnsureBlockCapacity(int dimension)
    {
        // The 200-item margin keeps small successive requests from each forcing a reallocation.
        int numUtilized = Blocks.Count;
        int currentCapacity = Blocks.Capacity;

        // Return early only when spare room already exceeds the request plus the margin.
        if (currentCapacity - numUtilized > dimension + 200)
        {
            return;
        }

        // Example: 1000 used, capacity 1100, dimension 50 gives a requirement of 1250, so capacity
        // grows to 1250.
        int totalRequirement = numUtilized + dimension + 200;
        // Math.Max keeps capacity from ever shrinking below its current value.
        Blocks.Capacity = Math.Max(currentCapacity, totalRequirement);
    }

    /// <summary>
    /// Adds a new empty block group definition to the manager.
    /// </summary>
    /// <param name="nombre">The alphanumeric name of the group.</param>
    /// <param name="origen">The declared starting geometric reference origin.</param>
    /// <param name="blkTipo">The block primitive mesh type identifier (default 1: Cube).</param>
    /// <returns>The newly allocated zero-based index of the group.</returns>
    public int AddGroup(string nombre, Point3D origen = default, int blkTipo = 1)
    {
        // StartIndex points at the current end of the master array; AddBlockToGroup resets it when
        // the first block arrives.
        var grupo = new BlockGroup
        {
            Name = nombre,
            OriginX = (float)origen.X,
            OriginY = (float)origen.Y,
            OriginZ = (float)origen.Z,
            BlockType = blkTipo,
            ColorArgb = DefaultColor,
            StartIndex = this.BlockCount,
            Count = 0
        };
        
        Groups.Add(grupo);
        // The returned index stays valid only while no group before it is removed from Groups.
        return Groups.Count - 1;
    }

    /// <summary>
    /// Appends a pre-formed block coordinate record directly into a parent group and the master array.
    /// </summary>
    /// <param name="groupIndex">The zero-based index of the target parent group.</param>
    /// <param name="block">The data structure containing block geometry and properties.</param>
    /// <returns>The coordinate index assigned inside the master array.</returns>
    public int AddBlockToGroup(int groupIndex, BlockEntity block)
    {
        // The block is stamped with its group so GetBlocksOfGroup can filter out blocks from other
        // groups that fall within the same index range.
        block.GroupIndex = groupIndex;
        int blockIndex = Blocks.Count;
        // Blocks are always appended to the end, so a group's range is contiguous only if its
        // blocks are added without other groups' blocks in between.
        Blocks.Add(block);

        var grupo = Groups[groupIndex];
        if (grupo.Count == 0)
        {
            // The first block fixes the start of the group's range; later blocks only extend
            // Count.
            grupo.StartIndex = blockIndex;
        }
        grupo.Count++;

        return blockIndex;
    }

    /// <summary>
    /// Retrieves an iterable sequence of blocks that belong to a specific group.
    /// </summary>
    /// <param name="groupIndex">The zero-based index of the desired source block group.</param>
    public IEnumerable<BlockEntity> GetBlocksOfGroup(int groupIndex)
    {
        // Out-of-range indices yield an empty sequence rather than throwing.
        if (groupIndex < 0 || groupIndex >= Groups.Count) yield break;

        var grupo = Groups[groupIndex];
        if (grupo == null || grupo.Count <= 0) yield break;

        int startIndex = grupo.StartIndex;
        // The end is clamped to the array length, so a Count that overruns the array is truncated
        // rather than throwing.
        int lastIndexExclusive = Math.Min(Blocks.Count, startIndex + grupo.Count);

        if (startIndex < 0 || startIndex >= Blocks.Count) yield break;

        for (int i = startIndex; i < lastIndexExclusive; i++)
        {
            var block = Blocks[i];
            // Blocks within the range that belong to another group are skipped, so fewer than
            // Count blocks may be returned.
            if (block.GroupIndex == groupIndex)
            {
                yield return block;
            }
        }
    }
}
