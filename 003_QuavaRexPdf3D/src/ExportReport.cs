namespace QuavaRex.Pdf3D;

/// <summary>Result returned to the calling export code.</summary>
public sealed record ExportReport(
    string Path,
    long Primitives,
    int Parts,
    string[] Warnings);
