using System.Collections.Generic;

namespace RMFreeCore.Models;

public struct TriPoint
{
    /// <summary>
    /// Public fields on a mutable struct; copies do not share edits.
    /// </summary>
    public double X, Y, Z;
    public TriPoint(double x, double y, double z) { X = x; Y = y; Z = z; }
}

public class TriangulationOptions
{
    public TriangulationMode Mode { get; set; }
    /// <summary>True if pointdata is a Value (Z from point data), False if it is a thickness.</summary>
    public bool ZFromPointData { get; set; } = true;
    /// <summary>
    /// Default grid spacing of 10.
    /// </summary>
    public double GridStep { get; set; } = 10;
    public double BreakLineTolerance { get; set; } = 0.001;
    public bool RemoveDuplicatePoints { get; set; } = true;
    public double DuplicateTolerance { get; set; } = 0.001;
    /// <summary>
    /// 0 is the default edge length.
    /// </summary>
    public double MaxEdgeLength { get; set; } = 0;
    public string GroupName { get; set; } = "";
}

public class TriangulationResult
{
    public List<TriPoint> Vertices { get; set; } = new();
    /// <summary>
    /// Each triangle holds three indices into Vertices.
    /// </summary>
    public List<(int A, int B, int C)> Triangles { get; set; } = new();
}

/// <summary>How the points and segments are meshed; only SurfaceConstrained keeps segments as edges.</summary>
public enum TriangulationMode { PointCloud, SurfaceConstrained }

/// <summary>A segment to triangulate (a break line of a surface).</summary>
public readonly record struct TriSegment(TriPoint P0, TriPoint P1);

/// <summary>Progress of a triangulation: stage name and items done of total (0 when unknown).</summary>
public sealed record TriangulationProgress(string Stage, long Processed, long Total);
