namespace GarmeRen;

/// <summary>
/// One segment of a surface group, stored in SurfaceManager.Segments. A value type: callers copy a segment,
/// change the copy and add it as a new one (013 clipping and benched surfaces, 007 cleanup), and set the
/// members of a segment declared as Nothing (013's RecMin reader).
/// </summary>
public struct SurfaceSegment
{
    public Point3D StartPoint { get; set; }
    public Point3D EndPoint { get; set; }
    public Point3D ViewStart { get; set; }
    public Point3D ViewEnd { get; set; }
    public int GroupIndex { get; set; }
    public int Id { get; set; }
    public int ColorArgb { get; set; }
    public int LineType { get; set; }
    public int LineWidth { get; set; }
    public float SlopeY { get; set; }
}
