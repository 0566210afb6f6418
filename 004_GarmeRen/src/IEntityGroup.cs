namespace GarmeRen;

/// <summary>What the nine kinds of entity group share; the project lists and edits groups through it.</summary>
public interface IEntityGroup
{
    bool Active { get; set; }
    bool Visible { get; set; }
    string Name { get; set; }
    bool Deleted { get; set; }
    int ColorArgb { get; set; }
}

/// <summary>The groups of one kind of entity, as the project registers them per TipoEntidad.</summary>
public interface IEntityGroupCollection
{
    IList<IEntityGroup> Groups { get; }
}
