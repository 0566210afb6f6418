namespace GalvaRo.Boreholes;

/// <summary>Sample counts together with retained examples for special values already imported as text.</summary>
public sealed record SondeoAssaySpecialValues(
    int BelowDetection,
    int NotAnalyzed,
    int OtherText,
    string BelowExamples,
    string MissingExamples,
    string OtherExamples);
