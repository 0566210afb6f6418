/*
 * Looks up one localized string in a per-culture XML file under the install path, and returns an
 * empty string when the file, the section or the id is not found.
 */
using System.IO;
using System.Xml;
using RMFreeCore.Common;

namespace RMFreeCore.IO.Xml;

public static class LanguageXmlReader
{
    public static string ReadString(string cultura, string tipoStr, string nodoId, string? installPath = null)
    {
        installPath ??= RecMinPaths.AppInstallPath;

        string xmlPath = Path.Combine(installPath, $"Projects_strings_{cultura}.xml");
        if (!File.Exists(xmlPath)) return "";

        var doc = new XmlDocument();
        doc.Load(xmlPath);

        // XPath: /VeldetecProjectsConfiguration/{tipoStr}
        string xPath = $"/VeldetecProjectsConfiguration/{tipoStr}";
        var parentNodes = doc.SelectNodes(xPath);
        if (parentNodes == null || parentNodes.Count == 0) return "";

        var childNodes = parentNodes[0]?.ChildNodes;
        if (childNodes == null) return "";

        foreach (XmlNode node in childNodes)
        {
            // Attributes are read by position, not by name: the first is taken as the id and the
            // second as the text.
            string? id = node.Attributes?.Item(0)?.Value;
            string? value = node.Attributes?.Item(1)?.Value;
            if (id == nodoId) return value ?? "";
        }
        return "";
    }
}
