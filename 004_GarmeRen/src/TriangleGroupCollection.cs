/*
 * Exposes TriangleManager's groups as IEntityGroup items in a new list on each read; the group
 * objects themselves are shared, not copied.
 */
namespace GarmeRen;

// Adapter that exposes TriangleManager.Groups (List<TriangleGroup>) as IEntityGroupCollection.
public class TriangleGroupCollection : IEntityGroupCollection
{
    private readonly TriangleManager _manager;

    public TriangleGroupCollection(TriangleManager manager) => _manager = manager;

    public IList<IEntityGroup> Groups => [.. _manager.Groups.Cast<IEntityGroup>()];
}
