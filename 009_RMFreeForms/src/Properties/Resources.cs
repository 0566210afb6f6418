// Stand-in for the Resources.resx that Frm_blk_select.Designer's buttons read: the first commit ships no images,
// so each named toolbar image is a blank 16x16 bitmap.
using System.Drawing;

namespace RMFreeForms.Properties;

internal static class Resources
{
    internal static Bitmap pader => new(16, 16);
    internal static Bitmap mas => new(16, 16);
    internal static Bitmap remove => new(16, 16);
    internal static Bitmap Save => new(16, 16);
    internal static Bitmap eraser => new(16, 16);
}
