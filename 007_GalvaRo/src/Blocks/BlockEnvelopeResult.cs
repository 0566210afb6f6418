/*
 * Mesh output: shared vertices, indexed colored triangles, and counts of unique blocks, skipped
 * duplicates and visible face patches.
 */
using GarmeRen;
using System.Collections.Generic;

namespace GalvaRo.Blocks;

public readonly record struct BlockEnvelopeTriangle(int A, int B, int C, int ColorArgb);

public sealed record BlockEnvelopeResult(
    List<Point3D> Vertices,
    List<BlockEnvelopeTriangle> Triangles,
    int Blocks,
    int DuplicateBlocks,
    int Patches)
{
    public int SmoothingLevel { get; init; }
}
