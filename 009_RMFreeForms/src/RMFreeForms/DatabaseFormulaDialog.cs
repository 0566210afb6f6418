/*
 * Runs a modal editor for a numeric formula over database columns. Only numeric columns are
 * listed, filtered by the search box. Double-clicking a column or pressing Enter inserts it,
 * quoted for the engine. Operation buttons insert or wrap text at the caret. Validate normalizes
 * the text through DatabaseNumericFormula and enables Accept only on success, and any edit
 * disables Accept again. Accepting validates once more, stores the result per engine in the
 * preferences and exposes it as Formula, which the static Edit entry point returns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using MelviLor;
using RMFreeCore.Data;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Localization;
using RMFreeCore.Models;
namespace RMFreeForms
{
public sealed partial class DatabaseFormulaDialog:Form
{
private readonly DbColumnInfo[] schema; private readonly BlockDatabaseType engine; private readonly DatabaseFormulaPreferences preferences; private readonly bool dark;
/// <summary>
/// validated holds the normalized text from the last successful validation; null means Accept stays
/// disabled.
/// </summary>
private readonly TextBox expression,search; private readonly ListBox fields; private readonly Label status,fieldInfo,operationInfo; private readonly Button accept,cancel; private readonly ToolTip tips; private string validated;
public string Formula{get;private set;}
/// <summary>
/// Fields on the left (searchable), the expression with its operation buttons on the right,
/// and Accept enabled only once the formula has been validated.
/// </summary>
public DatabaseFormulaDialog(IEnumerable<DbColumnInfo> fields,BlockDatabaseType engine,string value,bool dark,DatabaseFormulaPreferences preferences){
// A null field list gives an empty schema, and null preferences fall back to the default storage
// file.
schema=(fields??[]).ToArray(); this.engine=engine; this.dark=dark; this.preferences=preferences??new DatabaseFormulaPreferences(); tips=new ToolTip();
Text=T("Title"); StartPosition=FormStartPosition.CenterParent; ShowInTaskbar=false; MinimizeBox=false; MaximizeBox=false; Size=new System.Drawing.Size(Pixels(760),Pixels(460));
search=new TextBox{Dock=DockStyle.Fill,PlaceholderText=T("Search")}; this.fields=new ListBox{Dock=DockStyle.Fill,DisplayMember=nameof(DbColumnInfo.Name),IntegralHeight=false};
expression=new TextBox{Dock=DockStyle.Fill,Multiline=true,ScrollBars=ScrollBars.Vertical,Text=value??""};
status=new Label{Dock=DockStyle.Fill,AutoSize=true}; fieldInfo=new Label{Dock=DockStyle.Fill,AutoSize=true}; operationInfo=new Label{Dock=DockStyle.Fill,AutoSize=true};
accept=new Button{Text=T("Accept"),AutoSize=true,Enabled=false}; cancel=new Button{Text=T("Cancel"),AutoSize=true,DialogResult=DialogResult.Cancel};
var validate=new Button{Text=T("Validate"),AutoSize=true}; var last=new Button{Text=T("Last"),AutoSize=true}; var clear=new Button{Text=T("Clear"),AutoSize=true};
var operations=new FlowLayoutPanel{Dock=DockStyle.Fill,AutoSize=true};
// The symbol and description are copied into per-iteration locals so each button's handlers
// capture their own values.
foreach(var operation in DatabaseNumericFormula.Operations){ var button=new Button{Text=operation.Symbol,AutoSize=true}; string symbol=operation.Symbol,description=T(operation.DescriptionKey); tips.SetToolTip(button,description); button.Click+=(_,_)=>InsertOperation(symbol); button.MouseEnter+=(_,_)=>operationInfo.Text=description; operations.Controls.Add(button); }
var left=new TableLayoutPanel{Dock=DockStyle.Fill,ColumnCount=1,RowCount=3}; left.RowStyles.Add(new RowStyle(SizeType.AutoSize)); left.RowStyles.Add(new RowStyle(SizeType.Percent,100)); left.RowStyles.Add(new RowStyle(SizeType.AutoSize));
left.Controls.Add(search,0,0); left.Controls.Add(this.fields,0,1); left.Controls.Add(fieldInfo,0,2);
var right=new TableLayoutPanel{Dock=DockStyle.Fill,ColumnCount=1,RowCount=4}; right.RowStyles.Add(new RowStyle(SizeType.AutoSize)); right.RowStyles.Add(new RowStyle(SizeType.AutoSize)); right.RowStyles.Add(new RowStyle(SizeType.Percent,100)); right.RowStyles.Add(new RowStyle(SizeType.AutoSize));
right.Controls.Add(operations,0,0); right.Controls.Add(operationInfo,0,1); right.Controls.Add(expression,0,2); right.Controls.Add(status,0,3);
var buttons=new FlowLayoutPanel{Dock=DockStyle.Bottom,AutoSize=true,FlowDirection=FlowDirection.RightToLeft}; buttons.Controls.AddRange(new Control[]{cancel,accept,validate,clear,last});
var body=new TableLayoutPanel{Dock=DockStyle.Fill,ColumnCount=2,Padding=new Padding(Pixels(10))}; body.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,35)); body.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,65)); body.Controls.Add(left,0,0); body.Controls.Add(right,1,0);
Controls.Add(body); Controls.Add(buttons); AcceptButton=accept; CancelButton=cancel;
search.TextChanged+=SearchChanged; this.fields.DoubleClick+=FieldsDoubleClick; this.fields.KeyDown+=FieldsKeyDown; this.fields.SelectedIndexChanged+=FieldsSelectionChanged;
// Any edit discards the validation result, so Accept can never submit text other than what was
// last checked.
validate.Click+=ValidateClick; accept.Click+=AcceptClick; last.Click+=(_,_)=>LoadLast(); clear.Click+=(_,_)=>ClearExpression(); expression.TextChanged+=(_,_)=>{ validated=null; accept.Enabled=false; };
// The hint label is set once up front, showing NoFields when no numeric column matches.
RefreshFields(); FieldsSelectionChanged(this,EventArgs.Empty); WinFormsThemeHelper.ApplyTheme(this,dark);
}
public static string T(string key,params object[] args)=>LocalizationService.T("DatabaseFormula",key,args);
/// <summary>
/// Keeps numeric columns whose name contains the search text, ignoring case, sorted by name; an
/// empty search keeps them all.
/// </summary>
private void RefreshFields(){ fields.DataSource=schema.Where(DatabaseNumericFormula.IsNumeric).Where(c=>c.Name.Contains(search.Text,StringComparison.CurrentCultureIgnoreCase)).OrderBy(c=>c.Name,StringComparer.CurrentCultureIgnoreCase).ToList(); }
/// <summary>
/// Replaces the selection with text and places the caret back characters before its end; inserting
/// "EXP()" with back 1 leaves the caret between the parentheses.
/// </summary>
private void InsertText(string text,int back=0) { int start=expression.SelectionStart; expression.SelectedText=text; expression.SelectionStart=start+text.Length-back; expression.SelectionLength=0; expression.Focus(); }
private void InsertField() { if(fields.SelectedItem is DbColumnInfo c) InsertText(DatabaseNumericFormula.QuoteField(c.Name,engine)); }
/// <summary>
/// EXP and () wrap the current selection: selecting a+b and pressing () gives (a+b) with the caret
/// after it, while an empty selection gives () with the caret inside. A lone ) is inserted bare;
/// every other symbol is padded with spaces, so + becomes " + ".
/// </summary>
private void InsertOperation(string symbol) { if(symbol=="EXP"||symbol=="()") { string s=expression.SelectedText; InsertText((symbol=="EXP"?"EXP":"")+"("+s+")",s.Length==0?1:0); } else InsertText(symbol==")"?")":$" {symbol} "); }
/// <summary>
/// Only ArgumentException is handled here; a Position value in its Data is zero-based and shown
/// one-based, so position 4 is reported as 5. Other exception types propagate to the caller.
/// </summary>
private void ValidateFormula() { validated=null; try { validated=DatabaseNumericFormula.Normalize(expression.Text,schema,engine); status.Text=T("Valid"); status.ForeColor=dark?System.Drawing.Color.LightGreen:System.Drawing.Color.DarkGreen; } catch(ArgumentException ex) { status.Text=ex.Data["Position"] is int p?T("InvalidAt",p+1):T("Invalid"); status.ForeColor=dark?System.Drawing.Color.LightSalmon:System.Drawing.Color.Firebrick; } accept.Enabled=validated!=null; }
/// <summary>
/// Validates again instead of trusting earlier state; a failed save only warns, and the formula is
/// still returned.
/// </summary>
private void AcceptFormula() { ValidateFormula(); if(validated==null) return; if(!preferences.Remember(engine,validated)) MessageBox.Show(this,T("SaveFailed"),Text,MessageBoxButtons.OK,MessageBoxIcon.Warning); Formula=validated; DialogResult=DialogResult.OK; Close(); }
private int Pixels(int value) => RecMinDpiLayout.Pixels(this, value);
protected override void Dispose(bool disposing){ if(disposing) tips.Dispose(); base.Dispose(disposing); }
/// <summary>
/// Wraps the raw handle so the dialog can be parented to any native window; returns null unless the
/// user accepted.
/// </summary>
public static string Edit(IntPtr owner,IEnumerable<DbColumnInfo> fields,BlockDatabaseType engine,string value,bool dark=false) { using var dialog=new DatabaseFormulaDialog(fields,engine,value,dark,null); return dialog.ShowDialog(new Owner(owner))==DialogResult.OK?dialog.Formula:null; }
private sealed class Owner:IWin32Window { private IntPtr handle; public Owner(IntPtr handle){ this.handle=handle; } public IntPtr Handle=>handle; }
private void LoadLast(){
// Shows the formula remembered for this engine, or an empty string if none, which also resets
// validation.
expression.Text=preferences.Last(engine); expression.Focus();
}

private void ClearExpression()
{
expression.Clear(); expression.Focus();
}

private void SearchChanged(object sender, EventArgs e){
RefreshFields();
}

private void FieldsDoubleClick(object sender,EventArgs e){
InsertField();
}

private void FieldsKeyDown(object sender,KeyEventArgs e){
// SuppressKeyPress keeps the Return from being processed further as a key press after the field is
// inserted.
if(e.KeyCode==Keys.Return) { InsertField(); e.SuppressKeyPress=true; }
}

private void FieldsSelectionChanged(object sender,EventArgs e){
// The type label comes from the BlockDatabase resources under "Type" followed by the column's
// value kind.
fieldInfo.Text=fields.SelectedItem is DbColumnInfo c?T("FieldHint",c.Name,LocalizationService.T("BlockDatabase","Type"+DatabaseFieldValue.Kind(c))):T("NoFields");
}

private void ValidateClick(object sender,EventArgs e){
ValidateFormula();
}

private void AcceptClick(object sender,EventArgs e){
AcceptFormula();
}
}}
