/*
 * A modal dialog for repairing a set of rows from one hole. It copies the given rows into its own
 * table, lets the user edit them in a themed grid, and offers buttons that close a gap or overlap
 * between two intervals. It returns OK only after every row passes the interval checks and the
 * survey checks. While a check fails, the dialog stays open and shows the translated error message
 * in a panel at the bottom.
 */
using System.Data;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;

namespace RMFreeForms;

public sealed class SondeoAuditRowsDialog:Form
{
 /// <summary>
 /// Holds the rows being edited. Clone copies only the structure of source.Draft, and ImportRow
 /// then copies each given row into it. Edits therefore never touch the source rows, and after OK
 /// the caller reads the repaired rows here.
 /// </summary>
 public DataTable Result{get;}
 /// <summary>
 /// Once data binding finishes, the internal row column is hidden. The key columns, plus any schema
 /// column that is auto-increment or read-only, are locked, and numeric columns show two decimals.
 /// New rows get the hole id and, for survey tables, a distance and direction of 0 and an
 /// inclination of -90. Each trim button works only when there are exactly two rows, sorted by
 /// desde. For example, rows 0–12 and 10–20: TrimPrevious sets the first hasta to 10, and TrimNext
 /// sets the second desde to 12.
 /// </summary>
 public SondeoAuditRowsDialog(SondeoBatchTable source,IReadOnlyList<DataRow>rows,int holeId,string hole,bool dark,bool overlap,bool allowAdd){AutoScaleMode=AutoScaleMode.None;Text=nt("Repair")+" · "+hole;ClientSize=new(1000,470);MinimumSize=new(760,400);Font=new("Segoe UI",10F);Padding=new(18);StartPosition=FormStartPosition.CenterParent;ShowInTaskbar=false;BackColor=dark?Color.FromArgb(23,30,40):Color.FromArgb(242,245,250);ForeColor=dark?Color.WhiteSmoke:Color.FromArgb(30,41,59);Result=source.Draft.Clone();foreach(var row in rows)Result.ImportRow(row);var grid=new DataGridView{Dock=DockStyle.Fill,DataSource=Result,AllowUserToAddRows=allowAdd,AllowUserToDeleteRows=false,RowHeadersVisible=false,AutoSizeColumnsMode=DataGridViewAutoSizeColumnsMode.DisplayedCells,BackgroundColor=dark?Color.FromArgb(34,45,59):Color.White,BorderStyle=BorderStyle.None,EnableHeadersVisualStyles=false};grid.DefaultCellStyle.BackColor=grid.BackgroundColor;grid.DefaultCellStyle.ForeColor=ForeColor;grid.DefaultCellStyle.SelectionBackColor=Color.FromArgb(37,99,235);grid.DefaultCellStyle.SelectionForeColor=Color.White;grid.ColumnHeadersDefaultCellStyle.BackColor=BackColor;grid.ColumnHeadersDefaultCellStyle.ForeColor=ForeColor;grid.RowTemplate.Height=30;grid.DataBindingComplete+=(_,_)=>{foreach(DataGridViewColumn col in grid.Columns){col.Visible=col.Name!="__recmin_row";col.ReadOnly=new[]{"__recmin_row","id","contador","idsondeo"}.Contains(col.Name,StringComparer.OrdinalIgnoreCase)||source.Schema.Any(c=>c.Name==col.Name&&(c.IsAutoIncrement||c.IsReadOnly));if(new[]{typeof(short),typeof(int),typeof(long),typeof(float),typeof(double),typeof(decimal)}.Contains(col.ValueType))col.DefaultCellStyle.Format="0.00";}};grid.DefaultValuesNeeded+=(_,e)=>{e.Row.Cells[source.Column("idsondeo")].Value=holeId;if(source.Has("distancia")){e.Row.Cells[source.Column("distancia")].Value=0d;e.Row.Cells[source.Column("direccion")].Value=0d;e.Row.Cells[source.Column("inclinacion")].Value=-90d;}};var hint=new Label{Text=nt("RepairHint"),Dock=DockStyle.Top,AutoSize=true};var error=new Label{Dock=DockStyle.Top,AutoSize=true};var errorHost=new Panel{Dock=DockStyle.Bottom,Height=46,AutoScroll=true,Visible=false};errorHost.Controls.Add(error);error.TextChanged+=(_,_)=>errorHost.Visible=error.Text.Length>0;var tools=new FlowLayoutPanel{Dock=DockStyle.Top,AutoSize=true,AutoSizeMode=AutoSizeMode.GrowAndShrink};foreach(var previous in new[]{true,false}){var button=new Button{Text=nt(previous?"TrimPrevious":"TrimNext"),AutoSize=true,Enabled=overlap};button.Click+=(_,_)=>{grid.EndEdit();BindingContext[Result].EndCurrentEdit();var pair=Result.Rows.Cast<DataRow>().OrderBy(r=>SondeoBatchService.Number(r[source.Column("desde")])).ToArray();if(pair.Length==2){if(previous)pair[0][source.Column("hasta")]=pair[1][source.Column("desde")];else pair[1][source.Column("desde")]=pair[0][source.Column("hasta")];}};tools.Controls.Add(button);}var buttons=new FlowLayoutPanel{Dock=DockStyle.Bottom,AutoSize=true,AutoSizeMode=AutoSizeMode.GrowAndShrink,FlowDirection=FlowDirection.RightToLeft};var cancel=new Button{Text=nt("Cancel"),AutoSize=true,CausesValidation=false,DialogResult=DialogResult.Cancel};var apply=new Button{Text=nt("UseRepair"),AutoSize=true,BackColor=Color.FromArgb(37,99,235),ForeColor=Color.White,FlatStyle=FlatStyle.Flat};
 // The panel flows right to left, so adding cancel first puts it at the far right with apply to
 // its left.
 buttons.Controls.Add(cancel);buttons.Controls.Add(apply);
 // If EndEdit returns false, a cell value is still invalid, and nothing is checked. An interval
 // needs a finite desde of at least 0 and a finite hasta greater than desde, so 5–5 or -1–3 throws
 // InvalidInterval.
 apply.Click+=(_,_)=>{try{if(!grid.EndEdit())return;BindingContext[Result].EndCurrentEdit();foreach(DataRow row in Result.Rows){if(source.Has("desde")){var start=SondeoBatchService.Number(row[source.Column("desde")]);var end=SondeoBatchService.Number(row[source.Column("hasta")]);if(start<0||!double.IsFinite(start)||!double.IsFinite(end)||end<=start)throw new ArgumentException("InvalidInterval");}if(source.Has("distancia"))SondeoSurveyEditService.Validate(new SondeoCollarPosition(0,0,0),[new(null,SondeoBatchService.Number(row[source.Column("distancia")]),SondeoBatchService.Number(row[source.Column("direccion")]),SondeoBatchService.Number(row[source.Column("inclinacion")]))]);}
  // The 1e-9 tolerance lets rounding noise pass, but hasta 12 against desde 10 throws Overlap.
  if(overlap){var ordered=Result.Rows.Cast<DataRow>().OrderBy(r=>SondeoBatchService.Number(r[source.Column("desde")])).ToArray();if(ordered.Length==2&&SondeoBatchService.Number(ordered[0][source.Column("hasta")])>SondeoBatchService.Number(ordered[1][source.Column("desde")])+1e-9)throw new ArgumentException("Overlap");}
  // Exception messages are translation keys, so the error label shows localized text.
  DialogResult=DialogResult.OK;Close();}catch(Exception ex){error.Text=SondeoBatchForm.T(ex.Message);}};
 // The grid is added first so that, as the Fill control, it takes whatever space remains after the
 // edge-docked panels and labels.
 Controls.Add(grid);Controls.Add(errorHost);Controls.Add(buttons);Controls.Add(tools);Controls.Add(hint);CancelButton=cancel;
 // Layout caps the label widths so the auto-sized labels wrap instead of widening the form.
 // Math.Max keeps the width at least 1 on tiny sizes, and the error label also leaves room for the
 // panel's vertical scrollbar.
 void Layout(){hint.MaximumSize=new(Math.Max(1,ClientSize.Width-Padding.Horizontal),0);error.MaximumSize=new(Math.Max(1,errorHost.ClientSize.Width-SystemInformation.VerticalScrollBarWidth-8),0);}SizeChanged+=(_,_)=>Layout();DrillholeDialogLayout.Complete(this,new(1000,470),new(760,400));DrillholeDialogLayout.GridHeaders(grid);Layout();
 }
 internal static string nt(string key)=>SondeoBatchForm.T(key);
}
