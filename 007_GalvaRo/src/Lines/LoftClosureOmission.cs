namespace GalvaRo.Lines;
/// <summary>
/// First tells which end of the section the omitted closure was on.
/// </summary>
public sealed record LoftClosureOmission(bool First, string SectionName, string Reason);
