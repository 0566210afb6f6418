/*
 * Option flags and a numeric tolerance for a geometry cleanup pass.
 */
namespace GalvaRo.Cleanup;

public sealed record CleanupOptions(
    double Tolerance = 0,
    bool CloseNearbyEnds = true,
    bool CloseMeshHoles = false,
    bool MergePointConflicts = false);
