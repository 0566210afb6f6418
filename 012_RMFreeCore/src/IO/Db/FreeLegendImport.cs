/*
 * Copies a legend with LegendLibrary.Clone and rewrites each item colour on the copy, turning
 * byte-swapped database colours into opaque ARGB values.
 */
using RMFreeCore.IO.Xml;

namespace RMFreeCore.IO.Db;

public static class FreeLegendImport
{
    public static LegendDefinition Convert(LegendDefinition source)
    {
        LegendDefinition clone = LegendLibrary.Clone(source);

        foreach (LegendItem item in clone.Items)
        {
            int c = item.ColorArgb;
            // The lowest byte is red and the third byte is blue, so a stored 0x0000FF becomes
            // opaque red and 0xFF0000 becomes opaque blue. Alpha is always forced to 255.
            int r = c & 0xFF;
            int g = (c >> 8) & 0xFF;
            int b = (c >> 16) & 0xFF;

            item.ColorArgb =
                System.Drawing.Color.FromArgb(255, r, g, b).ToArgb();
        }

        return clone;
    }
}
