/*
 * Helpers that give the legend dialogs a common look. Card and Shell wrap caller-supplied
 * controls, forcing them to fill their slot with zero margin. Shell stacks a localized header, the
 * content and a footer in one column. Apply runs the shared form style first and then adjusts
 * buttons and grids across the whole control tree.
 */
using System.Windows.Forms;
using MelviLor;

namespace RMFreeForms;

static class LegendWorkspace
{
    /// <summary>
    /// Looks the key up in the "LegendWorkspace" section of the localization service.
    /// </summary>
    internal static string T(string key) => RMFreeCore.Localization.LocalizationService.T("LegendWorkspace", key);

    internal static MelviLor.RecMinCardPanel Card(Control content, Padding? margin = null)
    {
        // The caller's margin is used when given; otherwise the card sits flush with zero margin,
        // and the content always gets 14 pixels of inner padding.
        var panel = new MelviLor.RecMinCardPanel { Dock = DockStyle.Fill, Margin = margin ?? new Padding(0), Padding = new Padding(14) };
        content.Dock = DockStyle.Fill;
        content.Margin = new Padding(0);
        panel.Controls.Add(content);
        return panel;
    }

    internal static TableLayoutPanel Shell(Form form, string intro, Control content, Control footer)
    {
        // Three rows: the header and footer size to their contents, and the middle row takes all
        // remaining height.
        var shell = new TableLayoutPanel { Dock = DockStyle.Fill, Padding = new Padding(20), ColumnCount = 1, RowCount = 3 };
        shell.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
        shell.RowStyles.Add(new RowStyle(SizeType.AutoSize));
        shell.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
        shell.RowStyles.Add(new RowStyle(SizeType.AutoSize));

        var header = new TableLayoutPanel { AutoSize = true, Dock = DockStyle.Fill, ColumnCount = 1, Margin = new Padding(0, 0, 0, 16) };
        var title = new Label { Text = form.Text, AutoSize = true, Font = new Font(form.Font.FontFamily, 18, FontStyle.Bold), Margin = new Padding(0, 0, 0, 6) };
        // "ImportIntro" is the one intro key read from the "LegendEditor" section as "ImportHint";
        // any other key goes through T.
        var hint = new Label { Text = intro == "ImportIntro" ? RMFreeCore.Localization.LocalizationService.T("LegendEditor", "ImportHint") : T(intro), AutoSize = true, Margin = new Padding(0) };
        header.Controls.Add(title);
        header.Controls.Add(hint);
        void FitHeader()
        {
            // Caps both labels at the client width minus 48 so the AutoSize labels wrap instead of
            // widening the form. For example, an 800-pixel client gives 752, while a 200-pixel
            // client still gives the 300 floor.
            int available = Math.Max(300, form.ClientSize.Width - 48);
            title.MaximumSize = new Size(available, 0);
            hint.MaximumSize = new Size(available, 0);
        }
        // Hooked to Resize and also run once now, so the cap is correct before the first resize.
        form.Resize += (_, _) => FitHeader();
        FitHeader();
        shell.Controls.Add(header, 0, 0);

        content.Dock = DockStyle.Fill;
        content.Margin = new Padding(0);
        shell.Controls.Add(content, 0, 1);

        footer.Dock = DockStyle.Fill;
        footer.Margin = new Padding(0, 14, 0, 0);
        shell.Controls.Add(footer, 0, 2);
        return shell;
    }

    internal static void Apply(Form form, bool dark, params Control[] preserve)
    {
        // The shared style runs first, so the button and grid settings below override whatever it
        // set for those properties.
        RecMinFormStyle.Apply(form, dark, preserve);
        Visit(form);

        void Visit(Control control)
        {
            if (control is Button button)
            {
                // Keeps a larger existing minimum width: 120 stays 120, while 60 becomes 90. The
                // height is always forced to 36.
                button.MinimumSize = new Size(Math.Max(90, button.MinimumSize.Width), 36);
                button.Padding = new Padding(12, 6, 12, 6);
            }
            if (control is DataGridView grid)
            {
                grid.BorderStyle = BorderStyle.None;
                grid.ColumnHeadersHeight = 34;
                grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
                // Header selection colors are set equal to the normal colors, so clicking a cell
                // does not highlight its column header.
                grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = grid.ColumnHeadersDefaultCellStyle.BackColor;
                grid.ColumnHeadersDefaultCellStyle.SelectionForeColor = grid.ColumnHeadersDefaultCellStyle.ForeColor;
                grid.GridColor = dark ? Color.FromArgb(87, 89, 81) : Color.FromArgb(212, 210, 204);
                // Returning here means controls inside a grid are not visited.
                return;
            }
            foreach (Control child in control.Controls) Visit(child);
        }
    }
}
