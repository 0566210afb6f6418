namespace RMFreeCore.Geometry.Triangulation;

/// <summary>
/// A regular elevation grid: Width x Height cells in row-major order, with the GDAL-style origin and
/// pixel sizes (PixelSizeY negative for north-up grids). NaN marks a cell without a value.
/// </summary>
public class RegularGridResult
{
    public int Width { get; set; }
    public int Height { get; set; }
    public double OriginX { get; set; }
    public double OriginY { get; set; }
    public double PixelSizeX { get; set; }
    public double PixelSizeY { get; set; }
    public float[] Values { get; set; } = [];
}
