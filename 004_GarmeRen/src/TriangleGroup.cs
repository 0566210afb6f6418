using System.Drawing;

namespace GarmeRen;

/// <summary>
/// Group of triangles held as a StartIndex/Count range, with display settings and a cached
/// automatic back-face decision.
/// </summary>
public class TriangleGroup : IEntityGroup
{
    /// <summary>
    /// Groups with more triangles than this skip the closed-volume test and show back faces.
    /// </summary>
    public const int AutomaticBackFaceTriangleLimit = 200_000;

    public bool Active { get; set; } = true;
    public bool Visible { get; set; } = true;
    public string Name { get; set; } = string.Empty;

    /// <summary>
    /// serial identifying the benched surface to which this triangle set belongs;
    /// empty when untagged (default).
    /// </summary>
    public string BenchedSurfaceId { get; set; } = string.Empty;

    public int ColorArgb { get; set; } = Color.Green.ToArgb();

    public int StartIndex { get; set; }
    public int Count { get; set; }
    public bool Deleted { get; set; } = false;
    public bool Suavizado { get; set; } = true;
    public TriangleSmoothingMode SmoothingMode { get; set; } = TriangleSmoothingMode.Vertex;
    public double SmoothingAngleDeg { get; set; } = 22;
    public bool FillEnabled { get; set; } = true;
    public bool EdgeSameAsFill { get; set; } = true;
    public float EdgeWidth { get; set; } = 1;
    public int EdgeColorArgb { get; set; } = Color.Black.ToArgb();
    public int MeshType { get; set; } = 1; // 0: pasteles (Flat) | 1: jeringas (Smooth)
    public NaturalTextureDefinition NaturalTexture { get; set; }

    public EllipsoidDefinition Ellipsoid { get; set; }

    private long _backFaceMeshVersion = -1;
    private int _backFaceStart = -1;
    private int _backFaceCount = -1;
    private bool _defaultShowBackFaces = true;

    // null = automatic (hidden when the triangles form a closed volume); true/false = user override.
    private bool? _showBackFaces;

    internal TriangleManager Owner { get; set; }

    public bool ShowBackFaces
    {
        get
        {
            if (_showBackFaces.HasValue) return _showBackFaces.Value;
            // Without an owner, closure cannot be tested, so back faces are shown.
            if (Owner == null) return true;
            if (Count > AutomaticBackFaceTriangleLimit) return true;
            // The cached result is recomputed only when the mesh version or the range has changed
            // since the last test.
            if (_backFaceMeshVersion != MeshVersion || _backFaceStart != StartIndex || _backFaceCount != Count)
            {
                _defaultShowBackFaces = !Owner.IsClosedVolume(this);
                _backFaceStart = StartIndex;
                _backFaceCount = Count;
                _backFaceMeshVersion = MeshVersion;
            }
            return _defaultShowBackFaces;
        }
        // Setting the property stores a permanent override; the automatic mode cannot be restored
        // through this setter.
        set => _showBackFaces = value;
    }
    public double TextureOpacity { get; set; } = 1;
    public bool UsesTexture { get; set; }
    public int LayerGroupIndex { get; set; } = 0;
    public bool IsSection { get; set; } = false;
    public string? TextureRasterPath { get; set; }
    public List<TriangleTextureLayer> TextureLayers { get; set; } = new();
    public void EnsureTextureLayers()
    {
        TextureLayers ??= new();
        // Turns the single TextureRasterPath into the first layer only when no layers exist yet,
        // clamping its opacity to 0 to 1.
        if (TextureLayers.Count == 0 && !string.IsNullOrWhiteSpace(TextureRasterPath))
            TextureLayers.Add(new TriangleTextureLayer
            { RasterPath = TextureRasterPath, Visible = true, Opacity = Math.Clamp(TextureOpacity, 0, 1), Order = 0 });
    }
    public double Opacity { get; set; } = 1;

    // Bounding box XY que cubre todos los triángulos del grupo. Permite que las
    // búsquedas por puntero acoten qué grupos se evalúan en lugar de recorrerlos
    // todos. HasBounds marca si los valores ya se calcularon para el grupo (se
    // computa de forma perezosa en TriangleManager).
    public double MinX { get; set; } = double.MaxValue;
    /// <summary>
    /// MaxValue/MinValue sentinels mean that the first point expands the bounds correctly.
    /// </summary>
    public double MinY { get; set; } = double.MaxValue;
    public double MaxX { get; set; } = double.MinValue;
    public double MaxY { get; set; } = double.MinValue;
    public bool HasBounds { get; set; }
    public long MeshVersion { get; private set; }
    /// <summary>Changes when only colors are edited; the GPU keeps its indices.</summary>
    public long ColorVersion { get; private set; }
    public void InvalidateColors() => ColorVersion++;
    /// <summary>
    /// Every mesh edit must call this, or ShowBackFaces keeps a stale closed-volume result.
    /// </summary>
    public void InvalidateMesh() => MeshVersion++;
    public double TextureZMin { get; set; }
    public double TextureZMax { get; set; } = 255;
    public double ZIncrement { get; set; }
}
