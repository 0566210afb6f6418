namespace GalvaRo.Blocks;

/// <summary>Memory budget of the lithology and implicit models, and the block count it holds.</summary>
public static class LithologyModelMemory
{
    /// <summary>Estimated bytes of one generated block with its values and list slot.</summary>
    public const long BytesPerBlock = 512;

    /// <summary>A quarter of the physical memory, at most 4 GiB (1 GiB in a 32-bit process).</summary>
    public static long BudgetBytes()
    {
        long cap = Environment.Is64BitProcess ? 4L << 30 : 1L << 30;
        try
        {
            long physical = (long)new Microsoft.VisualBasic.Devices.ComputerInfo().TotalPhysicalMemory;
            return physical > 0 ? Math.Min(cap, physical / 4) : cap;
        }
        catch (Exception ex) when (ex is not OutOfMemoryException) { return cap; }
    }

    /// <summary>Blocks that fit in the budget, at most int.MaxValue (a list limit).</summary>
    public static long BlockCapacity(long budgetBytes) => Math.Min(int.MaxValue, Math.Max(0, budgetBytes / BytesPerBlock));
}
