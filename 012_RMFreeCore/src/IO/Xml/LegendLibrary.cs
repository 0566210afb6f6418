/*
 * Keeps colour legends in one XML file inside a directory, with validation, default colour
 * generation and save, delete and import operations. Writes use optimistic concurrency: the caller
 * passes the SHA-256 fingerprint it last saw, and a mismatch throws an IOException before the
 * document is changed. Legends are matched by name ignoring case, and legends with the same name
 * are told apart by an occurrence index in document order. Each write edits a validated clone,
 * rewrites the Colour children and returns WriteDocument's result, or returns the expected
 * fingerprint unchanged when there is nothing to do.
 */
using System.Drawing;
using System.Globalization;
using System.Security.Cryptography;
using System.Xml;
using System.Xml.Linq;
using RMFreeCore.Localization;

namespace RMFreeCore.IO.Xml;

/// <summary>
/// With Overwrite set, Import replaces an existing legend that has the same trimmed name; without
/// it, a name clash throws DuplicateName.
/// </summary>
public sealed record LegendImportEntry(LegendDefinition Definition, string TargetName, bool Overwrite = false);
/// <summary>
/// Occurrence selects among legends whose names match ignoring case, in document order, so 0 is the
/// first one.
/// </summary>
public sealed record LegendDeleteEntry(string Name, int Occurrence = 0);

public sealed class LegendLibraryChangedEventArgs(string directory) : EventArgs
{
    public string Directory { get; } = Path.GetFullPath(directory);
}

public static partial class LegendLibrary
{
    public const string FileName = "GlobalColourLegends.xml";
    public static event EventHandler<LegendLibraryChangedEventArgs>? Changed;
    /// <summary>
    /// Every legend element is read and created in this namespace, so elements in any other
    /// namespace are not seen as legends.
    /// </summary>
    private static readonly XNamespace Ns = "http://lanritra.es/recminpro/xml/colours/namespace";

    private static string Error(string key) => LocalizationService.T("LegendEditor", key);

    /// <summary>
    /// Returns the hex SHA-256 of the file bytes, or the literal "missing" when there is no file,
    /// so a caller that saw no file still has a token that can match; any byte change, including
    /// whitespace, gives a new value.
    /// </summary>
    public static string Fingerprint(string directory)
    {
        string path = Path.Combine(directory, FileName);
        return File.Exists(path) ? Convert.ToHexString(SHA256.HashData(File.ReadAllBytes(path))) : "missing";
    }

    /// <summary>
    /// Items are copied one by one, so trimming the name and validating never change the caller's
    /// definition.
    /// </summary>
    public static LegendDefinition Clone(LegendDefinition source) => new()
    {
        Name = source.Name, IsNumeric = source.IsNumeric, IsInterval = source.IsInterval, NullColor = source.NullColor,
        Items = [.. source.Items.Select(i => new LegendItem { MinValue = i.MinValue, ExactValue = i.ExactValue, ColorArgb = i.ColorArgb })]
    };

