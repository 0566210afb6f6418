using RMFreeCore.Models;

namespace RMFreeForms;

public sealed class BlockSelectionOptions
{
    public RecMinDepositReference? LastDeposit { get; set; }
    public List<DepositBlockSelection> Tables { get; set; } = [];
    public List<BlockModelFieldSelection> ModelFields { get; set; } = [];
}
