/*
 * Checks the login form against the local API server and the identity hooks that Start installs,
 * so that Saved holds only what the form stored. It then calls the connection service directly,
 * and finally imports preference files, reading back what the settings provider wrote.
 */
using System.Net.Http;
using System.Windows.Forms;
using System.Xml.Linq;
using OreControl;
using OreControl.Models;
using RMFreeCore.Common;
using OreControl.Services;
using static RecMin.Tests.OreControlSession;

namespace RecMin.Tests;

[Collection("OreControl")]
public class OreControlLoginTests
{
    [Fact]
    public void LoginRefusesAWrongPasswordAndSavesTheIdentityThatIsReadBack()
    {
        Start();
        using (var login = new FrmApiLogin())
        {
            login.Show();
            // The spaces around the user name are trimmed before the name is saved.
            Field<TextBox>(login, "txtUser").Text = " jefe@mina.test ";
            Field<TextBox>(login, "txtPassword").Text = "mala";
            Field<Button>(login, "btnTest").PerformClick();
            // A wrong password makes the test button raise one message box, which Start's timer
            // closes and records, and nothing is saved.
            Pump(() => Boxes.Count == 1);
            Assert.Null(Saved);

            Field<TextBox>(login, "txtPassword").Text = "";
            Field<Button>(login, "btnAceptar").PerformClick();
            Pump(() => Boxes.Count == 2);
            Assert.Null(Saved);
            // An empty password raises a second box and leaves DialogResult at None, so the form
            // stays open.
            Assert.Equal(DialogResult.None, login.DialogResult);

            Field<TextBox>(login, "txtPassword").Text = "s3creta";
            Field<Button>(login, "btnAceptar").PerformClick();
            // With the right password, accepting sets the result and saves the identity before
            // PerformClick returns, with no pumping needed.
            Assert.Equal(DialogResult.OK, login.DialogResult);
            Assert.Equal("jefe@mina.test", Saved!.Email);
        }
        using (var again = new FrmApiLogin())
        {
            // A new form fills its fields from the stored identity, which it reads through
            // ApiIdentity.Read.
            Assert.Equal("jefe@mina.test", Field<TextBox>(again, "txtUser").Text);
            Assert.Equal("s3creta", Field<TextBox>(again, "txtPassword").Text);
        }

        // What Probar asks: the stand-in refuses the wrong password and opens only the user's work.
        static AppConnection Connect(string password, int work = 0) =>
            Task.Run(() => new ApiService { SelectedWorkId = work }.ConnectAsync(new AppUser { Email = "jefe@mina.test", Password = password })).GetAwaiter().GetResult();
        Assert.Throws<HttpRequestException>(() => Connect("mala"));
        Assert.Throws<InvalidOperationException>(() => Connect("s3creta", 8));
        // When no work is chosen, the connection takes the user's own work, 7, while asking for
        // work 8 is refused.
        Assert.Equal(7, Connect("s3creta").WorkId);
    }

    [Fact]
    public void ImportPreferencesKeepsOnlyValuesInRangeAndBlanksTheCredentials()
    {
        Start();
        static XDocument Config(params (string Name, string Value)[] settings) => new(new XElement("settings",
            settings.Select(s => new XElement("setting", new XAttribute("name", s.Name), new XElement("value", s.Value)))));
        // What the settings provider saved, read from its file.
        static string Saved(string name) => XDocument.Load(Path.Combine(RecMinUserStorage.Default.SettingsDirectory, "OreControl", "user.config"))
            .Descendants("setting").Single(s => (string)s.Attribute("name")! == name).Element("value")!.Value;

        ApiIdentity.ImportPreferences(Config(("GridBorderStyle", "1"), ("SizeDGV", "12"), ("GridColorMode", "1"), ("Avisos", "False"), ("ApiUser", "viejo")));
        // The in-range values are written, and the user name is blanked even though the file gave
        // one.
        Assert.Equal(("1", "12", "1", "False", ""), (Saved("GridBorderStyle"), Saved("SizeDGV"), Saved("GridColorMode"), Saved("Avisos"), Saved("ApiUser")));

        ApiIdentity.ImportPreferences(Config(("GridBorderStyle", "99"), ("SizeDGV", "80"), ("GridColorMode", "2"), ("Avisos", "si")));
        // Every value here is rejected, so each setting keeps what the first import wrote.
        Assert.Equal(("1", "12", "1", "False"), (Saved("GridBorderStyle"), Saved("SizeDGV"), Saved("GridColorMode"), Saved("Avisos")));
    }
}
