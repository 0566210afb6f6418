using System.Drawing;
using RMFreeCore.Localization;
using RMFreeForms;

namespace RecMin.Tests;

public class TechnicalPrintTests
{
    [Fact(Skip = "Drives Mono's save dialog: passes alone, can hang in the whole suite under Mono (to be looked at)")]
    public void ThreeDCaptureIsSavedAsAPngPage()
    {
        var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rm009print" + Guid.NewGuid().ToString("N"))).FullName;
        var png = Path.Combine(folder, "page.png");
        var sizes = new List<Size>();
        // As 015 passes its 3D view: a capture function asked for the size the page needs.
        using var form = new TechnicalPrintForm((w, h) => { sizes.Add(new Size(w, h)); var b = new Bitmap(w, h); using (var g = Graphics.FromImage(b)) g.Clear(Color.Red); return b; }, Path.Combine(folder, "print.xml"));
        using var timer = new System.Windows.Forms.Timer { Interval = 200 };
        bool clicked = false;
        timer.Tick += (_, _) =>
        {
            var dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != form && f.Visible);
            if (!clicked)
            {
                clicked = true;
                var button = FormsDialogTests.All(form).OfType<Button>().First(b => b.Text == LocalizationService.T("TechnicalPrint", "SavePng"));
                // Clicked outside the tick, so the timer keeps ticking while the save dialog is open.
                form.BeginInvoke(new Action(button.PerformClick));
                return;
            }
            if (dialog is null) { if (File.Exists(png)) { timer.Stop(); form.Close(); } return; }
            var controls = FormsDialogTests.All(dialog).ToList();
            controls.OfType<ComboBox>().First(c => c.Text == "RecMin_3D").Text = png;
            controls.OfType<Button>().First(b => b.Text.Replace("&", "") == "Save").PerformClick();
        };
        timer.Start();
        form.ShowDialog();

        Assert.NotEmpty(sizes);
        using var saved = new Bitmap(png);
        Assert.True(saved.Width > 0);
        Assert.Equal(Color.Red.ToArgb(), saved.GetPixel(saved.Width / 2, saved.Height / 2).ToArgb());
        Directory.Delete(folder, true);
    }
}
