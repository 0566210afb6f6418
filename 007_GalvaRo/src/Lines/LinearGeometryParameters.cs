/*
 * Settings for generating a linear geometry: slopes and direction, width, turn radius, curve
 * quality, section shape, output toggles, colours and an optional custom profile. Validate checks
 * the settings in groups and throws an ArgumentException whose message names the first group that
 * fails. The derived properties give signed slopes, whether the section is closed, and the angle
 * step. They assume that Validate has passed.
 */
using System.Drawing;

namespace GalvaRo.Lines;

public sealed class LinearGeometryParameters
{
    public double StraightSlope { get; set; } = 15;
    public double CurveSlope { get; set; } = 12;
    public double MinimumSlope { get; set; } = 1;
    public bool Ascending { get; set; }
    public LinearSlopeMode SlopeMode { get; set; }
    /// <summary>
    /// Descending routes get a negative slope. Minimum mode uses MinimumSlope for both straights
    /// and curves. For example, with StraightSlope 15, Ascending false and a mode other than
    /// Minimum, the result is -15.
    /// </summary>
    public double SignedStraightSlope => (Ascending ? 1 : -1) *
        (SlopeMode == LinearSlopeMode.Minimum ? MinimumSlope : StraightSlope);
    public double SignedCurveSlope => (Ascending ? 1 : -1) *
        (SlopeMode == LinearSlopeMode.Minimum ? MinimumSlope : CurveSlope);
    public double Width { get; set; } = 5;
    public double TurnRadius { get; set; } = 15;
    public double CurveQuality { get; set; } = 60;
    public double Height { get; set; } = 5;
    public double RoofRadius { get; set; } = 2;
    public double AxisToFloor { get; set; } = 1;
    public LinearSectionKind Section { get; set; } = LinearSectionKind.Gallery;
    public bool DrawAxis { get; set; } = true;
    public bool GenerateSurface { get; set; } = true;
    public bool GenerateTriangles { get; set; } = true;
    public bool VerticalSections { get; set; } = false;
    public bool CloseEnds { get; set; } = true;
    public int SurfaceColorArgb { get; set; } = Color.Blue.ToArgb();
    public int TriangleColorArgb { get; set; } = Color.Green.ToArgb();
    public List<SectionPoint> CustomProfile { get; set; } = new();
    public string CustomProfileFile { get; set; } = string.Empty;
    public string CustomProfileName { get; set; } = string.Empty;
    public bool CustomProfileClosed { get; set; } = false;
    /// <summary>
    /// Planned sections are open, custom sections follow CustomProfileClosed, and every other kind
    /// is closed.
    /// </summary>
    public bool IsClosedSection =>
        Section != LinearSectionKind.Planned && (Section != LinearSectionKind.Custom || CustomProfileClosed);
    public void Validate()
    {
        if (!double.IsFinite(StraightSlope) || !double.IsFinite(CurveSlope) || !double.IsFinite(MinimumSlope) ||
            StraightSlope <= 0 || CurveSlope <= 0 || MinimumSlope <= 0 ||
            StraightSlope > 1000 || CurveSlope > 1000 ||
            MinimumSlope > Math.Min(StraightSlope, CurveSlope) || !Enum.IsDefined(SlopeMode))
            throw new ArgumentException("InvalidSlope");
        if (!double.IsFinite(Width) || Width <= 0 || !double.IsFinite(TurnRadius) ||
            TurnRadius <= (Section == LinearSectionKind.Custom ? 0 : Width / 2))
            throw new ArgumentException("InvalidWidthRadius");
        if (!double.IsFinite(CurveQuality) || CurveQuality < 0 || CurveQuality > 100)
            throw new ArgumentException("InvalidQuality");
        if (!double.IsFinite(AxisToFloor) || AxisToFloor < 0 || !Enum.IsDefined(Section))
            throw new ArgumentException("InvalidSection");
        if (!double.IsFinite(Height) || !double.IsFinite(RoofRadius) || Height <= 0 || RoofRadius <= 0 ||
            Section == LinearSectionKind.Gallery && (RoofRadius > Height || RoofRadius > Width / 2))
            throw new ArgumentException("InvalidGallery");
        // At least one output must be enabled.
        if (!DrawAxis && !GenerateSurface && !GenerateTriangles) throw new ArgumentException("NoOutput");
        if (Section == LinearSectionKind.Custom)
        {
            // A closed profile needs at least three points and an open one at least two.
            // Consecutive points that compare equal are rejected.
            if (CustomProfile is null || (CustomProfile.Count < (CustomProfileClosed ? 3 : 2)) ||
                CustomProfile.Any(v => !double.IsFinite(v.Lateral) || !double.IsFinite(v.Vertical)) ||
                CustomProfile.Zip(CustomProfile.Skip(1)).Any(pair => pair.First == pair.Second))
                throw new ArgumentException("InvalidCustomSection");
        }
    }
    /// <summary>
    /// The result is in radians and shrinks linearly from 15° at quality 0 to 1° at quality 100.
    /// The default of 60 gives 15 − 8.4 = 6.6°.
    /// </summary>
    public double AngleStep => (15 - 14 * CurveQuality / 100) * Math.PI / 180.0;
}
