/*
 * Immutable record describing a table set, whether it is ready, and any problem text.
 */
namespace RMFreeCore.Data.Factory;

public sealed record SondeoTableSet(
    SondeoTableSetKind Kind,
    string Name,
    string DataTable,
    string CatalogTable,
    bool Ready,
    string Problem = "")
{
    /// <summary>
    /// The text form is only Name; the other fields are left out.
    /// </summary>
    public override string ToString() => Name;
}
