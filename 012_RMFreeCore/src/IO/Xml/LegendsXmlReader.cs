/*
 * Reads colour legends from a fixed XML file in the application folder and turns them into
 * definitions, summaries and preview rows. LoadLegendDefinitions is the one parser behind each
 * Load method, so every call reads the file again and a missing file yields empty results. Parsed
 * items are stored sorted, and the preview builders turn them into display rows that end with a
 * row for the null colour.
 */
using RMFreeCore.Models;
using System.Globalization;
using System.Xml.Linq;

namespace RMFreeCore.IO.Xml;

public static class LegendsXmlReader
{
    private const string FileName = "GlobalColourLegends.xml";
    private const string NamespaceName = "http://lanritra.es/recminpro/xml/colours/namespace";

    /// <summary>
    /// Reduces each definition to its name, a Numeric or Alphanumeric type label and the interval
    /// flag.
    /// </summary>
    public static List<ColourLegendInfo> LoadLegends(string appPath)
    {
        return LoadLegendDefinitions(appPath)
            .Select(legend => new ColourLegendInfo
            {
                Name = legend.Name,
                Type = legend.IsNumeric ? "Numeric" : "Alphanumeric",
                IsInterval = legend.IsInterval
            })
            .ToList();
    }

    public static List<LegendDefinition> LoadLegendDefinitions(string appPath)
    {
        List<LegendDefinition> result = new();
        string path = Path.Combine(appPath, FileName);
        if (!File.Exists(path)) return result;
        XDocument doc = XDocument.Load(path);
        XNamespace ns = NamespaceName;
        // Descendants matches legends at any depth, and only elements in the legend namespace
        // count.
        foreach (XElement node in doc.Descendants().Where(node =>
            node.Name == ns + "NumericColourLegend" || node.Name == ns + "AlphanumericColourLegend"))
        {
            LegendDefinition? legend = ParseLegendDefinition(node, ns);
            if (legend != null) result.Add(legend);
        }
        return result;
    }

    public static LegendDefinition? LoadLegendDefinition(string appPath, string? legendName)
    {
        // Blank names return null without reading the file; otherwise the first case-insensitive
        // name match wins.
        if (string.IsNullOrWhiteSpace(legendName)) return null;
        return LoadLegendDefinitions(appPath)
            .FirstOrDefault(legend => string.Equals(legend.Name, legendName, StringComparison.OrdinalIgnoreCase));
    }

    public static List<LegendPreviewData> LoadLegendPreviews(string appPath)
    {
        return LoadLegendDefinitions(appPath)
            .Select(CreateLegendPreview)
            .Where(preview => preview != null)
            .Cast<LegendPreviewData>()
            .ToList();
    }

    public static LegendPreviewData? LoadLegendPreview(string appPath, string? legendName)
    {
        LegendDefinition? legend = LoadLegendDefinition(appPath, legendName);
        return legend == null ? null : CreateLegendPreview(legend);
    }

    public static LegendPreviewData? CreateLegendPreview(LegendDefinition? legend)
    {
        if (legend == null) return null;

        LegendPreviewData preview = new()
        {
            Name = legend.Name ?? "",
            IsNumeric = legend.IsNumeric,
            IsInterval = legend.IsInterval
        };

        if (legend.IsNumeric) AddNumericRows(preview, legend);
        else AddAlphanumericRows(preview, legend);

        return preview;
    }

    private static LegendDefinition? ParseLegendDefinition(XElement node, XNamespace ns)
    {
        if (node == null) return null;

        bool isNumeric = node.Name == ns + "NumericColourLegend";
        LegendDefinition item = new()
        {
            Name = node.Attribute("name")?.Value ?? "",
            IsNumeric = isNumeric,
            IsInterval =
                string.Equals(node.Attribute("mode")?.Value, "fixedRange", StringComparison.OrdinalIgnoreCase)
        };

        XElement? nullColor = node.Element(ns + "NullColour");
        // A missing NullColour element gives a null string, which ParseRgba turns into gray.
        item.NullColor = ParseRgba(nullColor?.Value);

        foreach (XElement colour in node.Elements(ns + "Colour"))
        {
            string? key = colour.Attribute("key")?.Value;
            LegendItem legendItem = new()
            {
                ColorArgb = ParseRgba(colour.Value)
            };

            if (isNumeric)
            {
                // Keys use invariant culture with thousands separators, so "1,250.5" reads as
                // 1250.5; a colour whose key does not parse is dropped.
                if (!double.TryParse(key,
                        NumberStyles.Float | NumberStyles.AllowThousands,
                        CultureInfo.InvariantCulture,
                        out double numericValue))
                    continue;

                legendItem.MinValue = numericValue;
            }
            else
            {
                legendItem.ExactValue = key ?? "";
            }

            item.Items.Add(legendItem);
        }

        // Numeric items are stored highest minimum first, the same order AddNumericRows rebuilds;
        // alphanumeric items are ordered by LegendValueComparer.
        item.Items = item.IsNumeric
            ? item.Items.Where(item => item.MinValue.HasValue)
                .OrderByDescending(item => item.MinValue!.Value)
                .ToList()
            : item.Items.OrderBy(item => item.ExactValue, LegendValueComparer.Instance).ToList();

        return item;
    }