    /// <summary>
    /// An empty Items list passes, because Any is false and both Distinct counts are 0.
    /// </summary>
    public static void Validate(LegendDefinition legend)
    {
        if (string.IsNullOrWhiteSpace(legend.Name)) throw new ArgumentException(Error("NameRequired"));
        try { XmlConvert.VerifyXmlChars(legend.Name); } catch (XmlException) { throw new ArgumentException(Error("InvalidText")); }
        if (legend.IsNumeric)
        {
            if (legend.Items.Any(i => i.MinValue is not { } value || !double.IsFinite(value))) throw new ArgumentException(Error("InvalidNumber"));
            // The null-forgiving access is reached only after the line above has rejected missing,
            // NaN and infinite limits.
            if (legend.Items.Select(i => i.MinValue!.Value).Distinct().Count() != legend.Items.Count) throw new ArgumentException(Error("DuplicateLimit"));
        }
        else
        {
            if (legend.Items.Any(i => string.IsNullOrWhiteSpace(i.ExactValue))) throw new ArgumentException(Error("ValueRequired"));
            // Duplicates are found ignoring case, so "A" and "a" clash.
            if (legend.Items.Select(i => i.ExactValue!).Distinct(StringComparer.OrdinalIgnoreCase).Count() != legend.Items.Count) throw new ArgumentException(Error("DuplicateValue"));
            try { foreach (LegendItem i in legend.Items) XmlConvert.VerifyXmlChars(i.ExactValue!); }
            catch (XmlException) { throw new ArgumentException(Error("InvalidText")); }
        }
    }
    /// <summary>
    /// For example, start 0, step 2.5 and count 3 give the limits 0, 2.5 and 5, coloured with the
    /// first, middle and last ramp stops.
    /// </summary>
    public static List<LegendItem> GenerateIntervals(decimal start, decimal step, int count)
    {
        if (step <= 0 || count is < 1 or > 10000) throw new ArgumentException(Error("InvalidGeneration"));
        var items = new List<LegendItem>(count);
        try
        {
            // Each limit is computed from start in decimal rather than by repeated addition, so no
            // rounding drift builds up; overflow of start + step * i is reported as
            // InvalidGeneration.
            for (int i = 0; i < count; i++) items.Add(new LegendItem { MinValue = (double)(start + step * i), ColorArgb = DefaultColor(i, count, true) });
        }
        catch (OverflowException) { throw new ArgumentException(Error("InvalidGeneration")); }
        // Decimal limits that differ only slightly can become the same double after conversion,
        // and this check catches that.
        if (items.Select(i => i.MinValue).Distinct().Count() != count) throw new ArgumentException(Error("InvalidGeneration"));
        return items;
    }
    public static int DefaultColor(int index, int count, bool interval)
    {
        // The palette wraps every ten entries, so index 12 gets the same colour as index 2,
        // SeaGreen.
        if (!interval) { Color[] qualitative = [Color.SteelBlue, Color.DarkOrange, Color.SeaGreen, Color.IndianRed, Color.MediumPurple, Color.Sienna, Color.DeepPink, Color.Olive, Color.DarkCyan, Color.SlateGray]; return qualitative[index % qualitative.Length].ToArgb(); }
        Color[] ramp = [Color.FromArgb(44,123,182), Color.FromArgb(171,217,233), Color.FromArgb(255,255,191), Color.FromArgb(253,174,97), Color.FromArgb(215,25,28)];
        // Maps the index onto the five-stop ramp: with count 3, index 1 gives pos 2 (the yellow
        // stop) and index 2 gives pos 4; a single item gets pos 0.
        double pos = count <= 1 ? 0 : (double)index / (count - 1) * (ramp.Length - 1);
        // The clamp keeps a + 1 inside the ramp. For the last index pos is 4, so a becomes 3 and f
        // becomes 1, which gives exactly the last stop.
        int a = Math.Clamp((int)pos, 0, ramp.Length - 2);
        double f = pos - a;
        int Blend(int x, int y) => (int)Math.Round(x + (y - x) * f);
        // The three-argument FromArgb makes the colour fully opaque.
        return Color.FromArgb(Blend(ramp[a].R, ramp[a+1].R), Blend(ramp[a].G, ramp[a+1].G), Blend(ramp[a].B, ramp[a+1].B)).ToArgb();
    }
    /// <summary>
    /// A null originalName adds a new legend; otherwise the occurrence-th legend with that name is
    /// replaced. Validation runs before the fingerprint check, so bad input throws
    /// ArgumentException whatever the file state.
    /// </summary>
    public static string Save(string directory, string? originalName, LegendDefinition definition, string expectedFingerprint, int occurrence = 0)
    {
        LegendDefinition legend = Clone(definition); legend.Name = legend.Name?.Trim(); Validate(legend);
        if (Fingerprint(directory) != expectedFingerprint) throw new IOException(Error("FileChanged"));
        string path = Path.Combine(directory, FileName);
        // A missing file starts as a skeleton with one unnamed ColourLegendSet to receive the
        // legend.
        XDocument doc = File.Exists(path) ? XDocument.Load(path, LoadOptions.PreserveWhitespace) : new(new XElement(Ns + "ColourLegendDefinitions", new XAttribute("version", "1.0"), new XElement(Ns + "ColourLegendSets", new XElement(Ns + "ColourLegendSet", new XAttribute("name", "")))));
        var all = doc.Descendants().Where(n => n.Name == Ns + "NumericColourLegend" || n.Name == Ns + "AlphanumericColourLegend").ToList();
        // Stored names are compared here without trimming, whereas the clash check below trims
        // them.
        var matches = originalName is null ? [] : all.Where(n => string.Equals((string?)n.Attribute("name"), originalName, StringComparison.OrdinalIgnoreCase)).ToList();
        // An out-of-range occurrence gives the same FileChanged error as a fingerprint mismatch.
        if (originalName is not null && (occurrence < 0 || occurrence >= matches.Count)) throw new IOException(Error("FileChanged"));
        var original = originalName is null ? null : matches[occurrence];
        // The clash check is skipped when the name is unchanged ignoring case, so renaming "Depth"
        // to "DEPTH" works; otherwise any other legend with that trimmed name rejects the save.
        if (!string.Equals(originalName, legend.Name, StringComparison.OrdinalIgnoreCase) && all.Any(n => !ReferenceEquals(n, original) && string.Equals(((string?)n.Attribute("name"))?.Trim(), legend.Name, StringComparison.OrdinalIgnoreCase))) throw new ArgumentException(Error("DuplicateName"));
        // An existing legend cannot switch between numeric and alphanumeric when saved.
        if (original is not null && ((original.Name == Ns + "NumericColourLegend") != legend.IsNumeric)) throw new ArgumentException(Error("KeepType"));
        // Copying the original keeps its other attributes and children; only name, mode,
        // NullColour and the Colour elements are rewritten.
        var element = original is null ? new XElement(Ns + (legend.IsNumeric ? "NumericColourLegend" : "AlphanumericColourLegend")) : new XElement(original);
        element.SetAttributeValue("name", legend.Name); element.SetAttributeValue("mode", legend.IsInterval ? "fixedRange" : "fixed"); element.SetElementValue(Ns + "NullColour", Rgba(legend.NullColor));
        element.Elements(Ns + "Colour").Remove();
        // Numeric keys are written highest first with the invariant round-trip format, so 2.5 is
        // stored as "2.5" and reads back exactly.
        foreach (LegendItem item in legend.IsNumeric ? [.. legend.Items.OrderByDescending(i => i.MinValue)] : legend.Items) element.Add(new XElement(Ns + "Colour", new XAttribute("key", legend.IsNumeric ? item.MinValue!.Value.ToString("R", CultureInfo.InvariantCulture) : item.ExactValue!), Rgba(item.ColorArgb)));
        // New legends are added to the first ColourLegendSet in the document.
        if (original is not null) original.ReplaceWith(element); else (doc.Descendants(Ns + "ColourLegendSet").FirstOrDefault() ?? throw new IOException(Error("InvalidLibrary"))).Add(element);
        return WriteDocument(directory, doc, expectedFingerprint);
    }
    public static string Delete(string directory, string name, string expectedFingerprint, int occurrence = 0) => DeleteMany(directory, [new LegendDeleteEntry(name, occurrence)], expectedFingerprint);
    /// <summary>
    /// Every entry is resolved before anything is removed, so one bad entry leaves the document
    /// untouched; an element chosen twice is removed only once.
    /// </summary>
    public static string DeleteMany(string directory, IReadOnlyList<LegendDeleteEntry> entries, string expectedFingerprint)
    {
        if (Fingerprint(directory) != expectedFingerprint) throw new IOException(Error("FileChanged"));
        // The fingerprint is checked first, so even an empty request fails when the file is stale.
        if (entries.Count == 0) return expectedFingerprint;
        string path = Path.Combine(directory, FileName);
        if (!File.Exists(path)) throw new IOException(Error("FileChanged"));
        var doc = XDocument.Load(path, LoadOptions.PreserveWhitespace);
        // Groups use the raw name attribute, ignoring case; legends without a name fall under "".
        // Each group keeps document order, which is what the occurrence index counts.
        var groups = doc.Descendants().Where(n => n.Name == Ns + "NumericColourLegend" || n.Name == Ns + "AlphanumericColourLegend")
            .GroupBy(n => (string?)n.Attribute("name") ?? "", StringComparer.OrdinalIgnoreCase).ToDictionary(g => g.Key, g => g.ToArray(), StringComparer.OrdinalIgnoreCase);
        var selected = new HashSet<XElement>();
        foreach (LegendDeleteEntry entry in entries)
        {
            if (!groups.TryGetValue(entry.Name, out XElement[]? matches) || entry.Occurrence < 0 || entry.Occurrence >= matches.Length)
                throw new IOException(Error("FileChanged"));
            selected.Add(matches[entry.Occurrence]);
        }
        foreach (XElement element in selected) element.Remove();
        return WriteDocument(directory, doc, expectedFingerprint);
    }
    public static string Import(string directory, IReadOnlyList<LegendImportEntry> entries, string expectedFingerprint)
    {
        if (Fingerprint(directory) != expectedFingerprint) throw new IOException(Error("FileChanged"));
        if (entries.Count == 0) return expectedFingerprint;
        var targetNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        // All entries are validated and checked for clashing target names before the file is read,
        // so a bad entry stops the whole import.
        LegendDefinition[] validated = [.. entries.Select(entry => { LegendDefinition legend = Clone(entry.Definition); legend.Name = entry.TargetName.Trim(); Validate(legend); if (!targetNames.Add(legend.Name)) throw new ArgumentException(Error("DuplicateName")); return legend; })];
        string path = Path.Combine(directory, FileName);
        XDocument doc = File.Exists(path) ? XDocument.Load(path, LoadOptions.PreserveWhitespace) : new(new XElement(Ns + "ColourLegendDefinitions", new XAttribute("version", "1.0"), new XElement(Ns + "ColourLegendSets", new XElement(Ns + "ColourLegendSet", new XAttribute("name", "")))));
        XElement set = doc.Descendants(Ns + "ColourLegendSet").FirstOrDefault() ?? throw new IOException(Error("InvalidLibrary"));
        var existing = doc.Descendants().Where(n => n.Name == Ns + "NumericColourLegend" || n.Name == Ns + "AlphanumericColourLegend").ToArray();
        for (int i = 0; i < entries.Count; i++)
        {
            LegendDefinition legend = validated[i];
            // Only legends present before the import are searched, and the first one whose trimmed
            // name matches is taken.
            XElement? duplicate = existing.FirstOrDefault(n => string.Equals(((string?)n.Attribute("name"))?.Trim(), legend.Name, StringComparison.OrdinalIgnoreCase));
            if (duplicate is not null && !entries[i].Overwrite) throw new ArgumentException(Error("DuplicateName"));
            XElement replacement = duplicate is null ? new(Ns + (legend.IsNumeric ? "NumericColourLegend" : "AlphanumericColourLegend")) : new(duplicate);
            // The element is renamed, so, unlike in Save, an overwrite may turn a numeric legend
            // into an alphanumeric one or back.
            replacement.Name = Ns + (legend.IsNumeric ? "NumericColourLegend" : "AlphanumericColourLegend");
            replacement.SetAttributeValue("name", legend.Name);
            replacement.SetAttributeValue("mode", legend.IsInterval ? "fixedRange" : "fixed");
            replacement.SetElementValue(Ns + "NullColour", Rgba(legend.NullColor));
            replacement.Elements(Ns + "Colour").Remove();
            foreach (LegendItem item in legend.IsNumeric ? [.. legend.Items.OrderByDescending(item => item.MinValue)] : legend.Items)
                replacement.Add(new XElement(Ns + "Colour", new XAttribute("key", legend.IsNumeric ? item.MinValue!.Value.ToString("R", CultureInfo.InvariantCulture) : item.ExactValue!), Rgba(item.ColorArgb)));
            if (duplicate is not null) duplicate.ReplaceWith(replacement);
            else set.Add(replacement);
        }
        return WriteDocument(directory, doc, expectedFingerprint);
    }
    /// <summary>
    /// Alpha is written as a fraction of 255, so opaque SteelBlue becomes "rgba(70,130,180,1)".
    /// </summary>
    private static string Rgba(int argb) { Color c = Color.FromArgb(argb); return string.Create(CultureInfo.InvariantCulture, $"rgba({c.R},{c.G},{c.B},{c.A / 255.0:R})"); }
}
