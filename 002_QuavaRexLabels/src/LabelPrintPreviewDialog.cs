/*
 * Shows a preview of a small sample of the job, taken with Preview(10), rendered page by page. The
 * page selector and the Shown event both call Render. Render draws the selected page with dashed
 * label bounds and swaps it into the SharpPictureBox, disposing the old image. Pagination of the
 * sample, not the full job, sets how many pages can be chosen. The header label reports the sample
 * and full counts, so the user sees that only part is shown.
 */
using System.Drawing.Drawing2D;

namespace QuavaRex.Labels;

public sealed class LabelPrintPreviewDialog:Form
{
    private readonly LabelJob sample;
    private readonly PictureBox picture=new SharpPictureBox{Dock=DockStyle.Fill,BackColor=Color.FromArgb(50,57,68)};
    private readonly NumericUpDown page=new(){Minimum=1,Width=90};
    public LabelPrintPreviewDialog(LabelJob fullJob,bool dark)
    {
        QuavaRex.Display.DialogLayout.Begin(this);
        sample=fullJob.Preview(10);
        // The page count comes from the sample, so the selector's maximum matches what Render can
        // draw.
        var p=new LabelPagination(sample.Options,sample.Count);
        Text=LabelText.T("PrintPreview");
        Font=new("Segoe UI",10f);ClientSize=new(1000,740);MinimumSize=new(700,500);Padding=new(16);
        StartPosition=FormStartPosition.CenterParent;ShowInTaskbar=false;
        BackColor=dark?Color.FromArgb(23,30,40):Color.FromArgb(242,245,250);
        ForeColor=dark?Color.WhiteSmoke:Color.FromArgb(30,41,59);
        var table=new TableLayoutPanel{Dock=DockStyle.Fill,ColumnCount=1,RowCount=3};
        table.ColumnStyles.Add(new(SizeType.Percent,100));
        table.RowStyles.Add(new(SizeType.Absolute,60));table.RowStyles.Add(new(SizeType.Percent,100));
        table.RowStyles.Add(new(SizeType.AutoSize));Controls.Add(table);
        table.Controls.Add(new Label{Text=LabelText.T("PreviewSample",sample.Count,fullJob.Count),Dock=DockStyle.Fill,TextAlign=ContentAlignment.MiddleLeft},0,0);
        table.Controls.Add(picture,0,1);
        var bottom=new FlowLayoutPanel{Dock=DockStyle.Fill,AutoSize=true,Padding=new(0,10,0,0)};
        bottom.Controls.Add(new Label{Text=LabelText.T("Page"),AutoSize=true,Padding=new(0,7,4,0)});
        page.Maximum=p.Pages;bottom.Controls.Add(page);
        bottom.Controls.Add(new Label{Text=LabelText.T("PageCount",p.Pages,sample.Count),AutoSize=true,Padding=new(0,7,12,0)});
        var close=new Button{Text=LabelText.T("Close"),AutoSize=true,AutoSizeMode=AutoSizeMode.GrowAndShrink,MinimumSize=new(100,38),Padding=new(10,5,10,5),DialogResult=DialogResult.Cancel};
        bottom.Controls.Add(close);table.Controls.Add(bottom,0,2);CancelButton=close;
        // The first render waits for Shown, so the picture box already has its final size.
        page.ValueChanged+=(_,_)=>Render();Shown+=(_,_)=>Render();
        // Closing disposes the last bitmap, because Render only disposes images it replaces.
        FormClosed+=(_,_)=>{picture.Image?.Dispose();};
    }
    private void Render()
    {
        // The selector is one-based while pages are zero-based. The preview resolution is clamped
        // to 100–300 DPI, e.g. 600 becomes 300.
        var bitmap=LabelRenderer.Page(sample,(int)page.Value-1,Math.Clamp(sample.Options.Dpi,100,300),default,true);
        // The new image is assigned before the old one is disposed, so the box never paints a
        // disposed bitmap.
        var previous=picture.Image;picture.Image=bitmap;previous?.Dispose();
    }
}
