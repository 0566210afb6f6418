using GarmeRen;

namespace RMFreeCore.Data.Blocks;

/// <summary>
/// Modelo geométrico de bloques.
/// </summary>
/// <param name="Number">
/// Número de bloques.
/// </param>
/// <param name="Minimum">
/// Esquina inferior.
/// </param>
/// <param name="Maximum">
/// Esquina superior.
/// </param>
public sealed record BlockMiningGeometry(int Number, Point3D Minimum, Point3D Maximum)
{
}
