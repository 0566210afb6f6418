/*
 * Builds a case-insensitive string table keyed "section.key" from XML files named FilePrefix plus
 * a culture name plus ".xml". Initialize loads the en-GB file first and then lets the requested
 * culture's file overwrite matching keys. It builds the table off-lock, swaps it in under
 * _syncRoot together with CurrentCulture and BasePath, and then notifies subscribers. T reads that
 * shared table under the same lock and returns a bracketed placeholder for missing keys.
 * GetAvailableCultures lists the cultures whose files under the current BasePath parse.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;

namespace RMFreeCore.Localization;

/// <summary>
/// Reads XML string files from the resource directory.
/// It can load the default and selected cultures as needed, then returns a plain string result for each request.
/// </summary>
public static class LocalizationService
{
    private const string DefaultCulture = "en-GB";
    private const string FilePrefix = "Projects_strings_";

    private static readonly object _syncRoot = new();
    /// <summary>
    /// The whole dictionary is replaced by Initialize rather than edited in place, and it is read
    /// only under _syncRoot.
    /// </summary>
    private static Dictionary<string, string> _cache = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>Gets the culture from which the cache was last initialized.</summary>
    public static string CurrentCulture { get; private set; } = "es-ES";

    /// <summary>Gets the configured resource directory.</summary>
    public static string BasePath { get; private set; } = AppContext.BaseDirectory;

    /// <summary>Event raised after changing the active language.</summary>
    public static event EventHandler? CultureChanged;

    /// <summary>Loads the default culture and the requested culture into the cache.</summary>
    public static void Initialize(string culture, string? basePath = null)
    {
        // Blank or unknown names fall back to "es-ES", and names are canonicalised, so " fr-fr "
        // becomes "fr-FR".
        string normalizedCulture = NormalizeCulture(culture),
            resourcePath = string.IsNullOrWhiteSpace(basePath)
                ? BasePath : Path.GetFullPath(basePath);
        Dictionary<string, string> newCache = new(StringComparer.OrdinalIgnoreCase);
        bool loaded = false;
        if (TryLoadXmlFile(GetLanguageFile(resourcePath, DefaultCulture), newCache))
            loaded = true;
        // Skipped when the request is the default, so en-GB is not parsed twice.
        if (!string.Equals(normalizedCulture, DefaultCulture,
                StringComparison.OrdinalIgnoreCase) &&
            TryLoadXmlFile(GetLanguageFile(resourcePath, normalizedCulture), newCache))
            loaded = true;
        lock (_syncRoot)
        {
            CurrentCulture = normalizedCulture;
            BasePath = resourcePath;
            // If neither file parsed, the old strings stay, but CurrentCulture and BasePath still
            // change.
            if (loaded) _cache = newCache;
        }
        // Raised after the lock is released, so handlers can call T without re-entering it.
        RaiseCultureChanged();
    }

    /// <summary>Returns all detected languages.</summary>
    public static IReadOnlyList<CultureInfo> GetAvailableCultures()
    {
        string resourcePath;
        // Snapshot the path under the lock so a concurrent Initialize cannot change it mid-scan.
        lock (_syncRoot)
            resourcePath = BasePath;
        Dictionary<string, CultureInfo> cultures = new(StringComparer.OrdinalIgnoreCase);
        if (!Directory.Exists(resourcePath))
            return new List<CultureInfo>().AsReadOnly();
        try
        {
            const string searchPattern = FilePrefix + "*.xml";
            foreach (string filePath in Directory.EnumerateFiles(
                         resourcePath, searchPattern, SearchOption.TopDirectoryOnly))
            {
                string fileName = Path.GetFileNameWithoutExtension(filePath);
                if (!fileName.StartsWith(FilePrefix, StringComparison.OrdinalIgnoreCase))
                    continue;
                // For example "Projects_strings_de-DE" yields "de-DE".
                string cultureName = fileName.Substring(FilePrefix.Length);
                CultureInfo culture;
                try { culture = CultureInfo.GetCultureInfo(cultureName); }
                catch (CultureNotFoundException) { continue; }
                Dictionary<string, string> resources = new(StringComparer.OrdinalIgnoreCase);
                // A culture counts only if its file parses; the loaded strings are discarded, and
                // keying by culture.Name collapses duplicates.
                if (TryLoadXmlFile(filePath, resources)) cultures[culture.Name] = culture;
            }
        }
        catch (IOException) { return new List<CultureInfo>().AsReadOnly(); }
        catch (UnauthorizedAccessException) { return new List<CultureInfo>().AsReadOnly(); }
        List<CultureInfo> result = new(cultures.Values);
        // Ordered by each culture's own-language name, compared in the current UI culture.
        result.Sort((left, right) => StringComparer.CurrentCultureIgnoreCase.Compare(left.NativeName, right.NativeName));
        return result.AsReadOnly();
    }

    /// <summary>Returns a visible string or a clear missing-string placeholder.</summary>
    public static string T(string section, string key)
    {
        // Blank section or key gives an empty string, not a placeholder.
        if (string.IsNullOrWhiteSpace(section) || string.IsNullOrWhiteSpace(key))
            return string.Empty;
        string fullKey = section + "." + key;
        lock (_syncRoot)
            if (_cache.TryGetValue(fullKey, out string? value)) return value;
        // A missing entry is made visible: T("Menu", "Open") returns "[Menu.Open]".
        return "[" + fullKey + "]";
    }

    /// <summary>Returns a localized string with simple positional formatting.</summary>
    public static string T(string section, string key, params object[] arguments)
    {
        string pattern = T(section, key);
        // Without arguments the text is not formatted, so literal braces survive.
        if (arguments == null || arguments.Length == 0) return pattern;
        // A pattern like "{1}" given one argument throws FormatException and yields
        // "[Menu.Open:InvalidFormat]".
        try { return string.Format(CultureInfo.CurrentCulture, pattern, arguments); }
        catch (FormatException) { return $"[{section}.{key}:InvalidFormat]"; }
    }

    private static string NormalizeCulture(string culture)
    {
        if (string.IsNullOrWhiteSpace(culture)) return "es-ES";
        try { return CultureInfo.GetCultureInfo(culture.Trim()).Name; }
        catch (CultureNotFoundException) { return "es-ES"; }
    }

    private static string GetLanguageFile(string basePath, string culture) =>
        Path.Combine(basePath, FilePrefix + culture + ".xml");

    /// <summary>
    /// Expects root, then section elements, then entries with key and value attributes. It returns
    /// true for any file that parses, even one adding nothing.
    /// </summary>
    private static bool TryLoadXmlFile(
        string filePath,
        Dictionary<string, string> destination)
    {
        if (destination == null) throw new ArgumentNullException(nameof(destination));
        if (string.IsNullOrWhiteSpace(filePath) || !File.Exists(filePath)) return false;
        try
        {
            // A DTD makes the load throw XmlException, so the file is treated as unreadable.
            XmlReaderSettings readerSettings = new()
            {
                DtdProcessing = DtdProcessing.Prohibit,
                XmlResolver = null
            };
            XmlDocument document = new() { XmlResolver = null };
            XmlElement? root;
            using (XmlReader reader = XmlReader.Create(filePath, readerSettings))
                document.Load(reader);
            root = document.DocumentElement;
            if (root == null) return false;
            foreach (XmlNode child in root.ChildNodes)
            {
                if (child.NodeType != XmlNodeType.Element) continue;
                foreach (XmlNode grandChild in child.ChildNodes)
                {
                    if (grandChild.NodeType != XmlNodeType.Element ||
                        grandChild.Attributes == null)
                        continue;
                    XmlAttribute? key = grandChild.Attributes["key"];
                    XmlAttribute? value = grandChild.Attributes["value"];
                    if (key is null || value is null || string.IsNullOrWhiteSpace(key.Value))
                        continue;
                    string fullKey = child.Name + "." + key.Value;
                    // Later entries with the same section and key overwrite earlier ones.
                    destination[fullKey] = value.Value;
                }
            }
            return true;
        }
        catch (IOException) { return false; }
        catch (UnauthorizedAccessException) { return false; }
        catch (XmlException) { return false; }
    }

    private static void RaiseCultureChanged()
    {
        EventHandler? handler = CultureChanged;
        if (handler is null) return;
        // Each subscriber runs separately with a null sender, and its exceptions are swallowed, so
        // one failing handler cannot stop the others or Initialize.
        foreach (EventHandler subscriber in handler.GetInvocationList())
        {
            try { subscriber(null, EventArgs.Empty); }
            catch { }
        }
    }
}
