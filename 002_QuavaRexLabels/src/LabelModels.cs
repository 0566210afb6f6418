namespace QuavaRex.Labels;

/// <summary>One printed sample.</summary>
public sealed record LabelSource(
    string Hole = "",
    double? From = null,
    double? To = null,
    string Sample = "",
    string Text = "");

/// <summary>Final code / human text pair after applying templates.</summary>
public sealed record LabelRecord(string Code, string Text, string Footer);

/// <summary>Persisted printer and template layout. Dimensions are millimetres.</summary>
public sealed class LabelOptions
{
    /// <summary>
    /// Defaults describe one 60 × 30 mm roll label printing the pasted text as both code and
    /// caption.
    /// </summary>
    public string Name { get; set; } = "60 × 30 mm";
    public LabelSymbol Symbol { get; set; }
    public string CodeTemplate { get; set; } = "{Texto}";
    public string TextTemplate { get; set; } = "{Texto}";
    public string Prefix { get; set; } = "";
    public string Suffix { get; set; } = "";
    public bool Series { get; set; }
    /// <summary>
    /// Series bounds are inclusive; with Start 1, End 10, Step 3 the values are 1, 4, 7, 10.
    /// </summary>
    public int Start { get; set; } = 1;
    public int End { get; set; } = 1;
    public int Step { get; set; } = 1;
    public bool Series2 { get; set; }
    public int Start2 { get; set; } = 1;
    public int End2 { get; set; } = 1;
    public int Step2 { get; set; } = 1;
    public int Copies { get; set; } = 1;
    /// <summary>
    /// When true, copies repeat the whole set (A B A B); when false, each label repeats in place (A
    /// A B B).
    /// </summary>
    public bool CompleteSets { get; set; }
    public string SampleType { get; set; } = "";
    public string RepeatCode { get; set; } = "";
    public bool Roll { get; set; } = true;
    public float Width { get; set; } = 60;
    public float Height { get; set; } = 30;
    public float PageWidth { get; set; } = 210;
    public float PageHeight { get; set; } = 297;
    public float Margin { get; set; } = 7;
    public float GapX { get; set; } = 2.5f;
    public float GapY { get; set; }
    public float Padding { get; set; } = 2;
    public string FontFamily { get; set; } = "Arial";
    public float FontSize { get; set; } = 8;
    public bool Bold { get; set; } = true;
    public bool ShowText { get; set; } = true;
    public float CodeWidth { get; set; }
    public float CodeHeight { get; set; }
    public float OffsetX { get; set; }
    public float OffsetY { get; set; }
    /// <summary>
    /// Number of empty slots left at the start of the first page, for reusing a partly printed
    /// sheet.
    /// </summary>
    public int Skip { get; set; }
    public bool TextAbove { get; set; }
    public string Footer { get; set; } = "";
    public bool Date { get; set; }
    /// <summary>
    /// Only checked to lie between 72 and 1200 by the pagination.
    /// </summary>
    public int Dpi { get; set; } = 203;

    /// <summary>Independent value snapshot; job settings stay immutable after construction.</summary>
    public LabelOptions Clone() => (LabelOptions)MemberwiseClone();
}

/// <summary>Visible text keys for the label dialogs, backed by the central Labels resource catalog.</summary>
public static class LabelText
{
    /// <summary>The value for <paramref name="key"/> in the current culture. Missing key falls back to the key itself so a no-satellite culture degrades gracefully. Composite strings carry format placeholders to be filled with <paramref name="args"/>.</summary>
    public static string T(string key, params object[] args)
    {
        var text = RMFreeCore.Localization.LocalizationService.T("Labels", key);
        // The catalog marks a missing entry as "[Labels.key]"; that marker is swapped for the bare
        // key.
        if (text == "[Labels." + key + "]") return key;
        return args.Length == 0 ? text : string.Format(System.Globalization.CultureInfo.CurrentCulture, text, args);
    }
}
