/*
 * Holds the per-end options, step count and guide pairings for a loft across named sections, with
 * Validate rejecting out-of-range values by throwing ArgumentException. SectionLoftResult returns
 * the mesh with section names, centers, volume and closure details.
 */
using System.Text.Json.Serialization;
using GarmeRen;

namespace GalvaRo.Lines;

public sealed record LoftSection(
    string Name,
    IReadOnlyList<LineSegment> Segments);

public sealed record LoftGuide(
    int FirstSection,
    Point3D FirstVertex,
    int SecondSection,
    Point3D SecondVertex);

public sealed record LoftProfile(
    int SourceIndex,
    string Name,
    Point3D[] Vertices,
    Point3D Center,
    bool Closed);

public sealed class LoftEnd
{
    public bool Omit { get; set; }

    public bool Curved { get; set; }

    public double Length { get; set; } = 10d;

    public double Roundness { get; set; } = 1d;
}

/// <summary>
/// Guide pairings are not option data.
/// </summary>
public sealed class SectionLoftParameters
{
    public LoftEnd First { get; set; } = new();

    public LoftEnd Last { get; set; } = new();

    public int EndSteps { get; set; } = 8;

    /// <summary>
    /// JSON serialization skips Guides, so a deserialized instance keeps its empty default list.
    /// </summary>
    [JsonIgnore]
    public List<LoftGuide> Guides { get; set; } = new();

    public void Validate()
    {
        // Each end needs finite Length and Roundness within 0.25 to 4. A positive Length is
        // required only when the end is curved and not omitted, so Length 0 passes with Omit set.
        foreach (LoftEnd end in new[] { First, Last })
            if (end == null ||
                !double.IsFinite(end.Length) ||
                !double.IsFinite(end.Roundness) ||
                end.Roundness < .25 ||
                end.Roundness > 4d ||
                (!end.Omit && end.Curved && end.Length <= 0d))
                throw new ArgumentException("InvalidParameters");

        // Accepts 2 through 32; the default 8 passes.
        if (EndSteps < 2 || EndSteps > 32)
            throw new ArgumentException("InvalidParameters");

        if (Guides == null || Guides.Count > 512)
            throw new ArgumentException("InvalidGuides");
    }
}

public sealed record SectionLoftResult(
    LinearGeometryResult Mesh,
    string[] SectionNames,
    Point3D[] Centers,
    double Volume)
{
    public IReadOnlyList<LoftClosureOmission>
        OmittedClosures { get; init; } = Array.Empty<LoftClosureOmission>();

    public int[] SourceIndices { get; init; } = Array.Empty<int>();

    public bool IsClosed { get; init; } = true;

    public double Area { get; init; }

    public int BoundaryEdges { get; init; }
}
