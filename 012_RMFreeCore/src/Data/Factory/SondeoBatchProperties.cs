/*
 * Immutable record of optional batch settings; every parameter defaults to null unless supplied.
 */
namespace RMFreeCore.Data.Factory
{
    /// <summary>
    /// As a record, two instances with identical values compare equal.
    /// </summary>
    public sealed record SondeoBatchProperties(
        int? Category = null,
        bool? Planned = null,
        bool? GradeControl = null,
        int? Sector = null,
        int? Group = null,
        int? Zone = null);
}
