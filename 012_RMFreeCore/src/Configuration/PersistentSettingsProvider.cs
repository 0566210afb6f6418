/*
 * Stores user-scoped settings as name/value pairs in an XML file, and keeps a ".bak" copy as a
 * fallback. A read tries the main file, then the backup. If neither parses, it pulls values
 * through LocalFileSettingsProvider, including previous-version values when the current config
 * file is absent, and writes them into the new file. Writes merge into the existing document, save
 * to a temp file and swap it in with File.Replace.
 */
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using RMFreeCore.Common;

namespace RMFreeCore.Configuration;

/// <summary>Plain-text user settings provider with migration from the legacy LocalFileSettingsProvider file.</summary>
public class PersistentSettingsProvider : SettingsProvider
{
    public override string ApplicationName { get; set; } = "RecMin X";

    /// <summary>Archivo de ajustes; subclases en pruebas pueden redirigir a una ruta aislada.</summary>
    protected virtual string SettingsFilePath =>
        Path.Combine(RecMinUserStorage.Default.SettingsDirectory, "user.config");

    /// <summary>
    /// The base ProviderBase.Initialize rejects a null name, so a fixed fallback name is supplied.
    /// </summary>
    public override void Initialize(string? name, System.Collections.Specialized.NameValueCollection? config)
    {
        base.Initialize(name ?? "PersistentSettingsProvider", config);
    }

    public override SettingsPropertyValueCollection GetPropertyValues(
        SettingsContext context, SettingsPropertyCollection properties)
    {
        var file = SettingsFilePath;
        // A main file that is missing, unreadable or has the wrong root falls through to the
        // backup copy.
        var doc = ReadSettings(file) ?? ReadSettings(file + ".bak");
        if (doc == null)
        {
            // With no usable file, migration runs once, and the result is saved so later reads
            // take the XML path.
            var values = LoadLegacyValues(context, properties);
            try { SetPropertyValues(context, values); }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            {
                // Sin almacenamiento escribible los valores por defecto siguen siendo utilizables.
                Trace.TraceWarning(ex.Message);
            }
            // The migrated values are returned even when saving them failed.
            return values;
        }

        var result = new SettingsPropertyValueCollection();
        foreach (SettingsProperty property in properties)
        {
            // Lookup is by the name attribute; if a name appears twice, the first element wins.
            var element = doc.Root?.Elements("setting")
                .FirstOrDefault(e => (string?)e.Attribute("name") == property.Name);
            // A setting with no element or no value child gets the property's DefaultValue, marked
            // not dirty.
            result.Add(new SettingsPropertyValue(property)
            {
                SerializedValue = element?.Element("value")?.Value ?? property.DefaultValue,
                IsDirty = false
            });
        }
        return result;
    }

    /// <summary>Hook for tests and migration scenarios.</summary>
    protected virtual SettingsPropertyValueCollection LoadLegacyValues(
        SettingsContext context, SettingsPropertyCollection properties)
    {
        // The legacy provider reads settings from the per-user config location used by
        // LocalFileSettingsProvider.
        var legacyProvider = new LocalFileSettingsProvider();
        legacyProvider.Initialize("LegacySettings", new System.Collections.Specialized.NameValueCollection());
        var legacyValues = legacyProvider.GetPropertyValues(context, properties);

        // When the current executable's user config file does not exist, the values come from an
        // earlier version's file instead.
        bool IsFromMissingExecutableConfig =
            !File.Exists(ConfigurationManager.OpenExeConfiguration(
                ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath);

        if (IsFromMissingExecutableConfig)
        {
            foreach (SettingsProperty property in properties)
            {
                var previousVersion = legacyProvider.GetPreviousVersion(context, property);
                // A previous-version value replaces the current one only when it is non-null and
                // was not itself a default.
                if (previousVersion?.PropertyValue != null && previousVersion.UsingDefaultValue == false)
                {
                    // The old entry is removed first, so the collection holds a single value per
                    // name.
                    legacyValues.Remove(property.Name);
                    legacyValues.Add(previousVersion);
                }
            }
        }

        return legacyValues;
    }

    public override void SetPropertyValues(SettingsContext context, SettingsPropertyValueCollection values)
    {
        var file = SettingsFilePath;
        // Settings not present in values stay in the document, so a partial save does not erase
        // other settings.
        var doc = ReadSettings(file) ?? ReadSettings(file + ".bak") ?? new XDocument(new XElement("settings"));

        foreach (SettingsPropertyValue value in values)
        {
            // Only properties marked as user-scoped are written; application-scoped ones are
            // skipped.
            if (!value.Property.Attributes.Contains(typeof(UserScopedSettingAttribute))) continue;
            var element = doc.Root!.Elements("setting")
                .FirstOrDefault(e => (string?)e.Attribute("name") == value.Name);
            if (element == null)
            {
                element = new XElement("setting", new XAttribute("name", value.Name));
                doc.Root.Add(element);
            }
            // A non-string SerializedValue becomes null, and SetElementValue with null removes the
            // value element, so the next read falls back to the default.
            element.SetElementValue("value", value.SerializedValue as string);
        }

        // Escritura atómica: sustitución en una sola operación, con la
        // versión anterior conservada en un resguardo.
        Directory.CreateDirectory(Path.GetDirectoryName(file)!);
        // A unique temp name in the same directory lets the final Replace or Move stay on one
        // volume.
        var pending = file + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            doc.Save(pending);
            if (File.Exists(file))
                File.Replace(pending, file, ReadSettings(file) == null ? null : file + ".bak", ignoreMetadataErrors: true);
            else
                File.Move(pending, file);
        }
        finally { if (File.Exists(pending)) File.Delete(pending); }
    }

    /// <summary>
    /// Returns null for a missing file, an IO or access failure, malformed XML, or a root other
    /// than "settings". DTD processing is prohibited while reading.
    /// </summary>
    private static XDocument? ReadSettings(string file)
    {
        try
        {
            if (!File.Exists(file)) return null;
            using var reader = XmlReader.Create(file,
                new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null });
            var doc = XDocument.Load(reader);
            return doc.Root?.Name == "settings" ? doc : null;
        }
        // Un documento dañado cae en la copia de seguridad o los valores
        // predeterminados, igual que cualquier fichero ilegible.
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or XmlException)
        {
            Trace.TraceWarning(ex.Message);
            return null;
        }
    }
}
