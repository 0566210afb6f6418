/*
 * Holds a texture Id with scale, angle and opacity; IsValid needs a non-blank Id, finite values, a
 * Scale from 0.01 to 1e9 and an Opacity from 0 to 1.
 */
namespace GarmeRen;

public sealed class NaturalTextureDefinition
{
    public string Id { get; set; } = string.Empty;
    public double Scale { get; set; } = 10;
    public double Angle { get; set; }
    public double Opacity { get; set; } = 1;
    public bool IsValid => !string.IsNullOrWhiteSpace(Id) &&
        double.IsFinite(Scale) && Scale >= 0.01 && Scale <= 1e9 && double.IsFinite(Angle) &&
        double.IsFinite(Opacity) && Opacity >= 0 && Opacity <= 1;
    public NaturalTextureDefinition Clone() => (NaturalTextureDefinition)MemberwiseClone();
}
