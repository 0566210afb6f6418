namespace GarmeRen;

/// <summary>Provides the loader-facing collection view over drillhole groups.</summary>
public class SondeoGroupCollection : IEntityGroupCollection
{
    private readonly SondeoManager _manager;

    /// <summary>Initializes a new instance of the SondeoGroupCollection class.</summary>
    public SondeoGroupCollection(SondeoManager manager) => _manager = manager;

    /// <inheritdoc />
    public IList<IEntityGroup> Groups => _manager.Groups.Cast<IEntityGroup>().ToList();
}