    private static void AddNumericRows(LegendPreviewData preview, LegendDefinition legend)
    {
        // Each row spans its own minimum up to the previous row's minimum: for minimums 10, 5 and
        // 0 the rows read ≥ 10, 5 – < 10 and 0 – < 5, then < 0 / (Null) with the null colour.
        List<LegendItem> items = legend.Items
            .Where(item => item.MinValue.HasValue)
            .OrderByDescending(item => item.MinValue!.Value)
            .ToList();

        for (int i = 0; i < items.Count; i++)
        {
            LegendItem item = items[i];
            string text;

            if (i == 0)
            {
                text = "≥ " + FormatNumber(item.MinValue!.Value);
            }
            else
            {
                double upper = items[i - 1].MinValue!.Value;
                text = FormatNumber(item.MinValue!.Value) + " – < " + FormatNumber(upper);
            }

            preview.Rows.Add(new LegendPreviewRow
            {
                Text = text,
                ColorArgb = item.ColorArgb
            });
        }

        string nullText = "(Null)";

        // With no numeric items, only the bare (Null) row is added.
        if (items.Count > 0)
            nullText = "< " + FormatNumber(items.Last().MinValue!.Value) + " / (Null)";

        preview.Rows.Add(new LegendPreviewRow
        {
            Text = nullText,
            ColorArgb = legend.NullColor,
            IsNullValue = true
        });
    }

    private static void AddAlphanumericRows(LegendPreviewData preview, LegendDefinition legend)
    {
        // Rows follow the stored order, and the closing row, labelled for null and other values,
        // shows the null colour.
        foreach (LegendItem item in legend.Items)
        {
            preview.Rows.Add(new LegendPreviewRow
            {
                Text = item.ExactValue ?? "",
                ColorArgb = item.ColorArgb
            });
        }

        preview.Rows.Add(new LegendPreviewRow
        {
            Text = "(Null / otro valor)",
            ColorArgb = legend.NullColor,
            IsNullValue = true
        });
    }

    private static string FormatNumber(double value)
    {
        // Shows up to ten decimals with trailing zeros dropped, in the current culture, so 2.50
        // shows as 2.5 or 2,5.
        return value.ToString("0.##########", CultureInfo.CurrentCulture);
    }

    /// <summary>
    /// Parses text of the form rgba(r, g, b, a), with a between 0 and 1, into an ARGB integer.
    /// Blank text, fewer than four parts or any part that fails to parse gives gray, and parts
    /// after the fourth are ignored.
    /// </summary>
    private static int ParseRgba(string? rgba)
    {
        if (string.IsNullOrWhiteSpace(rgba))
            return System.Drawing.Color.Gray.ToArgb();

        string value = rgba.Replace("rgba(", "", StringComparison.OrdinalIgnoreCase)
            .Replace(")", "");
        string[] parts = value.Split(',');

        if (parts.Length < 4)
            return System.Drawing.Color.Gray.ToArgb();

        if (!int.TryParse(parts[0].Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out int r) ||
            !int.TryParse(parts[1].Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out int g) ||
            !int.TryParse(parts[2].Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out int b) ||
            !double.TryParse(parts[3].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture,
                out double alpha))
        {
            return System.Drawing.Color.Gray.ToArgb();
        }

        // Out-of-range values are clamped rather than rejected, e.g. 300 becomes 255 and an alpha
        // of 1.5 becomes 1.
        r = Math.Clamp(r, 0, 255);
        g = Math.Clamp(g, 0, 255);
        b = Math.Clamp(b, 0, 255);
        alpha = Math.Clamp(alpha, 0.0, 1.0);

        // Alpha scales to 0–255 with Math.Round's default to-even rounding: 0.5 gives 127.5, which
        // rounds to 128.
        int a = Convert.ToInt32(Math.Round(alpha * 255.0));
        return System.Drawing.Color.FromArgb(a, r, g, b).ToArgb();
    }
}
