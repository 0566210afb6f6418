/*
 * Holds pluggable read and save hooks for the stored login, and imports grid and alert preferences
 * from an XML settings document. ImportPreferences looks up each setting element by its name
 * attribute and reads its value child. It copies a value only when it parses and lies in its
 * allowed range, and otherwise keeps the current setting. It always blanks the stored API user and
 * password, then saves.
 */
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using OreControl.Models;
using OreControl.Properties;

namespace OreControl.Services
{
    public static class ApiIdentity
    {
        public static Func<AppUser> Read { get; set; }
        public static Action<AppUser> Save { get; set; }
        /// <summary>
        /// Null when no Read hook has been assigned.
        /// </summary>
        public static AppUser Current => Read?.Invoke();

        public static void ImportPreferences(XDocument config)
        {
            var settings = config.Descendants("setting").ToArray();
            Func<string, string> value = name =>
                settings.FirstOrDefault(s => (string)s.Attribute("name") == name)?.Element("value")?.Value;

            // A missing element yields null, which TryParse rejects; SizeDGV 80, for example,
            // fails the 6 to 72 check and the current size stays.
            if (int.TryParse(value("GridBorderStyle"), out var border) && Enum.IsDefined(typeof(DataGridViewCellBorderStyle), border))
                Settings.Default.GridBorderStyle = border;
            if (int.TryParse(value("GridColorMode"), out var coloring) && coloring is >= 0 and <= 1)
                Settings.Default.GridColorMode = coloring;
            if (int.TryParse(value("SizeDGV"), out var size) && size is >= 6 and <= 72)
                Settings.Default.SizeDGV = size;
            if (bool.TryParse(value("Avisos"), out var alerts))
                Settings.Default.Avisos = alerts;
            Settings.Default.ApiUser = "";
            Settings.Default.ApiPassword = "";
            Settings.Default.Save();
        }
    }
}
