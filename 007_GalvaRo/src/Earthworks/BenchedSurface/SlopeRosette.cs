/*
 * Assigns a slope and bench width to each azimuth sector around a plan origin. Validate checks
 * that the sectors tile 0–360 in order with usable values, and At returns the sector containing a
 * point's azimuth.
 */
using GarmeRen;
using System;
using System.Collections.Generic;
using System.Linq;
namespace GalvaRo.Earthworks.BenchedSurface;

public sealed class SlopeRosetteSector { public double StartAzimuth { get; set; } public double EndAzimuth { get; set; } = 360; public double MeanSlopeDegrees { get; set; } = 45; public double BenchWidth { get; set; } = 7; }
public sealed class SlopeRosette
{
    public string? Name { get; set; } public double OriginX { get; set; } public double OriginY { get; set; } public List<SlopeRosetteSector> Sectors { get; set; } = [];
    public SlopeRosette Clone() => new() { Name = Name, OriginX = OriginX, OriginY = OriginY, Sectors = Sectors.Select(s => new SlopeRosetteSector { StartAzimuth = s.StartAzimuth, EndAzimuth = s.EndAzimuth, MeanSlopeDegrees = s.MeanSlopeDegrees, BenchWidth = s.BenchWidth }).ToList() };
    public void Validate(double? benchHeight = null)
    {
        double previous = 0;
        if (!double.IsFinite(OriginX) || !double.IsFinite(OriginY) || Sectors == null || Sectors.Count == 0) throw new ArgumentException("Rosette.Invalid");
        foreach (var s in Sectors)
        {
            // Each sector must start exactly where the previous one ended, and the first must
            // start at 0.
            if (s == null || !double.IsFinite(s.StartAzimuth) || !double.IsFinite(s.EndAzimuth) || s.StartAzimuth != previous || s.EndAzimuth <= s.StartAzimuth || s.StartAzimuth < 0 || s.EndAzimuth > 360) throw new ArgumentException("Rosette.Coverage");
            previous = s.EndAzimuth;
            if (!double.IsFinite(s.MeanSlopeDegrees) || !double.IsFinite(s.BenchWidth) || s.MeanSlopeDegrees <= 0 || s.MeanSlopeDegrees >= 90 || s.BenchWidth < 0) throw new ArgumentException("Rosette.Values");
            // rise is the face's horizontal run, height / tan(slope), and it must exceed the bench
            // width beyond a relative 1e-12. Height 10 at 45° gives a run of 10, so width 7 passes
            // and width 10 fails.
            if (benchHeight is double hight) { double rise = hight / Math.Tan(s.MeanSlopeDegrees * Math.PI / 180); if (!double.IsFinite(rise) || rise - s.BenchWidth <= Math.Max(rise, s.BenchWidth) * 1e-12) throw new ArgumentException("Rosette.FaceSpace"); }
        }
        // The last sector must end at exactly 360.
        if (previous != 360) throw new ArgumentException("Rosette.Coverage");
    }
    /// <summary>
    /// Measures clockwise from +Y towards +X, wrapped into [0,360): a point east of the origin
    /// gives 90, south gives 180, and west gives −90+360 = 270.
    /// </summary>
    public double Azimuth(Point3D point) => (Math.Atan2(point.X - OriginX, point.Y - OriginY) * 180 / Math.PI + 360) % 360;
    /// <summary>
    /// Sector ends are exclusive, and First throws InvalidOperationException if no sector matches.
    /// </summary>
    public SlopeRosetteSector At(Point3D point) { double azimuth = Azimuth(point); return Sectors.First(s => azimuth >= s.StartAzimuth && azimuth < s.EndAzimuth); }
}
