namespace GarmeRen;

/// <summary>A face of a triangle group: three indices into TriangleManager.Vertices.</summary>
public struct Triangle
{
    public int V0 { get; set; }
    public int V1 { get; set; }
    public int V2 { get; set; }
    public int GroupIndex { get; set; }
    public int ColorArgb { get; set; }
    /// <summary>ColorArgb shaded by the sun (TriangleManager.UpdateRenderColorsFromSun).</summary>
    public int RenderColorArgb { get; set; }
    public int SmoothingGroup { get; set; }
    /// <summary>-1 or 0 when the face is linked to no layer.</summary>
    public long LayerLink { get; set; }
    public string? Marca { get; set; }
    /// <summary>Draw order of the face in the plan (NE), front (ZE), side (ZN) and 3D (VI) views.</summary>
    public int OrderNE { get; set; }
    public int OrderZE { get; set; }
    public int OrderZN { get; set; }
    public int OrderVI { get; set; }
}

/// <summary>A vertex shared by the triangles of TriangleManager.</summary>
public struct TriVertex
{
    public TriVertex(Point3D position, int colorArgb, float dataValue)
    {
        Position = position;
        ColorArgb = colorArgb;
        DataValue = dataValue;
    }

    public Point3D Position { get; set; }
    public int ColorArgb { get; set; }
    public float DataValue { get; set; }
}
