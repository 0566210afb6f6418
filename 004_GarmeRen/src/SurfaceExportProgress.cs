/*
 * Export progress: segments written so far and segments to write in total.
 */
namespace GarmeRen
{
    public readonly record struct SurfaceExportProgress(long Written, long Total);
}
