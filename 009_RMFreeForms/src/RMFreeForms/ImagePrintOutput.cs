/*
 * Renders a bitmap onto a page of a given millimetre size as a print metafile, a PNG file or a
 * single-page PDF file. Fit scales the image uniformly and centers it inside the margins for both
 * page formats. File outputs go through Atomic, which writes a temporary file and then moves it
 * over the target.
 */
using PdfC=System.Drawing.Color;using System.Drawing.Imaging;using System.IO.Compression;using System.Runtime.InteropServices;using System.Text;using MelviLor;
namespace RMFreeForms;
public static class ImagePrintOutput{
 /// <summary>
 /// Uses the smaller scale so the whole image fits: 200×100 in a 100×100 box scales by 0.5 to
 /// 100×50, placed 25 down.
 /// </summary>
 public static RectangleF Fit(Size image,RectangleF box){float s=Math.Min(box.Width/image.Width,box.Height/image.Height);return new(box.X+(box.Width-image.Width*s)/2,box.Y+(box.Height-image.Height*s)/2,image.Width*s,image.Height*s);}
 /// <summary>
 /// A 1×1 bitmap at 96 dpi supplies the reference device context; the frame is the page size in
 /// 96-dpi pixels, so 210 mm gives about 793.7.
 /// </summary>
 public static Metafile Page(Stream stream,Bitmap image,double widthMm,double heightMm,double marginMm,PrintTitleBlock? titleBlock=null,double offsetXmm=0,double offsetYmm=0)
 {using Bitmap ruler=new(1,1);ruler.SetResolution(96,96);using var g=Graphics.FromImage(ruler);IntPtr h=g.GetHdc();Metafile m;try{m=new(stream,h,new RectangleF(0,0,(float)(widthMm*96/25.4),(float)(heightMm*96/25.4)),MetafileFrameUnit.Pixel,EmfType.EmfPlusDual);}finally{g.ReleaseHdc(h);}
 // The image is fitted inside the margins, shifted by the millimetre offsets and clipped to that
 // area, so an offset cannot draw over the margin. On any failure the metafile is disposed before
 // the exception is rethrown.
 const double MmToPx=96/25.4;try{using var gr=Graphics.FromImage(m);gr.PageUnit=GraphicsUnit.Pixel;gr.FillRectangle(Brushes.White,0,0,(float)(widthMm*MmToPx),(float)(heightMm*MmToPx));if(widthMm<=2*marginMm||heightMm<=2*marginMm||!double.IsFinite(offsetXmm)||!double.IsFinite(offsetYmm))throw new ArgumentException("Paper");var area=new RectangleF((float)(marginMm*MmToPx),(float)(marginMm*MmToPx),(float)((widthMm-2*marginMm)*MmToPx),(float)((heightMm-2*marginMm)*MmToPx));var rect=Fit(image.Size,area);rect.Offset((float)(offsetXmm*MmToPx),(float)(offsetYmm*MmToPx));var state=gr.Save();try{gr.SetClip(area);gr.DrawImage(image,rect);}finally{gr.Restore(state);}if(titleBlock?.Enabled==true)titleBlock.Draw(gr,titleBlock.Bounds(area));return m;}catch{m.Dispose();throw;}}
 public static void SavePng(Bitmap image,string path,int dpi){image.SetResolution(dpi,dpi);Atomic(path,stream=>image.Save(stream,ImageFormat.Png));}
 /// <summary>
 /// The image is flattened onto white as 24-bit pixels. Only Width × 3 bytes of each row are
 /// copied, which skips stride padding, and bytes 0 and 2 are swapped because GDI+ stores BGR while
 /// DeviceRGB expects RGB. The zlib stream matches FlateDecode and is flushed when its block ends.
 /// </summary>
 public static void SavePdf(Bitmap image,string path,double widthMm,double heightMm,double marginMm){if(widthMm<=2*marginMm||heightMm<=2*marginMm)throw new ArgumentException("Paper");using var rgb=new Bitmap(image.Width,image.Height,PixelFormat.Format24bppRgb);using(var g=Graphics.FromImage(rgb)){g.Clear(PdfC.White);g.DrawImage(image,new Rectangle(0,0,rgb.Width,rgb.Height),0,0,image.Width,image.Height,GraphicsUnit.Pixel);}using var compressed=new MemoryStream();var data=rgb.LockBits(new Rectangle(Point.Empty,rgb.Size),ImageLockMode.ReadOnly,PixelFormat.Format24bppRgb);try{using var z=new ZLibStream(compressed,CompressionLevel.Fastest,true);var row=new byte[rgb.Width*3];for(int y=0;y<rgb.Height;y++){Marshal.Copy(data.Scan0+y*data.Stride,row,0,row.Length);for(int i=0;i<row.Length;i+=3)(row[i],row[i+2])=(row[i+2],row[i]);z.Write(row);}}finally{rgb.UnlockBits(data);}
 // The content stream maps the unit image square onto the fitted rectangle, with y measured from
 // the bottom because the PDF origin is bottom-left; 210 mm is about 595.28 pt. offsets begins
 // with a placeholder for object 0, and each xref entry is a 10-digit byte offset.
 const double MmToPt=72/25.4;double w=widthMm*MmToPt;double h=heightMm*MmToPt;var normal=Fit(image.Size,new RectangleF((float)(marginMm*MmToPt),(float)(marginMm*MmToPt),(float)(w-2*marginMm*MmToPt),(float)(h-2*marginMm*MmToPt)));string commands=$"q {FormatNumber(normal.Width)} 0 0 {FormatNumber(normal.Height)} {FormatNumber(normal.X)} {FormatNumber(h-normal.Bottom)} cm /View Do Q\n";Atomic(path,stream=>{var offsets=new List<long>{0};void W(string text){stream.Write(Encoding.ASCII.GetBytes(text));}void O(int id,string text){offsets.Add(stream.Position);W($"{id} 0 obj\n{text}\nendobj\n");}W("%PDF-1.4\n");O(1,"<< /Type /Catalog /Pages 2 0 R >>");O(2,"<< /Type /Pages /Count 1 /Kids [3 0 R] >>");O(3,$"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {FormatNumber(w)} {FormatNumber(h)}] /Resources << /XObject << /View 4 0 R >> >> /Contents 5 0 R >>");offsets.Add(stream.Position);W($"4 0 obj\n<< /Type /XObject /Subtype /Image /Width {rgb.Width} /Height {rgb.Height} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /FlateDecode /Length {compressed.Length} >>\nstream\n");compressed.Position=0;compressed.CopyTo(stream);W("\nendstream\nendobj\n");O(5,$"<< /Length {Encoding.ASCII.GetByteCount(commands)} >>\nstream\n{commands}endstream");long xref=stream.Position;W("xref\n0 6\n0000000000 65535 f \n");foreach(long offset in offsets.Skip(1))W(offset.ToString("D10",System.Globalization.CultureInfo.InvariantCulture)+" 00000 n \n");W($"trailer\n<< /Size 6 /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");});}
 /// <summary>
 /// If writing fails, the temporary file is deleted and the target keeps its old contents.
 /// </summary>
 private static void Atomic(string path,Action<Stream> write){string temporary=path+"."+Guid.NewGuid().ToString("N")+".tmp";try{using(var stream=File.Create(temporary))write(stream);File.Move(temporary,path,true);}finally{if(File.Exists(temporary))File.Delete(temporary);}}
 internal static string FormatNumber(double n)=>n.ToString("0.######",System.Globalization.CultureInfo.InvariantCulture);
}
