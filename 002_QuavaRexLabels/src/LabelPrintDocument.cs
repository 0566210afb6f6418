/*
 * Prints a label job page by page to a real printer. The constructor sets a custom paper size from
 * LabelPagination, and ValidatePrinter checks that slots fit the printer's printable area.
 * OnBeginPrint turns the chosen print range into zero-based page indices. OnPrintPage then draws
 * each slot's bitmap from LabelRenderer.Render and moves on until the last page. PreparedLabels
 * counts the slots drawn, and WasCancelled records whether the print ended cancelled.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;

namespace QuavaRex.Labels;

public sealed class LabelPrintDocument:PrintDocument
{
    /// <summary>
    /// page is the next zero-based page to print; last is the final page index, both set in
    /// OnBeginPrint.
    /// </summary>
    private readonly LabelJob job;
    private readonly LabelPagination pagination;
    private int page,last;
    /// <summary>
    /// Cache of the last rendered label, its record and DPI, so runs of identical records reuse one
    /// bitmap; owned here and disposed when replaced or in Dispose.
    /// </summary>
    private Bitmap? lastBitmap;private LabelRecord? lastRecord;private float lastDpi;
    public int PreparedLabels{get;private set;}
    public bool WasCancelled{get;private set;}
    protected override void OnEndPrint(PrintEventArgs e)
    {
        WasCancelled=e.Cancel;
        base.OnEndPrint(e);
    }
    public LabelPrintDocument(LabelJob job)
    {
        this.job=job;pagination=new(job.Options,job.Count);
        DocumentName=LabelText.T("Title");OriginAtMargins=false;
        DefaultPageSettings.Margins=new(0,0,0,0);ApplyPaper();
    }
    public void ValidatePrinter()
    {
        if(!PrinterSettings.IsValid) throw new ArgumentException("NoPrinter");
        var area=DefaultPageSettings.PrintableArea;
        // PrintableArea is in hundredths of an inch; multiplying by 0.254 gives millimetres, e.g.
        // 100 becomes 25.4 mm.
        var printable=new RectangleF(area.X*0.254f,area.Y*0.254f,area.Width*0.254f,area.Height*0.254f);
        // Only the first page's slots, plus the second page's when there is one, are checked.
        // Padding is removed first, so only the padded inner area must be printable.
        foreach(var slot in pagination.Slots(0,job.Count).Concat(pagination.Pages>1?pagination.Slots(1,job.Count):[]))
        {
            var r=slot.Area;r.Inflate(-job.Options.Padding,-job.Options.Padding);
            // A half-millimetre tolerance stops rounding from rejecting a layout that touches the
            // printable edge.
            if(r.Left<printable.Left-.5||r.Top<printable.Top-.5||r.Right>printable.Right+.5||r.Bottom>printable.Bottom+.5)
                throw new ArgumentException("PrinterMargins");
        }
    }
    public void ApplyPaper()
    {
        // PaperSize takes hundredths of an inch, so millimetres are divided by 0.254, e.g. a 100
        // mm page becomes 394.
        DefaultPageSettings.PaperSize=new("QuavaRex labels",(int)Math.Round(pagination.PageWidth/0.254),(int)Math.Round(pagination.PageHeight/0.254));
        DefaultPageSettings.Landscape=false;
    }
    protected override void Dispose(bool disposing)
    {
        if(disposing){lastBitmap?.Dispose();lastBitmap=null;}
        base.Dispose(disposing);
    }
    protected override void OnBeginPrint(PrintEventArgs e)
    {
        base.OnBeginPrint(e);PreparedLabels=0;WasCancelled=false;
        // FromPage and ToPage are one-based and are clamped to the pagination. For example, pages
        // 2 to 9 of a 5-page job give page=1 and last=4.
        page=PrinterSettings.PrintRange==PrintRange.SomePages?Math.Max(0,PrinterSettings.FromPage-1):0;
        last=PrinterSettings.PrintRange==PrintRange.SomePages?Math.Min(pagination.Pages-1,PrinterSettings.ToPage-1):pagination.Pages-1;
        if(page>last) throw new ArgumentException("InvalidLayout");
    }
    protected override void OnPrintPage(PrintPageEventArgs e)
    {
        base.OnPrintPage(e);
        if(e.Cancel) return;
        var g=e.Graphics??throw new InvalidOperationException("NoPrinter");
        // PageBounds is also in hundredths of an inch; a mismatch over 1 mm means the driver did
        // not accept the custom paper.
        if(Math.Abs(e.PageBounds.Width*0.254-pagination.PageWidth)>1||Math.Abs(e.PageBounds.Height*0.254-pagination.PageHeight)>1)
            throw new ArgumentException("PrinterPaperMismatch");
        // Coordinates are millimetres from the paper edge. Shifting by the hard margins cancels
        // the printer's printable-area origin.
        g.PageUnit=GraphicsUnit.Millimeter;g.TranslateTransform(-e.PageSettings.HardMarginX*0.254f,-e.PageSettings.HardMarginY*0.254f);
        g.InterpolationMode=InterpolationMode.NearestNeighbor;g.SmoothingMode=SmoothingMode.None;
        foreach(var slot in pagination.Slots(page,job.Count))
        {
            var record=job[slot.Index];
            // The label is only re-rendered when the record differs from the cached one or the
            // printer DPI changed.
            if(lastBitmap==null||record!=lastRecord||lastDpi!=g.DpiX)
            {
                lastBitmap?.Dispose();lastBitmap=LabelRenderer.Render(record,job.Options,g.DpiX);
                lastRecord=record;lastDpi=g.DpiX;
            }
            // The whole bitmap goes into the slot; Mono's GDI+ ignores the millimetre page unit when a source rectangle is given.
            g.DrawImage(lastBitmap!,slot.Area);
            PreparedLabels++;
        }
        // e.HasMorePages stays true until the page after last is reached.
        page++;e.HasMorePages=page<=last;
    }
}
