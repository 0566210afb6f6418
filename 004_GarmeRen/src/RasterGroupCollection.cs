/*
 * Exposes the raster manager's groups to the tree as IEntityGroup items, building a new list on
 * every read of Groups.
 */
namespace GarmeRen;

public class RasterGroupCollection : IEntityGroupCollection
{
    private readonly RasterImageManager _manager;

    public RasterGroupCollection(RasterImageManager manager)
    {
        _manager = manager;
    }

    public IList<IEntityGroup> Groups => _manager.Groups.Cast<IEntityGroup>().ToList();
}
