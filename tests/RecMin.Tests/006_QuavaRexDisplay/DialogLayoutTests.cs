/*
 * Checks that DialogLayout.Begin holds back automatic scaling until the form loads. After load the
 * form is DPI-scaled and fitted to the screen's working area, with its size, minimum size and
 * position kept inside.
 */
using QuavaRex.Display;

namespace RecMin.Tests;

public class DialogLayoutTests
{
    [Fact]
    public void BegunFormIsScaledAndFittedToTheScreenWhenItLoads()
    {
        // Size, minimum size and position are all far beyond any screen, so fitting must shrink
        // the form, lower the minimum and move it back.
        using var form = new Form
        {
            StartPosition = FormStartPosition.Manual,
            Location = new Point(20000, 20000),
            Size = new Size(20000, 20000),
            MinimumSize = new Size(15000, 15000),
            ShowInTaskbar = false,
        };
        var button = new Button { Bounds = new Rectangle(10, 20, 75, 23) };
        form.Controls.Add(button);

        DialogLayout.Begin(form);
        // Begin switches scaling off so that nothing is scaled before load.
        Assert.Equal(AutoScaleMode.None, form.AutoScaleMode);

        form.Show();
        // DoEvents pumps the queued messages so that the load-time layout runs before the checks.
        Application.DoEvents();

        // The scale factor is the form's scaling dimension over the 96 DPI baseline.
        var scale = form.AutoScaleDimensions.Width / 96f;
        var screen = Screen.FromControl(form).WorkingArea;
        Assert.Equal(AutoScaleMode.Dpi, form.AutoScaleMode);
        Assert.True(scale > 0);
        // The 75 px button is scaled once, by the same factor.
        Assert.Equal((int)Math.Round(75 * scale), button.Width);
        Assert.True(form.Width <= screen.Width && form.Height <= screen.Height);
        Assert.True(form.MinimumSize.Width <= screen.Width && form.MinimumSize.Height <= screen.Height);
        Assert.True(form.Left >= screen.Left && form.Right <= screen.Right && form.Top >= screen.Top && form.Bottom <= screen.Bottom);
        Assert.True(DialogLayout.CompleteIfRuntime(form));
        form.Close();
    }
}
