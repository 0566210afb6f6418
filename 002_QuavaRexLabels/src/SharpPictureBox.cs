/*
 * Paints its image centred and scaled to fit with a 20 px margin on each side, without smoothing.
 * A dark offset shadow and a light border make the page read as paper.
 */
using System.Drawing.Drawing2D;

namespace QuavaRex.Labels;

internal sealed class SharpPictureBox:PictureBox
{
    /// <summary>
    /// The scale is the smaller of (width-40)/image width and (height-40)/image height. A 1000×700
    /// client and an 800×1000 image give 0.66, so the image is drawn at 528×660 at (236, 20).
    /// </summary>
    public RectangleF PaperBounds=>
        Image==null?RectangleF.Empty:new(
            (ClientSize.Width-Image.Width*Math.Min(Math.Max(1,ClientSize.Width-40)/(float)Image.Width,
            Math.Max(1,ClientSize.Height-40)/(float)Image.Height))/2,
            (ClientSize.Height-Image.Height*Math.Min(Math.Max(1,ClientSize.Width-40)/(float)Image.Width,
            Math.Max(1,ClientSize.Height-40)/(float)Image.Height))/2,
            Image.Width*Math.Min(Math.Max(1,ClientSize.Width-40)/(float)Image.Width,
            Math.Max(1,ClientSize.Height-40)/(float)Image.Height),
            Image.Height*Math.Min(Math.Max(1,ClientSize.Width-40)/(float)Image.Width,
            Math.Max(1,ClientSize.Height-40)/(float)Image.Height));
    protected override void OnPaint(PaintEventArgs e)
    {
        e.Graphics.Clear(BackColor);if(Image==null)return;
        var area=PaperBounds;
        using var shadow=new SolidBrush(Color.FromArgb(28,32,39));
        e.Graphics.FillRectangle(shadow,area.X+4,area.Y+4,area.Width,area.Height);
        e.Graphics.InterpolationMode=InterpolationMode.NearestNeighbor;
        // Nearest-neighbour sampling with half-pixel offset keeps barcode modules hard-edged when
        // scaled.
        e.Graphics.PixelOffsetMode=PixelOffsetMode.Half;e.Graphics.SmoothingMode=SmoothingMode.None;
        e.Graphics.DrawImage(Image,area,new(0,0,Image.Width,Image.Height),GraphicsUnit.Pixel);
        using var pen=new Pen(Color.FromArgb(170,180,193));e.Graphics.DrawRectangle(pen,area.X,area.Y,area.Width,area.Height);
    }
}
