/*
 * Defines data carriers for previewing a sondeo import row by row, and for a saved grid batch that
 * pairs saved holes with internal snapshot strings.
 */
using System.Data.Common;

namespace RMFreeCore.Data.Factory;

public sealed record SondeoImportPreviewRow(
    string Kind,
    string Hole,
    string Key,
    string Action,
    string Existing,
    string Incoming,
    string Detail = "");

public sealed record SondeoDatabaseImportPreview(
    List<SondeoImportPreviewRow> Rows,
    string Fingerprint);

public sealed record PlannedGridSondeo(PlannedSondeo Hole, int Category, bool GradeControl);
public sealed record SavedGridSondeo(int Id, PlannedGridSondeo Data);

public sealed class SavedSondeoGridBatch
{
    public IReadOnlyList<SavedGridSondeo> Holes { get; }
    internal IReadOnlyList<string> Snapshots { get; }

    internal SavedSondeoGridBatch(List<SavedGridSondeo> holes, List<string> snapshots)
    {
        // AsReadOnly wraps the caller's lists rather than copying them, so later changes to those
        // lists show through Holes and Snapshots.
        Holes = holes.AsReadOnly();
        Snapshots = snapshots.AsReadOnly();
    }
}
