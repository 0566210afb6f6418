namespace RecMinPro;

/// <summary>
/// The travel pass Frm_blk_select runs over the deposit's blks directory (null when the deposit has none)
/// before a SQL update or delete on a block table. No file of the program says what the pass changes in that
/// directory, so it changes nothing: the SQL write that follows it works on the table as it stands.
/// </summary>
sealed class BlockTravel
{
    public void Run(string? directory) { }
}
