/*
 * One named section profile: ordered points and whether it closes.
 */
namespace GalvaRo.Lines;
public sealed record LinearSectionProfile(string Name,List<SectionPoint> Points,bool Closed);
