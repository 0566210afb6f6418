namespace GarmeRen;

using System.Collections.Generic;
using System.Linq;

/// <summary>
/// Provides an enumerable collection of managed block groups contained in the manager,
/// conforming to the cross-renderer abstraction contract.
/// </summary>
public class BlockGroupCollection : IEntityGroupCollection
{
    /// <summary>
    /// The manager is held by reference, so every read of Groups reflects the manager's current
    /// list.
    /// </summary>
    private readonly BlockManager _manager;

    /// <summary>
    /// Retrieves the list of block groups as abstract entity groups.
    /// </summary>
    public IList<IEntityGroup> Groups => _manager.Groups.Cast<IEntityGroup>().ToList();

    /// <summary>
    /// Initializes a new instance of the BlockGroupCollection wrapper class.
    /// </summary>
    /// <param name="manager">The block manager map handler backing this collection.</param>
    public BlockGroupCollection(BlockManager manager)
    {
        // A null manager is accepted here and only fails when Groups is first read.
        _manager = manager;
    }
}
