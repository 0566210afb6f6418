using MelviLor;

namespace RMFreeForms;

/// <summary>Common high-DPI and scroll-safe layout rules for the drillhole dialogs.</summary>
internal static class DrillholeDialogLayout
{
    internal static void Complete(Form form, Size client, Size minimum)
    {
        int Px(int value) => form.Pixels(value);
        RecMinDpiLayout.Complete(form);
        var work = Screen.FromControl(form).WorkingArea;
        // Each limit is kept inside the working area, so a large scaled size never exceeds a small
        // screen.
        form.MinimumSize = new(Math.Min(Px(minimum.Width), work.Width - 24), Math.Min(Px(minimum.Height), work.Height - 24));
        form.ClientSize = new(Math.Min(Px(client.Width), work.Width - 48), Math.Min(Px(client.Height), work.Height - 80));
    }

    internal static void Status(TableLayoutPanel layout, Label status, int row)
    {
        layout.Controls.Remove(status);
        var scroll = new Panel { Dock = DockStyle.Fill, AutoScroll = true, Margin = Padding.Empty };
        status.AutoSize = true;
        status.AutoEllipsis = false;
        status.Dock = DockStyle.Top;
        scroll.Controls.Add(status);
        layout.Controls.Add(scroll, 0, row);
        // Capping the width at the visible area minus the scrollbar makes long status text wrap
        // and grow downward, scrolling vertically instead of sideways.
        void Resize(object? sender, EventArgs e) => status.MaximumSize = new(Math.Max(
            1, scroll.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - scroll.Pixels(8)), 0);
        scroll.SizeChanged += Resize;
        // Runs once now so the width is already capped before the first resize.
        Resize(null, EventArgs.Empty);
    }

    /// <summary>
    /// Keeps fixed grid columns wide enough for the longest unbreakable header word.
    /// Header text still wraps, but column names are never truncated to one character.
    /// </summary>
    internal static void GridHeaders(DataGridView grid)
    {
        grid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True;
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
        foreach (DataGridViewColumn column in grid.Columns)
        {
            // A header with no words falls back to an empty string, so the minimum is at least 50
            // scaled pixels plus padding.
            column.MinimumWidth = Math.Max(
                grid.Pixels(50),
                column.HeaderText.Split(' ', StringSplitOptions.RemoveEmptyEntries)
                    .DefaultIfEmpty("")
                    .Max(word => TextRenderer.MeasureText(word, grid.Font).Width) + grid.Pixels(12));
        }
    }
}

/// <summary>The drillhole dialogs call 013's RecMinDpiLayout.Pixels as an extension of their controls.</summary>
internal static class DrillholeDialogPixels
{
    internal static int Pixels(this Control control, int value) => RecMinDpiLayout.Pixels(control, value);

    /// <summary>Control.DeviceDpi; Mono's WinForms has none, and there the DPI of the control's graphics is used.</summary>
    internal static int Dpi(this Control control)
    {
        try { return DeviceDpi(control); }
        catch (MissingMethodException) { using var graphics = control.CreateGraphics(); return (int)Math.Round(graphics.DpiX); }
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private static int DeviceDpi(Control control) => control.DeviceDpi;
}
