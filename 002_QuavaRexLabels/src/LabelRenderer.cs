/*
 * Turns label records into bitmaps. Render draws one label: it sizes the bitmap from millimetres,
 * reserves bands for two text lines and a footer, and centres the code area. It then draws the
 * matrix from LabelCodes.Encode with a whole-pixel module size. Page composes a full page by
 * rendering each slot's label at the options DPI and scaling it into the slot. Validate renders
 * every unique record and checks the first pages' slot offsets. Each check fails by throwing
 * ArgumentException carrying a message key.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace QuavaRex.Labels;

public static class LabelRenderer
{
    public static Bitmap Render(LabelRecord record,LabelOptions o,float dpi=203)
    {
        if(!float.IsFinite(dpi)||dpi<72||dpi>1200)throw new ArgumentException("InvalidLayout");
        // The pagination object is discarded; only its construction with these options matters
        // here.
        new LabelPagination(o,1);
        // Millimetres to pixels: a 50 mm label at 203 DPI gives 50*203/25.4 = 399.6, which rounds
        // to 400.
        int w=(int)Math.Round(o.Width*dpi/25.4),h=(int)Math.Round(o.Height*dpi/25.4);
        // The 40-million-pixel cap is computed in long so large sizes cannot overflow int.
        if((long)w*h>40000000) throw new ArgumentException("InvalidLayout");
        var bitmap=new Bitmap(w,h,PixelFormat.Format24bppRgb);bitmap.SetResolution(dpi,dpi);
        try{
            using var g=Graphics.FromImage(bitmap);
            StringFormat format=null!; // assigned before every DrawString use
            // Measures the text wrapped to the box width and throws TextTooLong if it overflows by
            // more than a pixel, instead of clipping silently.
            void Text(string value,Font font,RectangleF bounds)
            {
                var size=g.MeasureString(value,font,(int)bounds.Width,format);
                if(size.Height>bounds.Height+1f||size.Width>bounds.Width+1f) throw new ArgumentException("TextTooLong");
                g.DrawString(value,font,Brushes.Black,bounds,format);
            }
            g.Clear(Color.White);g.PageUnit=GraphicsUnit.Pixel;
            g.SmoothingMode=SmoothingMode.None;g.InterpolationMode=InterpolationMode.NearestNeighbor;
            float padding=o.Padding*dpi/25.4f;
            var inner=new RectangleF(padding,padding,w-2*padding,h-2*padding);
            using var font=new Font(o.FontFamily,o.FontSize,o.Bold?FontStyle.Bold:FontStyle.Regular,GraphicsUnit.Point);
            using var small=new Font(o.FontFamily,6f,FontStyle.Regular,GraphicsUnit.Point);
            format=new StringFormat{Alignment=StringAlignment.Center,LineAlignment=StringAlignment.Center,Trimming=StringTrimming.None};
            using var ownedFormat=format;
            // The text band is two font lines plus 2 px, and only when text is shown and
            // non-empty.
            float textHeight=o.ShowText&&record.Text.Length>0?font.GetHeight(g)*2+2:0;
            float footerHeight=record.Footer.Length>0?small.GetHeight(g)+2:0;
            float useful=inner.Height-textHeight-footerHeight;
            var code=new RectangleF(inner.X,inner.Y+(o.TextAbove?textHeight:0),inner.Width,useful);
            // Whatever space is left for the code must be at least 5 mm tall.
            if(code.Height<5*dpi/25.4) throw new ArgumentException("LabelTooSmall");
            // A CodeWidth or CodeHeight of zero or less means the code fills the available area.
            float codeWidth=o.CodeWidth>0?o.CodeWidth*dpi/25.4f:code.Width;
            float codeHeight=o.CodeHeight>0?o.CodeHeight*dpi/25.4f:code.Height;
            if(codeWidth>code.Width+1||codeHeight>code.Height+1) throw new ArgumentException("LabelTooSmall");
            code=new RectangleF(code.X+(code.Width-codeWidth)/2,code.Y+(code.Height-codeHeight)/2,codeWidth,codeHeight);
            var matrix=LabelCodes.Encode(record.Code,o.Symbol);
            bool linear=o.Symbol is LabelSymbol.Code128 or LabelSymbol.Code39 or LabelSymbol.Ean13;
            // Linear codes fit by width only, since their bars stretch to the full height. For
            // example, a 380 px area and a 95-module matrix give 4 px modules. 2D codes use the
            // tighter of width and height.
            int module=(int)Math.Floor(linear?code.Width/matrix.Width:Math.Min(code.Width/matrix.Width,code.Height/matrix.Height));
            if(module<2) throw new ArgumentException("LabelTooSmall");
            // Rounding to whole pixels keeps each module edge on the pixel grid.
            int left=(int)Math.Round(code.X+(code.Width-module*matrix.Width)/2f);
            int top=(int)Math.Round(code.Y+(linear?0:(code.Height-module*matrix.Height)/2f));
            for(int y=0;y<matrix.Height;y++)
            {
                for(int x=0;x<matrix.Width;)
                {
                    if(!matrix[x,y]){x++;continue;}
                    // Runs of consecutive dark modules are merged into one rectangle.
                    int start=x;while(x<matrix.Width&&matrix[x,y])x++;
                    g.FillRectangle(Brushes.Black,left+start*module,linear?top:top+y*module,(x-start)*module,linear?(int)code.Height:module);
                }
            }
            if(textHeight>0)Text(record.Text,font,new(inner.X,o.TextAbove?inner.Y:code.Bottom,inner.Width,textHeight));
            if(footerHeight>0)Text(record.Footer,small,new(inner.X,inner.Bottom-footerHeight,inner.Width,footerHeight));
            return bitmap;
        }catch{bitmap.Dispose();throw;}
    }

    public static Bitmap Page(LabelJob job,int page,float dpi=100,CancellationToken token=default,bool showLabelBounds=false)
    {
        var o=job.Options;var p=new LabelPagination(o,job.Count);
        // The page size in millimetres is converted to preview pixels at the requested dpi.
        int w=(int)Math.Round(p.PageWidth*dpi/25.4),h=(int)Math.Round(p.PageHeight*dpi/25.4);
        if((long)w*h>40000000) throw new ArgumentException("InvalidLayout");
        var bitmap=new Bitmap(w,h);bitmap.SetResolution(dpi,dpi);
        try
        {
            using var g=Graphics.FromImage(bitmap);g.Clear(Color.White);
            g.InterpolationMode=InterpolationMode.NearestNeighbor;
            foreach(var (index,area) in p.Slots(page,job.Count))
            {
                token.ThrowIfCancellationRequested();
                // Labels are rendered at print resolution, then scaled into the slot, so the
                // preview shows the same pixels that are printed.
                using var image=Render(job[index],o,o.Dpi);
                g.DrawImage(image,new RectangleF(area.X*dpi/25.4f,area.Y*dpi/25.4f,area.Width*dpi/25.4f,area.Height*dpi/25.4f));
                // Dashed bounds are only drawn when the job is not a roll; the pen widens with
                // DPI, e.g. 300 DPI gives 2 px.
                if(showLabelBounds&&!o.Roll)
                {
                    using var pen=new Pen(Color.FromArgb(145,153,164),Math.Max(1,dpi/150f))
                    {DashStyle=DashStyle.Dash};
                    g.DrawRectangle(pen,area.X*dpi/25.4f,area.Y*dpi/25.4f,area.Width*dpi/25.4f,area.Height*dpi/25.4f);
                }
            }
            return bitmap;
        }catch{bitmap.Dispose();throw;}
    }

    public static void Validate(LabelJob job,float? dpi=null,CancellationToken token=default)
    {
        var p=new LabelPagination(job.Options,job.Count);
        // Each distinct record is rendered once and discarded; only its exceptions matter.
        foreach(var record in job.Unique())
        {
            token.ThrowIfCancellationRequested();
            using var _=Render(record,job.Options,dpi??job.Options.Dpi);
        }
        // Slots must lie on the page, with 0.01 mm of tolerance for floating-point error.
        foreach(var slot in p.Slots(0,job.Count).Concat(p.Pages>1?p.Slots(1,job.Count):[]))
            if(slot.Area.Left<0||slot.Area.Top<0||slot.Area.Right>p.PageWidth+0.01||slot.Area.Bottom>p.PageHeight+0.01)
                throw new ArgumentException("InvalidOffsets");
    }
}
