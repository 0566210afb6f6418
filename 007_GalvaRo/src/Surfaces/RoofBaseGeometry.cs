/*
 * Data records for a roof-and-base surface computation: contacts pair a roof point with a base
 * point, options hold step, extrapolation and colour, and the result bundles roof, base and solid
 * envelopes with measures and counts.
 */
using GalvaRo.Blocks;
using GarmeRen;
using DalleTo;

namespace GalvaRo.Surfaces;

public sealed record RoofBaseContact(int Id, string Hole, string Name, Point3D Roof, Point3D Base);
public sealed record RoofBaseGuide(int First, int Second);

public readonly record struct BoundaryProgress(string Stage, long Processed, long Total, double Spacing = 0, double MaximumEdge = 0);

public sealed record RoofBaseOptions(
    double Step = 10,
    double Extrapolation = 0.0,
    int ColorArgb = unchecked((int)0xFFC59A52));

public sealed record RoofBaseResult(
    BlockEnvelopeResult Roof,
    BlockEnvelopeResult Base,
    BlockEnvelopeResult Solid,
    double Volume,
    double Area,
    double ExtrapolatedArea,
    double MaxRoofResidual,
    double MaxBaseResidual,
    int MissingContacts,
    int ClippedNodes)
{
    /// <summary>
    /// These init-only values sit outside the positional constructor, so they default to zero or
    /// false unless set in an initializer.
    /// </summary>
    public double MeanPlaneDip { get; init; }
    public double RequestedExtension { get; init; }
    public double MinimumExtension { get; init; }
    public double MaximumExtension { get; init; }
    public bool ExtensionLimited { get; init; }
}
