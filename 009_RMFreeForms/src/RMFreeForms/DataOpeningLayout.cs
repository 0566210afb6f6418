/*
 * Builds and themes WinForms dialogs from static helpers. Shell clears a form, sizes it to its
 * screen's working area and returns a four-row root table whose first row holds the heading and
 * subtitle. Callers fill the middle rows with Surface cards, Field, Column and Actions groups and
 * Scroll panels, and Footer fills the fourth row. CompleteLayout gives a row style to tables left
 * without one. Theme walks the control tree recursively, setting colors and wiring owner-drawn tab
 * headers, and the Card and Tabs controls paint borders and tab-strip fills with the colors Theme
 * assigns.
 */
using RMFreeCore.Localization;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.CompilerServices;
namespace RMFreeForms;
internal static class DataOpeningLayout
{
 internal static string T(string key)=>LocalizationService.T(nameof(DataOpeningLayout),key);
 internal static TableLayoutPanel Table(int columns=1)
 {
  var t=new TableLayoutPanel{Dock=DockStyle.Fill,ColumnCount=columns,Margin=Padding.Empty,Padding=Padding.Empty};
  // Columns share the width equally, so Table(3) gives each column 33.33 percent.
  for(int i=0;i<columns;i++)t.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100f/columns));return t;
 }
 internal static Label Label(string key,float size=9.5f,bool bold=false)=>new(){Text=T(key),AutoSize=false,Dock=DockStyle.Fill,TextAlign=ContentAlignment.MiddleLeft,Font=new("Segoe UI",size,bold?FontStyle.Bold:FontStyle.Regular),Margin=Padding.Empty};
 internal static Control Field(Control label,Control input)
 {
  // The fixed 64px height splits into a 27px label row and a 37px input row, of which 7px is the
  // input's bottom margin.
  var t=Table();t.Dock=DockStyle.Top;t.Height=64;t.RowCount=2;t.RowStyles.Add(new RowStyle(SizeType.Absolute,27));t.RowStyles.Add(new RowStyle(SizeType.Percent,100));
  // Only a real Label loses AutoSize and is centred vertically; any other control passed as the
  // label is just docked.
  label.Dock=DockStyle.Fill;label.Margin=Padding.Empty;if(label is Label typed){typed.AutoSize=false;typed.TextAlign=ContentAlignment.MiddleLeft;}
  Fill(input);input.Margin=new Padding(0,0,0,7);
  t.Controls.Add(label,0,0);t.Controls.Add(input,0,1);return t;
 }
 internal static Control Field(string key,Control input)=>Field(Label(key),input);
 internal static TableLayoutPanel Column(params Control[] controls)
 {
  var t=Table(); t.Dock=DockStyle.Top; t.AutoSize=true; t.AutoSizeMode=AutoSizeMode.GrowAndShrink;
  // Each control gets its own AutoSize row in argument order, so the auto-sized table grows to the
  // sum of its children's heights.
  for(int i=0;i<controls.Length;i++){ t.RowStyles.Add(new RowStyle(SizeType.AutoSize)); t.Controls.Add(controls[i],0,i); }
  return t;
 }
 internal static void Fill(Control control)
 {
  control.Anchor=AnchorStyles.None;control.Dock=DockStyle.Fill;control.Margin=Padding.Empty;
  // With IntegralHeight off, a ListBox fills its cell exactly instead of snapping to a whole
  // number of items.
  if(control is ListBox list)list.IntegralHeight=false;
 }
 internal static FlowLayoutPanel Actions(params Control[] controls)
 {
  var panel=new FlowLayoutPanel{Dock=DockStyle.Top,AutoSize=true,AutoSizeMode=AutoSizeMode.GrowAndShrink,WrapContents=true,Margin=Padding.Empty};
  // Dock and Anchor are reset so the flow panel positions each control; buttons grow with their
  // text but stay at least 36x34.
  foreach(var control in controls){control.Dock=DockStyle.None;control.Anchor=AnchorStyles.None;control.Margin=new Padding(0,3,8,3);if(control is Button button){button.AutoSize=true;button.MinimumSize=new Size(36,34);button.Padding=new Padding(10,4,10,4);}panel.Controls.Add(control);}return panel;
 }
 internal static Card Surface(string key,Control content)
 {
  var panel=new Card{Dock=DockStyle.Fill,Padding=new Padding(15),Margin=new Padding(0,0,0,10)};
  // A 32px bold title row sits above content that fills the remaining card height.
  var layout=Table();layout.RowStyles.Add(new RowStyle(SizeType.Absolute,32));layout.RowStyles.Add(new RowStyle(SizeType.Percent,100));
  layout.Controls.Add(Label(key,11,true),0,0);Fill(content);layout.Controls.Add(content,0,1);panel.Controls.Add(layout);return panel;
 }
 internal static Panel Scroll(Control content)
 {
  // Docking the content to the top lets its own height, not the panel's, drive AutoScroll.
  var scroll=new Panel{Dock=DockStyle.Fill};scroll.AutoScroll=true;scroll.Margin=Padding.Empty;content.Dock=DockStyle.Top;scroll.Controls.Add(content);return scroll;
 }
 internal static TableLayoutPanel Shell(Form form,string subtitle,out Label heading)
 {
  // Every size in Shell goes through RecMinDpiLayout.Pixels for this form.
  int P(int value)=>MelviLor.RecMinDpiLayout.Pixels(form,value);
  form.SuspendLayout();
  form.AutoScaleMode=AutoScaleMode.None;
  form.Controls.Clear();
  form.Font=new Font("Segoe UI",9.5f);
  form.FormBorderStyle=FormBorderStyle.Sizable;form.MaximizeBox=false;
  var area=Screen.FromControl(form).WorkingArea;
  // Sizes are clamped to the working area minus a margin: with a 900px-wide area, the minimum
  // width becomes at most 876.
  form.MinimumSize=new Size(Math.Min(P(1000),area.Width-24),Math.Min(P(680),area.Height-24));
  form.ClientSize=new Size(Math.Min(P(1260),area.Width-60),Math.Min(P(850),area.Height-70));
  form.Padding=new Padding(18);
  // Rows are a 68px title, a 128px band, a filling body and a 70px footer; Footer always writes
  // into row 3 of this table.
  var root=Table();root.RowCount=4;root.RowStyles.Add(new RowStyle(SizeType.Absolute,68));root.RowStyles.Add(new RowStyle(SizeType.Absolute,128));root.RowStyles.Add(new RowStyle(SizeType.Percent,100));root.RowStyles.Add(new RowStyle(SizeType.Absolute,70));
  // The heading copies form.Text at call time, so the form's Text must be set before Shell; the
  // label is handed out for later changes.
  var titleTable=Table();titleTable.RowStyles.Add(new RowStyle(SizeType.Absolute,36));titleTable.RowStyles.Add(new RowStyle(SizeType.Percent,100));heading=new Label{Text=form.Text,Dock=DockStyle.Fill,Font=new("Segoe UI",20,FontStyle.Bold),Margin=Padding.Empty};
  titleTable.Controls.Add(heading,0,0);titleTable.Controls.Add(Label(subtitle),0,1);root.Controls.Add(titleTable,0,0);form.Controls.Add(root);return root;
 }
 internal static void Footer(TableLayoutPanel root,Label status,ProgressBar progress,Button primary,Button close)
 {
  // The status column takes the remaining width and the button column sizes to its contents.
  var r=Table(2);r.ColumnStyles.Clear();r.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100));r.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));r.RowCount=1;r.RowStyles.Add(new RowStyle(SizeType.Percent,100));
  // Status text fills the upper row and the progress bar is a 6px strip beneath it.
  var left=Table();left.RowStyles.Add(new RowStyle(SizeType.Percent,100));left.RowStyles.Add(new RowStyle(SizeType.Absolute,6));
  status.AutoSize=false;status.AutoEllipsis=true;Fill(status);status.Padding=new Padding(0,0,12,0);status.TextAlign=ContentAlignment.MiddleLeft;Fill(progress);
  left.Controls.Add(status,0,0);left.Controls.Add(progress,0,1);r.Controls.Add(left,0,0);
  // Close is added before primary, so it sits to the left; with wrapping off, both stay on one
  // line.
  var buttons=Actions(close,primary);buttons.Anchor=AnchorStyles.Right;buttons.Dock=DockStyle.None;buttons.WrapContents=false;buttons.Margin=new Padding(12,15,0,0);
  // These minimum sizes replace the 36x34 set by Actions.
  primary.MinimumSize=new Size(152,38);close.MinimumSize=new Size(96,38);r.Controls.Add(buttons,1,0);root.Controls.Add(r,0,3);
 }
 internal static void CompleteLayout(Control parent)
 {
  // Children are handled first, so nested tables are completed before their parents.
  foreach(Control child in parent.Controls) CompleteLayout(child);
  // Only a table with no row styles whose children all sit in row 0 or have no row set gets a
  // single 100 percent row; others are left as they are.
  if(parent is TableLayoutPanel table&&table.RowStyles.Count==0&&table.Controls.Count>0&&table.Controls.Cast<Control>().All(control=>table.GetRow(control)<=0))
   {table.RowCount=1;table.RowStyles.Add(new RowStyle(SizeType.Percent,100));}
 }
 internal static void CompleteDpi(Form form)=>MelviLor.RecMinDpiLayout.Complete(form);
 internal static void Theme(Form form,bool dark,Button primary)
 {
  var back=dark?Color.FromArgb(31,31,31):Color.FromArgb(245,243,239);
  var card=dark?Color.FromArgb(41,41,41):Color.White;
  var input=dark?Color.FromArgb(52,52,52):Color.FromArgb(250,249,247);
  var ink=dark?Color.FromArgb(236,236,236):Color.FromArgb(31,31,31);
  var border=dark?Color.FromArgb(87,89,81):Color.FromArgb(212,210,204);
  var accent=Color.FromArgb(255,140,0);
  void Paint(Control control,Color inherited)
  {
   // A Card starts a new surface color for itself and its descendants; other controls inherit
   // their parent's.
   Color surface=control is Card?card:inherited;
   control.BackColor=surface;
   control.ForeColor=ink;
   if(control is Card c) c.BorderColor=border;
   // Input controls get the input color, but their children are still painted with the surrounding
   // surface.
   if(control is TextBoxBase or ComboBox or ListBox or NumericUpDown) control.BackColor=input;
   if(control is ComboBox combo) combo.FlatStyle=FlatStyle.Flat;
   if(control is ListBox list) list.BorderStyle=BorderStyle.FixedSingle;
   if(control is TabControl tabs)
    {
     if(control is Tabs managed){managed.HeaderColor=surface;managed.FrameColor=border;}
     // The handler is attached once per TabControl; later Theme calls only change the palette
     // fields the closure reads, so switching dark and light does not stack handlers.
     if(!StyledTabs.TryGetValue(tabs,out var palette))
      {
       palette=new();StyledTabs.Add(tabs,palette);
       tabs.DrawMode=TabDrawMode.OwnerDrawFixed;tabs.ItemSize=new Size(0,MelviLor.RecMinDpiLayout.Pixels(form,32));tabs.Padding=new Point(MelviLor.RecMinDpiLayout.Pixels(form,14),MelviLor.RecMinDpiLayout.Pixels(form,6));
       tabs.DrawItem+=(_,e)=>
        {
         bool selected=e.Index==tabs.SelectedIndex;
         using var b=new SolidBrush(palette.Back);
         e.Graphics.FillRectangle(b,e.Bounds);
         TextRenderer.DrawText(e.Graphics,tabs.TabPages[e.Index].Text,tabs.Font,e.Bounds,palette.Ink,TextFormatFlags.VerticalCenter|TextFormatFlags.HorizontalCenter|TextFormatFlags.EndEllipsis);
         // The selected tab gets a 3px accent underline inset 4px from each side.
         if(selected) using(var pen=new Pen(Color.FromArgb(255,140,0),3))e.Graphics.DrawLine(pen,e.Bounds.Left+4,e.Bounds.Bottom-2,e.Bounds.Right-4,e.Bounds.Bottom-2);
        };
      }
     palette.Back=surface;palette.Ink=ink;
    }
   if(control is Button button)
    {
     // The primary button is filled with the accent color, has dark text and no border; all other
     // buttons use the card color with a 1px border.
     button.FlatStyle=FlatStyle.Flat;button.UseVisualStyleBackColor=false;button.BackColor=button==primary?accent:card;button.ForeColor=button==primary?Color.FromArgb(31,31,31):ink;
     button.FlatAppearance.BorderSize=button==primary?0:1;button.FlatAppearance.BorderColor=border;button.FlatAppearance.MouseOverBackColor=button==primary?Color.FromArgb(235,130,0):(dark?Color.FromArgb(73,65,51):Color.FromArgb(255,240,219));
    }
   if(control is DataGridView grid)
    {
     grid.BackgroundColor=input;grid.BorderStyle=BorderStyle.None;grid.GridColor=border;grid.EnableHeadersVisualStyles=false;
     grid.ColumnHeadersDefaultCellStyle.BackColor=surface;grid.ColumnHeadersDefaultCellStyle.ForeColor=ink;
     grid.DefaultCellStyle.BackColor=input;grid.DefaultCellStyle.ForeColor=ink;grid.DefaultCellStyle.SelectionBackColor=dark?Color.FromArgb(98,65,24):Color.FromArgb(255,230,194);grid.DefaultCellStyle.SelectionForeColor=ink;
     grid.AlternatingRowsDefaultCellStyle.BackColor=dark?Color.FromArgb(46,46,46):Color.FromArgb(247,246,243);
    }
   foreach(Control child in control.Controls) Paint(child,surface);
  }
  // Painting starts from the form with the background color; Invalidate(true) repaints every
  // child.
  Paint(form,back);
  form.Invalidate(true);
 }
 /// <summary>
 /// Weak keys let a TabControl and its palette be collected once nothing else references the
 /// control.
 /// </summary>
 private static readonly ConditionalWeakTable<TabControl,TabPalette> StyledTabs=new();
 private sealed class TabPalette {internal Color Back;internal Color Ink;}
 internal sealed class Tabs:TabControl
 {
  internal Color HeaderColor=SystemColors.Control,FrameColor=SystemColors.ControlDark;
  protected override void WndProc(ref Message message)
  {
   base.WndProc(ref message);
   // Extra painting runs after default drawing, only for WM_PAINT, WM_PRINT and WM_PRINTCLIENT,
   // and only when tabs exist.
   if((message.Msg!=0x000F&&message.Msg!=0x0317&&message.Msg!=0x0318)||TabCount==0) return;
   // Print messages supply a device context in WParam, so drawing goes there; otherwise it draws
   // on the window.
   using var g=message.Msg!=0x000F&&message.WParam!=IntPtr.Zero?Graphics.FromHdc(message.WParam):Graphics.FromHwnd(Handle);
   var last=GetTabRect(TabCount-1);
   // The header strip right of the last tab is filled: with width 800 and last.Right 500, x runs
   // from 502 to 800, up to one pixel above the page.
   int pageLeft=Math.Min(ClientSize.Width,last.Right+2),pageTop=DisplayRectangle.Top;
   if(pageLeft<ClientSize.Width)
    {
     using var header=new SolidBrush(HeaderColor);
     g.FillRectangle(header,new Rectangle(pageLeft,0,ClientSize.Width-pageLeft,Math.Max(0,pageTop-1)));
    }
   if(pageTop<ClientSize.Height)
    {
     using var frame=new Pen(FrameColor);
     // The frame outlines the page area from 2px above DisplayRectangle's top to the bottom edge.
     g.DrawRectangle(frame,0,pageTop-2,Math.Max(0,ClientSize.Width-1),Math.Max(0,ClientSize.Height-pageTop+1));
    }
  }
 }
 internal sealed class Card:Panel
 {
  internal Color BorderColor{get;set;}
  internal Card()=>DoubleBuffered=true;
  protected override void OnPaint(PaintEventArgs e)
  {
   base.OnPaint(e);if(Width<12||Height<12) return;e.Graphics.SmoothingMode=SmoothingMode.AntiAlias;
   // The radius scales 10 by Dpi()/96, so at 144 DPI it is 15; the half-pixel offset keeps the 1px
   // pen on whole pixels.
   float r=10f*this.Dpi()/96f;var rect=new RectangleF(.5f,.5f,Width-1,Height-1);
   // Each AddArc uses an r-by-r box, so the visible corner radius is r/2; the arcs go clockwise
   // from the top left.
   using var path=new GraphicsPath();path.AddArc(rect.Left,rect.Top,r,r,180,90);path.AddArc(rect.Right-r,rect.Top,r,r,270,90);path.AddArc(rect.Right-r,rect.Bottom-r,r,r,0,90);path.AddArc(rect.Left,rect.Bottom-r,r,r,90,90);path.CloseFigure();
   using var pen=new Pen(BorderColor);e.Graphics.DrawPath(pen,path);
  }
 }
}
