/*
 * Draws a compact legend card: a bold name header, then one colored swatch and text per row, sized
 * to its content within fixed bounds. SetPreview stores the legend and theme, recomputes the size
 * from the row count and the measured text, and repaints when either input changed. OnPaint then
 * draws only the rows that fit, plus a final line counting the rows left out.
 */
using RMFreeCore.Models;namespace RMFreeForms;
internal sealed class LegendPreviewPanel:Control {
 LegendPreviewData? _preview;bool _darkMode;int _visibleRows;bool _hasHiddenRows;const int OuterPadding=9,HeaderHeight=27,RowHeight=22,SwatchSize=16,MinimumWidth=230,MaximumWidth=380,MaximumHeight=480;
 public LegendPreviewPanel(){SetStyle(ControlStyles.AllPaintingInWmPaint|ControlStyles.OptimizedDoubleBuffer|ControlStyles.ResizeRedraw|ControlStyles.UserPaint,true);BackColor=Color.FromArgb(250,250,250);}
 protected override bool ShowFocusCues=>false;
 public void SetPreview(LegendPreviewData? preview,bool darkMode){bool changed=!ReferenceEquals(_preview,preview)||_darkMode!=darkMode;_preview=preview;_darkMode=darkMode;CalculateSize();if(changed)Invalidate();}
 /// <summary>
 /// Height caps the list at (480 − 45) / 22 = 19 lines. With 25 rows, some are hidden, so one row
 /// is dropped to make room for the count line: 18 rows plus that line, height 18 + 27 + 19 × 22 =
 /// 463. Width is clamped between 230 and 380.
 /// </summary>
 void CalculateSize(){if(_preview==null||_preview.Rows==null){_visibleRows=0;_hasHiddenRows=false;Size=new(MinimumWidth,OuterPadding*2+HeaderHeight);return;}int maximumRows=Math.Max(1,(MaximumHeight-(OuterPadding*2+HeaderHeight))/RowHeight);_visibleRows=Math.Min(_preview.Rows.Count,maximumRows);_hasHiddenRows=_visibleRows<_preview.Rows.Count;if(_hasHiddenRows&&_visibleRows>1)_visibleRows--;int requiredWidth=MeasureRequiredWidth();int width=Math.Max(MinimumWidth,Math.Min(MaximumWidth,requiredWidth));int rows=_visibleRows+(_hasHiddenRows?1:0);int height=OuterPadding*2+HeaderHeight+rows*RowHeight;Size=new(width,height);}
 /// <summary>
 /// Width is the largest of the header width plus 12 px and each visible row's text width plus the
 /// swatch and two 8 px gaps, with both paddings added to each and never less than 230.
 /// </summary>
 int MeasureRequiredWidth(){int width=MinimumWidth;if(_preview==null)return width;using(var graphics=CreateGraphics()){using var headerFont=new Font(Font,FontStyle.Bold);int headerWidth=TextRenderer.MeasureText(_preview.Name??"",headerFont).Width;width=Math.Max(width,headerWidth+OuterPadding*2+12);foreach(var row in _preview.Rows.Take(_visibleRows)){int textWidth=TextRenderer.MeasureText(row.Text??"",Font).Width;width=Math.Max(width,textWidth+OuterPadding*2+SwatchSize+8+8);}return width;}}
 /// <summary>
 /// The last line reports how many rows were not drawn.
 /// </summary>
 protected override void OnPaint(PaintEventArgs e){base.OnPaint(e);if(_preview==null)return;Color background=_darkMode?Color.FromArgb(38,38,42):Color.FromArgb(250,250,250);Color foreground=_darkMode?Color.WhiteSmoke:Color.FromArgb(30,30,30);Color border=_darkMode?Color.FromArgb(105,105,110):Color.FromArgb(125,125,125);e.Graphics.Clear(background);using var pen=new Pen(border);e.Graphics.DrawRectangle(pen,0,0,Width-1,Height-1);using var headerFont=new Font(Font,FontStyle.Bold);TextRenderer.DrawText(e.Graphics,_preview.Name??"",headerFont,new Rectangle(OuterPadding,OuterPadding,Width-OuterPadding*2,HeaderHeight),foreground,TextFormatFlags.EndEllipsis|TextFormatFlags.VerticalCenter|TextFormatFlags.Left);int y=OuterPadding+HeaderHeight;for(int i=0;i<_visibleRows;i++){DrawRow(e.Graphics,_preview.Rows[i],y,foreground,border);y+=RowHeight;}if(_hasHiddenRows){string text="… ("+(_preview.Rows.Count-_visibleRows).ToString()+" más)";TextRenderer.DrawText(e.Graphics,text,Font,new Rectangle(OuterPadding+SwatchSize+8,y,Width-OuterPadding*2-SwatchSize-8,RowHeight),foreground,TextFormatFlags.VerticalCenter);}}
 /// <summary>
 /// The swatch is centered vertically in its row, (22 − 16) / 2 = 3 px down; the text fills the
 /// remaining width and ends with an ellipsis when it is too long.
 /// </summary>
 void DrawRow(Graphics graphics,LegendPreviewRow row,int y,Color foreground,Color borderColor){var swatch=new Rectangle(OuterPadding,y+(RowHeight-SwatchSize)/2,SwatchSize,SwatchSize);using var brush=new SolidBrush(Color.FromArgb(row.ColorArgb));using var pen=new Pen(borderColor);graphics.FillRectangle(brush,swatch);graphics.DrawRectangle(pen,swatch);var textRect=new Rectangle(swatch.Right+8,y,Width-swatch.Right-OuterPadding-8,RowHeight);TextRenderer.DrawText(graphics,row.Text??"",Font,textRect,foreground,TextFormatFlags.EndEllipsis|TextFormatFlags.VerticalCenter|TextFormatFlags.Left);}
}
