using System.Drawing;

namespace GarmeRen;

/// <summary>The colour an entity is drawn with when its unit (block, hole, capa unit) is inactive.</summary>
public static class UnitActivityAppearance
{
    /// <summary>Active: the colour as it is. Inactive: a light grey of the same brightness, alpha kept.</summary>
    public static int Apply(int argb, bool active)
    {
        if (active) return argb;
        var color = Color.FromArgb(argb);
        int grey = (int)Math.Round((0.299 * color.R + 0.587 * color.G + 0.114 * color.B + 192) / 2);
        return Color.FromArgb(color.A, grey, grey, grey).ToArgb();
    }
}
