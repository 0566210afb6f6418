/*
 * Holds the print dialog's saved choices as JSON. Load falls back to defaults when the file is
 * unreadable or any value is out of range. Save writes through a temp file, and FindPaper picks
 * the matching entry from a printer's paper list.
 */
using System.Windows.Forms;
using System.Drawing.Printing;
using RMFreeCore.Common;

namespace RMFreeForms;

public sealed class PrintPreferences
{
    public string Printer { get; set; } = "";
    public int PaperKind { get; set; } = (int)System.Drawing.Printing.PaperKind.A4;
    public string PaperName { get; set; } = "A4";
    /// <summary>
    /// These defaults are matched against PaperSize.Width and Height within 2 units in FindPaper.
    /// </summary>
    public int PaperWidth { get; set; } = 827;
    public int PaperHeight { get; set; } = 1169;
    public double Scale { get; set; } = 1000;
    public bool Landscape { get; set; }
    public bool Grid { get; set; } = true;
    public double GridStep { get; set; }
    public decimal Margin { get; set; } = 10;
    public decimal Dpi { get; set; } = 300;
    public MelviLor.PrintTitleBlock TitleBlock { get; set; } = new();
    public static string DefaultPath => Path.Combine(RecMinPaths.AppDrawPath, "PrintPreferences.json");

    public static PrintPreferences Load(string path)
    {
        try
        {
            var preferences = System.Text.Json.JsonSerializer.Deserialize<PrintPreferences>(File.ReadAllText(path));
            // Any value outside these ranges discards the whole file in favor of defaults. For
            // example, a Margin of 4 or a Dpi of 1200 fails.
            if (preferences is not null && double.IsFinite(preferences.Scale) && preferences.Scale > 0 &&
                preferences.Scale <= 1e12 && double.IsFinite(preferences.GridStep) && preferences.GridStep >= 0 &&
                preferences.Margin is >= 5 and <= 100 && preferences.Dpi is >= 72 and <= 600)
            {
                // A JSON null title block is replaced, so callers never see null here.
                preferences.TitleBlock ??= new MelviLor.PrintTitleBlock();
                return preferences;
            }
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or System.Text.Json.JsonException) { }
        return new PrintPreferences();
    }

    /// <summary>
    /// Unlike Load, Save lets exceptions reach the caller.
    /// </summary>
    public void Save(string path)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path))!);
        string temp = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            File.WriteAllText(temp, System.Text.Json.JsonSerializer.Serialize(this, new System.Text.Json.JsonSerializerOptions { WriteIndented = true }));
            File.Move(temp, path, true);
        }
        finally { if (File.Exists(temp)) File.Delete(temp); }
    }

    public int FindPaper(IEnumerable<PaperSize> papers)
    {
        var sizes = papers.ToList();
        // Tries raw kind plus size, then name plus size, then any A4, and returns -1 when nothing
        // matches. For example, a saved 827×1169 matches a listed 826×1169.
        int exact = sizes.FindIndex(p => p.RawKind == PaperKind && Math.Abs(p.Width - PaperWidth) <= 2 && Math.Abs(p.Height - PaperHeight) <= 2);
        if (exact < 0) exact = sizes.FindIndex(p => p.PaperName == PaperName && Math.Abs(p.Width - PaperWidth) <= 2 && Math.Abs(p.Height - PaperHeight) <= 2);
        if (exact < 0) exact = sizes.FindIndex(p => p.Kind == System.Drawing.Printing.PaperKind.A4);
        return exact;
    }
}
