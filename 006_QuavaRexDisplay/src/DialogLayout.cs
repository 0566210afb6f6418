/*
 * Scales a WinForms form and its controls once by the ratio of the form's DPI to 96, then keeps
 * the form inside its screen's working area. Begin registers a form and defers the scaling to its
 * Load event, while CompleteIfRuntime runs it earlier, but only for registered forms. A per-form
 * flag in a weak table makes every later call to Complete do nothing.
 */
namespace QuavaRex.Display;

using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;

public static class DialogLayout {
    public static bool CompleteIfRuntime(Form form) {

        // Only forms passed to Begin are in the table; Complete on its own would add any form it
        // is given.
        if (!States.TryGetValue(form, out _))
            return false;

        Complete(form);

        return true;
    }

    public static void Begin(Form form) {
        if (States.TryGetValue(form, out _))
            return;

        States.Add(form, new State());

        form.AutoScaleMode = AutoScaleMode.None;
        // Scaling waits until Load.
        form.Load += (_, _) => Complete(form);
    }

    public static void Fit(Form form) {

        var workingArea = Screen.FromControl(form).WorkingArea;

        form.MinimumSize = new Size(
            Math.Min(form.MinimumSize.Width, workingArea.Width),
            Math.Min(form.MinimumSize.Height, workingArea.Height));

        form.Size = new Size(Math.Min(form.Width, workingArea.Width), Math.Min(form.Height, workingArea.Height));

        if (form.StartPosition is FormStartPosition.Manual)
            form.Location = new Point(
                Math.Clamp(form.Left, workingArea.Left, Math.Max(workingArea.Left, workingArea.Right - form.Width)),
                Math.Clamp(form.Top, workingArea.Top, Math.Max(workingArea.Top, workingArea.Bottom - form.Height)));
    }

    public static void Complete(Form form) {

        var state = States.GetOrCreateValue(form);

        if (state.Done)
            return;

        // The flag is set before any scaling, so a second call never scales the form twice. An
        // example is the Load handler running after CompleteIfRuntime.
        state.Done = true;

        var dpi = Dpi(form);
        var scale = dpi / 96f;
        // Size and minimum size are read before Scale runs. They are then scaled with Ceiling, so
        // 300 px at 120 DPI (scale 1.25) becomes 375.
        var size = form.Size;
        var minimumSize = form.MinimumSize;

        form.AutoScaleMode = AutoScaleMode.None;

        Scale(form, scale);

        form.MinimumSize = new Size((int)Math.Ceiling(minimumSize.Width * scale), (int)Math.Ceiling(minimumSize.Height * scale));
        form.Size = new Size((int)Math.Ceiling(size.Width * scale), (int)Math.Ceiling(size.Height * scale));
        form.AutoScaleDimensions = new SizeF(dpi, dpi);
        form.AutoScaleMode = AutoScaleMode.Dpi;

        Fit(form);
    }

    private static readonly ConditionalWeakTable<Form, State> States = new();

    [SuppressMessage("Performance", "CA1812:Avoid uninstantiated internal classes", Justification = "It is instantiated")]
    private sealed class State {
        public bool Done;
    }

    // Mono's WinForms has no Control.DeviceDpi; there the DPI of the form's graphics is used.
    private static float Dpi(Form form) {
        // Calling through a non-inlined method makes a missing DeviceDpi member fail when that
        // call is made inside this try.
        try { return DeviceDpi(form); }
        catch (MissingMethodException) { using var graphics = form.CreateGraphics(); return graphics.DpiX; }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static int DeviceDpi(Form form) => form.DeviceDpi;

    private static void Scale(Control c, float scale) {

        // Math.Round rounds halves to even, so 23 at scale 1.5 (34.5) becomes 34.
        int P(int p) => (int)Math.Round(p * scale);

        Padding Pad(Padding p) => new(P(p.Left), P(p.Top), P(p.Right), P(p.Bottom));

        c.SuspendLayout();

        var bounds = c.Bounds;

        c.Padding = Pad(c.Padding);
        c.Margin = Pad(c.Margin);

        // The form itself is skipped because Complete sizes it.
        if (c is not Form) {
            c.MinimumSize = new(P(c.MinimumSize.Width), P(c.MinimumSize.Height));
            c.MaximumSize = new(P(c.MaximumSize.Width), P(c.MaximumSize.Height));

            // Only the dimension that the docking edge leaves free is scaled. Fill-docked and
            // auto-sized controls are left to their parent or their content.
            if (!c.AutoSize)
                switch (c.Dock) {
                    case DockStyle.Top or DockStyle.Bottom:
                        c.Height = P(bounds.Height);
                        break;
                    case DockStyle.None:
                        c.Bounds = new(P(bounds.X), P(bounds.Y), P(bounds.Width), P(bounds.Height));
                        break;
                    case DockStyle.Left or DockStyle.Right:
                        c.Width = P(bounds.Width);
                        break;
                    default:
                        break;
                }
        }

        if (c is TableLayoutPanel tableLayoutPanel) {
            foreach (RowStyle row in tableLayoutPanel.RowStyles)
                if (row.SizeType is SizeType.Absolute)
                    row.Height *= scale;

            foreach (ColumnStyle column in tableLayoutPanel.ColumnStyles)
                if (column.SizeType is SizeType.Absolute)
                    column.Width *= scale;
        }

        if (c is DataGridView dataGridView) {
            dataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridView.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders;
            // A row is never shorter than the font height plus 6 scaled pixels.
            dataGridView.RowTemplate.Height = Math.Max(P(dataGridView.RowTemplate.Height), dataGridView.Font.Height + P(6));
        }

        // The children of these composite controls are not visited.
        if (c is not (DataGridView or UpDownBase or ComboBox))
            foreach (Control child in c.Controls)
                Scale(child, scale);

        c.ResumeLayout(true);
    }
}
