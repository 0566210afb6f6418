using System.Drawing;
using RMFreeCore.Localization;
using RMFreeForms;

namespace RecMin.Tests;

[Trait("Process", "009Dialogs")] // run in a test process of their own (see .ci/run)
public class TechnicalPrintTests
{
    [Fact]
    public void ThreeDCaptureIsSavedAsAPngPage()
    {
        using var ui = ModalDriver.OnThisThread(); // before the dialog is made: its constructor may already await
        var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rm009print" + Guid.NewGuid().ToString("N"))).FullName;
        var png = Path.Combine(folder, "page.png");
        var sizes = new List<Size>();
        // As 015 passes its 3D view: a capture function asked for the size the page needs.
        using var form = new TechnicalPrintForm((w, h) => { sizes.Add(new Size(w, h)); var b = new Bitmap(w, h); using (var g = Graphics.FromImage(b)) g.Clear(Color.Red); return b; }, Path.Combine(folder, "print.xml"));
        bool clicked = false;
        ModalDriver.Run(() => form.ShowDialog(), () =>
        {
            if (!clicked)
            {
                clicked = true;
                ModalDriver.Click(FormsDialogTests.All(form).OfType<Button>().First(b => b.Text == LocalizationService.T("TechnicalPrint", "SavePng")));
                return false;
            }
            // Mono's save dialog: its file name box holds the suggested name until the path is typed.
            var save = Application.OpenForms.Cast<Form>().Where(f => f != form && f.Visible && !f.InvokeRequired).SelectMany(FormsDialogTests.All).ToList();
            if (save.OfType<ComboBox>().FirstOrDefault(c => c.Text == "RecMin_3D") is { } name)
            {
                name.Text = png;
                save.OfType<Button>().First(b => b.Text.Replace("&", "") == "Save").PerformClick();
                return false;
            }
            if (!File.Exists(png)) return false;
            form.Close();
            return true;
        });

        Assert.NotEmpty(sizes);
        using var saved = new Bitmap(png);
        Assert.True(saved.Width > 0);
        Assert.Equal(Color.Red.ToArgb(), saved.GetPixel(saved.Width / 2, saved.Height / 2).ToArgb());
        Directory.Delete(folder, true);
    }
}
