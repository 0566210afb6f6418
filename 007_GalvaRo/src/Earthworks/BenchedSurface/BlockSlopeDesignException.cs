using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>Error de diseño por bloque con su posición 3D.</summary>
public sealed class BlockSlopeDesignException(string key, Point3D position)
    : ArgumentException(key)
{
    /// <summary>
    /// 3D point where the block design failed, so the caller can locate it; the exception message
    /// carries only the key.
    /// </summary>
    public Point3D Position { get; } = position;
}
