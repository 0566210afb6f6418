/*
 * Shows a dialog with a bold result line at the top, the full message in a read-only scrolling
 * box, and an OK button.
 */
using RMFreeForms;

namespace RecMinPro;

/// <summary>The outcome of a SQL update or delete on a block table: its result line and the full message.</summary>
public sealed class Frm_SQLResultados : Form
{
    public Frm_SQLResultados(bool updating, string sqlMessage, string resultMessage)
    {
        Text = TxtIO.Text(updating ? "BlockSqlUpdateOperation" : "BlockSqlDeleteOperation");
        StartPosition = FormStartPosition.CenterParent;
        ShowInTaskbar = false;
        MinimizeBox = false;
        MaximizeBox = false;
        ClientSize = new(520, 300);
        var result = new Label { Text = resultMessage, Dock = DockStyle.Top, AutoSize = true, Padding = new Padding(12), Font = new Font(Font, FontStyle.Bold) };
        var message = new TextBox { Text = sqlMessage, Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };
        var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
        // The fill box is added first so docking gives it the space left after the top label and
        // bottom button.
        Controls.Add(message);
        Controls.Add(result);
        Controls.Add(ok);
        // OK is both accept and cancel button, so Enter and Escape both close the dialog with
        // DialogResult.OK.
        AcceptButton = ok;
        CancelButton = ok;
    }
}
