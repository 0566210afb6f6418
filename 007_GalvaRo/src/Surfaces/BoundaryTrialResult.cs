using GarmeRen;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace GalvaRo.Surfaces;

/// <summary>
/// Result of a single boundary-path trial.
/// </summary>
public sealed record BoundaryTrialResult(
    List<Point3D[]> Paths,
    IReadOnlyList<SurfaceSegment> UncoveredSegments,
    int UncoveredCount,
    IReadOnlyList<string> Warnings)
{
    /// <summary><c>true</c> when no problems were reported.</summary>
    public bool IsComplete => Warnings.Count == 0;

    /// <summary>Number of returned paths that are <em>not</em> closed loops (first and last vertices differ).</summary>
    public int OpenCount => Paths.Count(p => p.Length > 1 && !p[0].Equals(p[^1]));
}
