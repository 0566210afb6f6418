using System.Drawing;

namespace GarmeRen;

/// <summary>Centralizes the two supported drillhole assay colour states.</summary>
public static class SondeoIntervalColor
{
    /// <summary>Converts an interval colour to the canonical signed ARGB value.</summary>
    public static int ToArgb(int value) =>
        (value & unchecked((int)0xFF000000)) != 0 ? value : ColorTranslator.FromOle(value).ToArgb();
}
