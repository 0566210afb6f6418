using System.Drawing;

namespace GarmeRen;

/// <summary>
/// Group of surface segments held as a StartIndex/Count range in SurfaceManager.Segments.
/// </summary>
public class SurfaceGroup : IEntityGroup
{
    /// <summary>índice del primer segmento en la lista de segmentos.</summary>
    public int StartIndex { get; set; }

    /// <summary>cantidad de segmentos en este grupo.</summary>
    public int Count { get; set; }

    public bool Active { get; set; } = true;
    public bool Visible { get; set; } = true;
    public string Name { get; set; } = string.Empty;
    public long TagNum { get; set; } = 0;

    /// <summary>
    /// serial identifying the benched surface to which this border belongs;
    /// empty when untagged (default).
    /// </summary>
    public string BenchedSurfaceId { get; set; } = string.Empty;

    public int ColorArgb { get; set; } = Color.Blue.ToArgb();
    public bool Deleted { get; set; } = false;
    public long LineType { get; set; } = 0;
    public long LineWidth { get; set; } = 1;

    public double ZIncrement { get; set; }

    public bool Is2D { get; set; }
    /// <summary>
    /// Cota2D is a float Z level, defaulting to 0.
    /// </summary>
    public float Cota2D { get; set; }

    public bool IsSection { get; set; }
    /// <summary>
    /// AddGroup sets IsSection and RenderFlag to true even though their property defaults are
    /// false.
    /// </summary>
    public bool RenderFlag { get; set; }
}
