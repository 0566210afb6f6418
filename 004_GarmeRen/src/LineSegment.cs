namespace GarmeRen;

/// <summary>One segment of a line group; a value type, stored in LineManager.Segments.</summary>
public struct LineSegment
{
    public Point3D StartPoint { get; set; }
    public Point3D EndPoint { get; set; }
    public Point3D ViewStart { get; set; }
    public Point3D ViewEnd { get; set; }
    public int GroupIndex { get; set; }
    public int ColorArgb { get; set; }
    public int LineType { get; set; }
    public int LineWidth { get; set; }
    public bool HasText { get; set; }
    public bool HasNetText { get; set; }
    public string Text { get; set; }
    public string Text2 { get; set; }
}
