/*
 * Base dialog for batch editing the records whose ids it receives. When first shown it loads a
 * snapshot of them on a background task and hands it to derived forms through Loaded; those forms
 * can save it with Commit. Work runs each async step one at a time and shows progress,
 * cancellation or errors in the status row. Closing while busy cancels the shared token and closes
 * once the work ends. Closing with changed rows not yet saved asks for confirmation.
 */
using RMFreeCore.Geometry;
using RMFreeCore.Localization;
using RMFreeCore.Models;
using RMFreeCore.Data.Factory;
using MelviLor;

namespace RMFreeForms;

public class SondeoBatchForm : Form
{
    protected readonly SondeoDataSourceContext source;
    /// <summary>
    /// Duplicates are removed, so {3,3,5} becomes {3,5}, and the scope line reports a count of 2.
    /// </summary>
    protected readonly int[] ids;
    protected readonly bool dark;
    protected SondeoBatchSnapshot snapshot;
    protected bool busy;
    /// <summary>
    /// Set only after a successful Commit, so closing then needs neither cancellation nor the
    /// discard prompt.
    /// </summary>
    protected bool committedDraft;
    /// <summary>
    /// Records a close attempted during Work; Work's finally calls Close again once the task ends.
    /// </summary>
    private bool closeRequested;
    private bool layoutCompleted;
    public bool Saved { get; protected set; }
    public SondeoBatchSnapshot ResultSnapshot => snapshot;
    public static string T(string key, params object[] args)
    {
        // Scopes are tried in order. A result equal to "[scope.key]" counts as missing, and the
        // key itself is returned unformatted if no scope has it. Arguments are formatted with the
        // current culture only when given.
        foreach(string scope in new[]{"SondeoBatch","SondeoSurveyEdit","SondeoCatalog"}){string value=LocalizationService.T(scope,key);if(value!=$"[{scope}.{key}]")return args.Length==0?value:string.Format(System.Globalization.CultureInfo.CurrentCulture,value,args);}
        return key;
    }
    protected readonly Panel body=new(){ Dock=DockStyle.Fill, Padding=new Padding(16) };
    protected readonly FlowLayoutPanel tools=new(){ Dock=DockStyle.Top, AutoSize=true, WrapContents=true, Padding=new Padding(0,0,0,8) };
    protected readonly Button apply=new(){ AutoSize=true, MinimumSize=new Size(160,34) };
    protected readonly Label status=new(){ Dock=DockStyle.Fill, AutoSize=false, TextAlign=ContentAlignment.MiddleLeft };
    protected readonly Button close=new(){ AutoSize=true, MinimumSize=new Size(100,34), CausesValidation=false };
    protected readonly CancellationTokenSource cancellation=new();
    public SondeoBatchForm(SondeoDataSourceContext context,IEnumerable<int> selected,bool darkMode,string title,bool allAssociated=false)
    {
        source=context.Clone();ids=selected.Distinct().ToArray();dark=darkMode;
        AutoScaleMode = AutoScaleMode.None;
        Text=T(title);Font=new("Segoe UI",10);
        ClientSize=new(1060,700);MinimumSize=new(800,570);
        Padding=new(20);StartPosition=FormStartPosition.CenterParent;ShowInTaskbar=false;

        var shell=new TableLayoutPanel{Dock=DockStyle.Fill,ColumnCount=1,RowCount=4};
        shell.ColumnStyles.Add(new(SizeType.Percent,100));
        shell.RowStyles.Add(new(SizeType.Absolute,86));shell.RowStyles.Add(new(SizeType.Percent,100));shell.RowStyles.Add(new(SizeType.Absolute,54));shell.RowStyles.Add(new(SizeType.Absolute,48));
        var heading=new Label{Dock=DockStyle.Fill,AutoSize=true,Text=T(title),Font=new("Segoe UI",20,FontStyle.Bold)};
        var detail=new Label{Dock=DockStyle.Fill,AutoSize=true,Text=T("Scope",ids.Length,context.Deposit?.Nombre??""),Padding=new(0,6,0,0)};
        var headingPanel=new TableLayoutPanel{Dock=DockStyle.Fill,AutoSize=true,AutoSizeMode=AutoSizeMode.GrowAndShrink,ColumnCount=1};headingPanel.ColumnStyles.Add(new(SizeType.Percent,100));headingPanel.RowStyles.Add(new(SizeType.AutoSize));headingPanel.RowStyles.Add(new(SizeType.AutoSize));headingPanel.Controls.Add(heading,0,0);headingPanel.Controls.Add(detail,0,1);
        shell.RowStyles[0].SizeType=SizeType.AutoSize;shell.Controls.Add(headingPanel,0,0);shell.Controls.Add(body,0,1);shell.Controls.Add(status,0,2);
        var buttons=new FlowLayoutPanel{Dock=DockStyle.Fill,AutoSize=true,AutoSizeMode=AutoSizeMode.GrowAndShrink,FlowDirection=FlowDirection.RightToLeft};
        shell.RowStyles[3].SizeType=SizeType.AutoSize;close.Text=T("Close");apply.Text=T("Save");buttons.Controls.Add(close);buttons.Controls.Add(apply);shell.Controls.Add(buttons,0,3);Controls.Add(shell);
        close.Click+=(_,_)=>Close();
        // The load runs on the thread pool, but Loaded runs after the await, back on the UI
        // thread. Because it runs inside Work, its exceptions also reach the status row.
        DrillholeDialogLayout.Status(shell,status,2);Shown+=async(_,_)=>await Work(async()=>{snapshot=await Task.Run(()=>SondeoBatchService.Load(source,ids,allAssociated,cancellation.Token));Loaded();});
        // While busy, the close is blocked and the token cancelled. The repeat Close from Work
        // then finds closeRequested set and skips the prompt. The prompt defaults to No. Theme
        // runs after the layout is built so it reaches every control, and the Save colours are set
        // afterwards so they override it.
        FormClosing+=(_,e)=>{if(busy&&!committedDraft){closeRequested=true;cancellation.Cancel();e.Cancel=true;status.Text=T("Canceling");return;}if(!busy&&!closeRequested&&!committedDraft&&snapshot?.ChangedRows>0&&MessageBox.Show(this,T("DiscardDraft"),Text,MessageBoxButtons.YesNo,MessageBoxIcon.Question,MessageBoxDefaultButton.Button2)!=DialogResult.Yes)e.Cancel=true;};FormClosed+=(_,_)=>cancellation.Dispose();Theme(this);apply.BackColor=Color.FromArgb(37,99,235);apply.ForeColor=Color.White;
    }
    protected virtual void Loaded(){}
    protected void CompleteBatchLayout()
    {
        // One-shot guard, so later calls are ignored.
        if(layoutCompleted) return;layoutCompleted=true;DrillholeDialogLayout.Complete(this,ClientSize,MinimumSize);
    }
    protected async Task Work(Func<Task> work)
    {
        // A call made while another is running is dropped, not queued.
        if(busy)return;busy=true;body.Enabled=false;apply.Enabled=false;UseWaitCursor=true;status.Text=T("Working");
        // Save stays disabled until a snapshot exists. Exception messages also pass through T, so
        // a message that matches a key is translated.
        try{await work();}catch(OperationCanceledException){status.Text=T("Canceled");}catch(Exception exc){status.Text=T("Failed",T(exc.Message));}finally{if(!IsDisposed){body.Enabled=true;apply.Enabled=snapshot!=null;UseWaitCursor=false;}busy=false;if(!IsDisposed&&closeRequested)Close();}
    }
    protected async Task Commit()
    {
        // If Save throws, Saved and committedDraft stay unset, so the discard prompt still
        // applies.
        if(snapshot is null)return;await Task.Run(()=>SondeoBatchService.Save(snapshot,cancellation.Token));Saved=true;committedDraft=true;status.Text=T("Saved");
    }
    protected void Theme(Control control)
    {
        Color paper=dark?Color.FromArgb(23,30,40):Color.FromArgb(242,245,250),surface=dark?Color.FromArgb(34,45,59):Color.White,text=dark?Color.FromArgb(230,237,245):Color.FromArgb(30,41,59);
        // The body and input-like controls get the surface colour, and everything else gets the
        // paper colour.
        control.BackColor=control==body||control is DataGridView||control is TextBoxBase||control is ComboBox||control is ListBox||control is NumericUpDown?surface:paper;control.ForeColor=text;
        if(control is Button b){b.FlatStyle=FlatStyle.Flat;b.FlatAppearance.BorderColor=dark?Color.FromArgb(66,82,105):Color.FromArgb(211,221,234);b.Padding=new(10,3,10,3);}
        if(control is DataGridView g){g.BackgroundColor=surface;g.BorderStyle=BorderStyle.None;g.EnableHeadersVisualStyles=false;g.ColumnHeadersDefaultCellStyle.BackColor=paper;g.ColumnHeadersDefaultCellStyle.ForeColor=text;g.ColumnHeadersHeight=34;g.RowTemplate.Height=28;g.DefaultCellStyle.BackColor=surface;g.DefaultCellStyle.ForeColor=text;g.DefaultCellStyle.SelectionBackColor=Color.FromArgb(37,99,235);g.DefaultCellStyle.SelectionForeColor=Color.White;g.GridColor=dark?Color.FromArgb(55,70,90):Color.FromArgb(227,233,242);}
        // The recursion only covers controls present now; controls added later need their own
        // call, as Tool does.
        foreach(Control child in control.Controls)Theme(child);
    }
    protected Button Tool(string key,EventHandler action)
    {
        var button=new Button{Text=T(key),AutoSize=true,Height=34,Margin=new(0,2,8,4)};button.Click+=action;Theme(button);return button;
    }
    protected Label Hint(string key)
    {
        var label=new Label{Text=T(key),AutoSize=true,Margin=new(0,8,0,12)};
        // Example: body width 600, minus padding 32, scrollbar 17 and 8 scaled pixels (8 at 100%),
        // gives 543. Math.Max keeps the width at least 1, and a height of 0 leaves height
        // unbounded.
        void wrap()=>label.MaximumSize=new(Math.Max(1,body.ClientSize.Width-body.Padding.Horizontal-SystemInformation.VerticalScrollBarWidth-RecMinDpiLayout.Pixels(this,8)),0);
        body.ClientSizeChanged+=(_,_)=>wrap();
        wrap();
        return label;
    }
    protected static DataGridView Grid(bool readOnly=true)=>new()
    {Dock=DockStyle.Fill,ReadOnly=readOnly,AllowUserToAddRows=false,AllowUserToDeleteRows=false,RowHeadersVisible=false,AutoSizeColumnsMode=DataGridViewAutoSizeColumnsMode.DisplayedCells,SelectionMode=DataGridViewSelectionMode.FullRowSelect,MultiSelect=false};
    protected static void Field(TableLayoutPanel table,int row,string caption,Control input)
    {
        // Call it once per row, starting at 0 and counting up. Each call sets RowCount and appends
        // one style, so row indexes and styles only line up in that order.
        table.RowCount=row+1;table.RowStyles.Add(new(SizeType.Absolute,44));table.Controls.Add(new Label{Text=caption,Dock=DockStyle.Fill,TextAlign=ContentAlignment.MiddleLeft},0,row);input.Dock=DockStyle.Fill;input.Margin=new(8,6,8,6);table.Controls.Add(input,1,row);
    }
}
