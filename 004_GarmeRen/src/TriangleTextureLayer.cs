namespace GarmeRen;

/// <summary>A raster draped over a triangle group; layers are drawn by Order.</summary>
public class TriangleTextureLayer
{
    public int Id { get; set; }
    public string RasterPath { get; set; } = string.Empty;
    public bool Visible { get; set; } = true;
    public double Opacity { get; set; } = 1;
    public int Order { get; set; }
    public TextureBlackTransparency BlackTransparency { get; set; }
    /// <summary>Largest channel value (0 to 64) that still counts as black.</summary>
    public int BlackTolerance { get; set; }

    public TriangleTextureLayer Clone() => (TriangleTextureLayer)MemberwiseClone();
}
