/*
 * Exposes SurfaceManager's groups as IEntityGroup items in a new list on each read; the group
 * objects themselves are shared, not copied.
 */
namespace GarmeRen;

// Adapter that exposes SurfaceManager.Groups (List<SurfaceGroup>) as IEntityGroupCollection.
public class SurfaceGroupCollection : IEntityGroupCollection
{
    private readonly SurfaceManager _manager;

    public SurfaceGroupCollection(SurfaceManager manager) => _manager = manager;

    public IList<IEntityGroup> Groups => [.. _manager.Groups.Cast<IEntityGroup>()];
}
