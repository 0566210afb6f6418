namespace GarmeRen;

/// <summary>
/// Group of rasters addressed by a StartIndex/Count range into RasterImageManager.Images.
/// </summary>
public class RasterImageGroup : IEntityGroup
{
    public int StartIndex { get; set; }
    public int Count { get; set; }

    /// <summary>Indica si el ráster está activo en el panel.</summary>
    public bool Active { get; set; } = true;
    /// <summary>Indica si el ráster está visible en la vista.</summary>
    public bool Visible { get; set; } = true;

    public string Name { get; set; } = string.Empty;
    /// <summary>Opacidad 0.0 (Invisible) - 1.0 (Opaco)</summary>
    public double Opacity { get; set; } = 1.0;
    /// <summary>
    /// Deleted marks the group without removing it, so group indices held by images stay valid.
    /// </summary>
    public bool Deleted { get; set; } = false;
    public int ColorArgb { get; set; }
    public bool DrawOnTop { get; set; }
}
