/*
 * Holds what a linear geometry build produces: vertices, triangles, surface and axis segments,
 * plus ARGB colours that default to blue for the surface and green for triangles.
 */
using System.Collections.Generic;
using System.Drawing;
using GarmeRen;
namespace GalvaRo.Lines;
public readonly record struct SectionPoint(double Lateral,double Vertical);
public sealed class LinearGeometryResult {
 public int SurfaceColorArgb { get; init; }=Color.Blue.ToArgb();
 public int TriangleColorArgb { get; init; }=Color.Green.ToArgb();
 public List<Point3D> Vertices { get; } = new();
 public List<Triangle> Triangles { get; } = new();
 public List<SurfaceSegment> Surface { get; } = new();
 public List<LineSegment> Axis { get; } = new();
}
