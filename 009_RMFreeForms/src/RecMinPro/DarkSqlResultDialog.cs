using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using RMFreeForms;

namespace RecMinPro;

/// <summary>
/// The dark theme's SQL update or delete on a block table: the condition (the context's WHERE text), for an
/// update the field and its new value or expression, the count of matching blocks, the write and its result.
/// Closes with OK once something was written, so the caller rereads the table.
/// </summary>
public sealed class DarkSqlResultDialog : Form
{
    readonly bool _updating;
    readonly BlockDatabaseUpdater _updater;
    readonly BlockDataSourceContext _context;
    readonly TextBox _sql = new() { Dock = DockStyle.Fill, Multiline = true, ScrollBars = ScrollBars.Vertical };
    readonly ComboBox _field = new() { Dock = DockStyle.Top, DropDownStyle = ComboBoxStyle.DropDownList, DisplayMember = nameof(DbColumnInfo.Name) };
    readonly TextBox _value = new() { Dock = DockStyle.Top };
    readonly Label _result = new() { Dock = DockStyle.Bottom, AutoSize = true, Padding = new Padding(6), Font = new Font(SystemFonts.DefaultFont, FontStyle.Bold) };
    readonly Button _run = new() { Dock = DockStyle.Bottom };
    bool _written;

    public DarkSqlResultDialog(bool updating, BlockDatabaseUpdater sqlUpdater, BlockDataSourceContext context)
    {
        _updating = updating;
        _updater = sqlUpdater;
        _context = context;
        Text = _run.Text = TxtIO.Text(updating ? "BlockSqlUpdateOperation" : "BlockSqlDeleteOperation");
        StartPosition = FormStartPosition.CenterParent;
        ShowInTaskbar = MinimizeBox = MaximizeBox = false;
        ClientSize = new(520, 320);
        _sql.Text = context.WhereClause ?? "";
        Controls.Add(_sql);
        if (updating)
        {
            _field.DataSource = sqlUpdater.ReadFields(context).Where(BlockDatabaseUpdater.CanUpdateSqlField).ToList();
            Controls.Add(_value);
            Controls.Add(_field);
        }
        Controls.Add(_result);
        Controls.Add(_run);
        _run.Click += async (_, _) => await RunAsync();
        RMFreeForms.WinFormsThemeHelper.ApplyTheme(this, true);
    }

    /// <summary>Counts, checks and writes as Frm_blk_select does; each refusal is shown in the result line.</summary>
    async Task RunAsync()
    {
        string sql = _sql.Text, text = _value.Text, expression = text.Trim();
        var field = _field.SelectedItem as DbColumnInfo;
        _run.Enabled = false;
        try
        {
            if (_updating && field == null) { _result.Text = TxtIO.Text("BlockSqlSelectModelField"); return; }
            if (await Task.Run(() => _updater.CountSqlMatches(_context, sql)) == 0) { _result.Text = TxtIO.Text("BlockSqlNoMatches"); return; }
            if (_updating && (string.IsNullOrWhiteSpace(expression) ? _updater.ValidateValue(field!, text) : _updater.ValidateExpression(field!, expression)) is { Length: > 0 } refused)
            {
                _result.Text = refused;
                return;
            }
            var result = await Task.Run(() => !_updating ? _updater.DeleteSql(_context, sql)
                : string.IsNullOrWhiteSpace(expression) ? _updater.UpdateSqlField(_context, sql, field!, text)
                : _updater.UpdateSqlFieldExpression(_context, sql, field!, expression));
            _written = true;
            _result.Text = TxtIO.Format("BlockSqlExecutedMessage", Text) + " (" + TxtIO.Format("BlockSqlRowsMessage", result.Message) + ")";
        }
        catch (Exception ex) when (ex is ArgumentException or InvalidOperationException or System.Data.Common.DbException or BlockDatabaseDeleteException)
        {
            _result.Text = ex.Message;
        }
        finally { _run.Enabled = true; }
    }

    protected override void OnFormClosing(FormClosingEventArgs e)
    {
        DialogResult = _written ? DialogResult.OK : DialogResult.Cancel;
        base.OnFormClosing(e);
    }
}
