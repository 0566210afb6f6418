/*
 * Result of ProjectVertical: the draped segments and the total length left without a face.
 */
using GarmeRen;

namespace GalvaRo.Lines;

public sealed record LineProjectionResult(
    IReadOnlyList<LineSegment> Segments,
    double UncoveredLength);
