/*
 * A batch export dialog. Once the snapshot is loaded, the source data is split into named
 * datasets, each with a default set of selected fields. The left list picks which datasets to
 * write, and the right list shows the columns of the highlighted dataset. Each dataset's column
 * choice is kept in a dictionary and saved whenever the highlight moves. Export writes one file
 * per checked dataset next to the chosen file name, asks before overwriting, and runs the write on
 * a background task.
 */
using System.Data;
using RMFreeCore.Data.Factory;
using RMFreeCore.Models;

namespace RMFreeForms;

public sealed class SondeoBatchExportDialog:SondeoBatchForm{
 /// <summary>
 /// Key of the dataset whose columns the field list shows. It stays null until the first selection,
 /// so Remember has nothing to save before then.
 /// </summary>
 private string? previous;
 private readonly CheckedListBox datasets=new GlyphOnlyCheckedListBox{Dock=DockStyle.Fill,CheckOnClick=true,BorderStyle=BorderStyle.None,HorizontalScrollbar=true};
 private readonly CheckedListBox fields=new(){Dock=DockStyle.Fill,CheckOnClick=true,BorderStyle=BorderStyle.None,HorizontalScrollbar=true};private readonly ComboBox separator=new(){DropDownStyle=ComboBoxStyle.DropDownList,Width=150}, format=new(){DropDownStyle=ComboBoxStyle.DropDownList,Width=120};
 /// <summary>
 /// Maps each dataset key to its chosen column names and survives switching between datasets.
 /// </summary>
 private Dictionary<string,DataTable> data=new();private readonly Dictionary<string,HashSet<string>> selected=new();
 public SondeoBatchExportDialog(SondeoDataSourceContext source,IEnumerable<int> ids,bool dark):base(source,ids,dark,"Export",false){
  var pickers=new TableLayoutPanel{Dock=DockStyle.Fill,ColumnCount=2,RowCount=2};
  pickers.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,32));pickers.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,68));
  pickers.RowStyles.Add(new RowStyle(SizeType.Absolute,30));pickers.RowStyles.Add(new RowStyle(SizeType.Percent,100));
  pickers.Controls.Add(new Label{Text=T("Datasets"),Dock=DockStyle.Fill},0,0);
  pickers.Controls.Add(new Label{Text=T("Fields"),Dock=DockStyle.Fill},1,0);pickers.Controls.Add(datasets,0,1);pickers.Controls.Add(fields,1,1);body.Controls.Add(pickers);
  separator.Items.AddRange(new object[]{T("Semicolon"),T("Comma"),T("Tab"),T("Pipe")});separator.SelectedIndex=0;format.Items.AddRange(["CSV (*.csv)","TXT (*.txt)"]);format.SelectedIndex=0;tools.Controls.Add(separator);tools.Controls.Add(format);
  // Checks every dataset except situacion, the same default that Loaded uses.
  tools.Controls.Add(Tool("AllFiles",(_,_)=>{for(var i=0;i<datasets.Items.Count;i++)datasets.SetItemChecked(i,((KeyValuePair<string,string>)datasets.Items[i]).Key!="situacion");}));
  body.Controls.Add(tools);
  datasets.DisplayMember="Value";datasets.SelectedIndexChanged+=(_,_)=>ShowFields();
  apply.Text=T("ExportFiles");apply.Click+=async(_,_)=>{
   if(snapshot is null)return;
   // Remember runs first so that ticks in the visible field list count. OverwritePrompt is off
   // because overwriting is asked about later, using the per-dataset file names.
   Remember();using var dialog=new SaveFileDialog{Filter=format.SelectedIndex==0?"CSV|*.csv":"TXT|*.txt",FileName="Sondeos"+(format.SelectedIndex==0?".csv":".txt"),OverwritePrompt=false};
   if(dialog.ShowDialog(this)!=DialogResult.OK)return;
   // Selected columns keep the table's own column order.
   var output=datasets.CheckedItems.Cast<KeyValuePair<string,string>>().ToDictionary(x=>x.Key,x=>(data[x.Key],data[x.Key].Columns.Cast<DataColumn>().Select(c=>c.ColumnName).Where(selected[x.Key].Contains).ToArray()));
   if(output.Count==0){status.Text=T("InvalidExport");return;}
   var dir=Path.GetDirectoryName(dialog.FileName)!;var stem=Path.GetFileNameWithoutExtension(dialog.FileName);var ext=Path.GetExtension(dialog.FileName);
   // A chosen Sondeos.csv with datasets a and b becomes Sondeos_a.csv and Sondeos_b.csv in the
   // same folder.
   var files=output.Keys.Select(k=>Path.Combine(dir,stem+"_"+k+ext)).ToArray();var overwrite=files.Any(File.Exists);
   // The default answer is No, so pressing Enter cancels the overwrite.
   if(overwrite&&MessageBox.Show(this,T("Overwrite",string.Join(Environment.NewLine,files.Where(File.Exists))),T("Export"),MessageBoxButtons.YesNo,MessageBoxIcon.Question,MessageBoxDefaultButton.Button2)!=DialogResult.Yes)return;
   await Work(async()=>{
    // The index order matches the separator items added to the combo box.
    var sep=new[]{';',',','\t','|'}[separator.SelectedIndex];
    var names=await Task.Run(()=>SondeoBatchExport.Bundle(dialog.FileName,output,sep,overwrite,cancellation.Token));
    status.Text=T("Exported",names.Length,dir);
   });
  };
  Theme(body);CompleteBatchLayout();
 }
 protected override void Loaded(){
  data=SondeoBatchExport.Datasets(snapshot!);
  // All datasets start checked except situacion.
  foreach(var pair in data){selected[pair.Key]=SondeoBatchExport.DefaultFields(pair.Value).ToHashSet();datasets.Items.Add(new KeyValuePair<string,string>(pair.Key,T("Dataset."+pair.Key)),pair.Key!="situacion");}
  // Setting the index raises SelectedIndexChanged, which fills the field list through ShowFields.
  datasets.SelectedIndex=0;status.Text=T("ExportHint");
 }
 private void Remember(){if(previous is not null)selected[previous]=fields.CheckedItems.Cast<string>().ToHashSet();}
 /// <summary>
 /// Remember must run before previous changes so that the old dataset's ticks are stored under its
 /// own key.
 /// </summary>
 private void ShowFields(){Remember();if(datasets.SelectedItem is not KeyValuePair<string,string>k)return;previous=k.Key;fields.Items.Clear();foreach(DataColumn c in data[previous].Columns)fields.Items.Add(c.ColumnName,selected[previous].Contains(c.ColumnName));}
 /// <summary>
 /// A checked list where a mouse click toggles an item only when it lands on the check glyph.
 /// Keyboard toggling keeps working.
 /// </summary>
 private sealed class GlyphOnlyCheckedListBox:CheckedListBox{
  private bool mouseGesture,checkboxHit;
  protected override void WndProc(ref Message message){
   var msg=message.Msg;
   // These are the Windows left-button down and double-click messages. 0x0202 is left-button up.
   var isMouse=msg is 0x0201 or 0x0203;
   if(isMouse){
    mouseGesture=true;
    // The low and high words of LParam are read as signed client coordinates.
    var x=unchecked((short)(message.LParam.ToInt64()&0xffff));
    var y=unchecked((short)((message.LParam.ToInt64()>>16)&0xffff));
    // The glyph width is 17 pixels at 96 DPI, scaled to the current DPI; at 144 DPI, ceil(25.5)
    // gives 26. The glyph sits at the left, or at the right when RightToLeft is on.
    var index=IndexFromPoint(x,y);var checkbox=(int)Math.Ceiling(17*this.Dpi()/96.0);
    var row=index>=0?GetItemRectangle(index):Rectangle.Empty;
    checkboxHit=index>=0&&row.Contains(x,y)&&(RightToLeft==RightToLeft.Yes?x>=row.Right-checkbox:x<row.Left+checkbox);
   }
   // The finally block clears the gesture on button-up even if base handling throws.
   try{base.WndProc(ref message);}finally{if(msg==0x0202)mouseGesture=false;}
  }
  /// <summary>
  /// A key press ends the mouse gesture so that the space bar still toggles.
  /// </summary>
  protected override void OnKeyDown(KeyEventArgs e){mouseGesture=false;base.OnKeyDown(e);}
  /// <summary>
  /// A mouse toggle outside the glyph is undone by keeping the current value.
  /// </summary>
  protected override void OnItemCheck(ItemCheckEventArgs e){if(mouseGesture&&!checkboxHit)e.NewValue=e.CurrentValue;base.OnItemCheck(e);}
 }
}
