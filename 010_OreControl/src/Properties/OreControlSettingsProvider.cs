/*
 * Keeps this application's user settings in user.config inside an OreControl folder under the
 * shared RecMinUserStorage settings directory. Settings selects this provider through its
 * SettingsProvider attribute.
 */
using System.IO;
using RMFreeCore.Configuration;
using RMFreeCore.Common;

namespace OreControl.Properties
{
    /// <summary>
    /// Separa user.config entre aplicaciones.
    /// </summary>
    public sealed class OreControlSettingsProvider : PersistentSettingsProvider
    {
        protected override string SettingsFilePath => Path.Combine(
            RecMinUserStorage.Default.SettingsDirectory,
            "OreControl", "user.config");
    }
}
