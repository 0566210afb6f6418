/*
 * Export progress: triangles written so far and triangles to write in total.
 */
namespace GarmeRen
{
    public readonly record struct T3ExportProgress(long Written, long Total);
}
