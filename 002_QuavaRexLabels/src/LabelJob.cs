/*
 * Checks sources and series settings once, then builds any label on demand from its index, never
 * holding the expanded list. The indexer splits an index into copy, source, first-series and
 * second-series positions and fills the code and text templates. A preview shares the original's
 * data, caps Count and hands every lookup back to the original. LabelPagination checks a
 * millimetre layout, fits a grid of slots, and yields rectangles with label indices below count,
 * with Skip leaving leading slots of the first page empty.
 */
using System.Drawing;
using System.Globalization;
using System.Text.RegularExpressions;

namespace QuavaRex.Labels;

/// <summary>Deterministic expansion of sources, series and copies into randomly accessible labels.</summary>
public sealed class LabelJob
{
    /// <summary>
    /// Non-null only on a preview, whose indexer forwards each lookup to this job.
    /// </summary>
    private readonly LabelJob? previewOf;
    private readonly LabelSource[] sources;
    private readonly LabelOptions options;
    /// <summary>
    /// n1 and n2 are the value counts of the two series, 1 when a series is off; unique is sources
    /// × n1 × n2.
    /// </summary>
    private readonly int n1, n2, unique;
    /// <summary>
    /// Fixed once, so every label of the job shows the same date.
    /// </summary>
    private readonly string date;

    /// <summary>Snapshot of the settings used to build the job.</summary>
    public LabelOptions Options => options.Clone();
    /// <summary>Total printable labels.</summary>
    public int Count { get; }
    /// <summary>Distinct labels before copies are expanded.</summary>
    public int UniqueCount => unique;

    private LabelJob(LabelJob original, int maximum)
    {
        previewOf = original;
        sources = original.sources;
        options = original.options;
        n1 = original.n1;
        n2 = original.n2;
        date = original.date;
        // A job of 250 labels previewed with maximum 10 has Count 10.
        Count = Math.Min(original.Count, maximum);
        // A preview's Unique() walks indices 0 to Count − 1 directly, so unique just mirrors the
        // capped count.
        unique = Count;
    }
    /// <summary>Small clone for UI preview; full print still uses the original job.</summary>
    public LabelJob Preview(int maximum = 10)
        => maximum < 1 ? throw new ArgumentOutOfRangeException(nameof(maximum)) : new LabelJob(this, maximum);

    /// <param name="sources">At least one hole/depth/sample source.</param>
    /// <param name="settings">Values are copied.</param>
    /// <param name="today">Use the supplied date so validation and printing cannot cross midnight.</param>
    public LabelJob(IEnumerable<LabelSource> sources, LabelOptions settings, DateTime? today = null)
    {
        // Cloned so that later edits to the caller's settings cannot change labels already
        // counted.
        options = settings.Clone();
        this.sources = sources.ToArray();
        date = (today ?? DateTime.Today).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);

        if (this.sources.Length == 0) throw new ArgumentException("NoSources");
        // Each depth present must be finite and non-negative, and with both present To must exceed
        // From, so 2.5 to 2.5 fails.
        if (this.sources.Any(s =>
                s.From is { } from && (!double.IsFinite(from) || from < 0)
             || s.To is { } to && (!double.IsFinite(to) || to < 0)
             || (s.From is { } f && s.To is { } t && t <= f)))
            throw new ArgumentException("InvalidSampleDepths");

        int SeriesValueCount(bool enabled, int start, int end, int step)
        {
            if (!enabled) return 1;
            if (start < 0 || end < start || step < 1) throw new ArgumentException("InvalidSeries");
            // Start 1, End 10, Step 4 gives 1, 5, 9: (10 − 1) / 4 + 1 = 3, and End need not be
            // reached.
            return checked((end - start) / step + 1);
        }

        n1 = SeriesValueCount(options.Series, options.Start, options.End, options.Step);
        n2 = SeriesValueCount(options.Series2, options.Start2, options.End2, options.Step2);
        // Multiplying in long lets an oversized product reach the limit check instead of wrapping;
        // Copies below 1 is rejected on the same line.
        long total = (long)this.sources.Length * n1 * n2 * options.Copies;
        if (options.Copies < 1 || total > 1_000_000 || total < 1) throw new ArgumentException("TooManyLabels");
        unique = checked(this.sources.Length * n1 * n2);
        Count = (int)total;
        // Building label 0 makes bad templates, unknown tokens and missing values fail at
        // construction rather than mid-print.
        _ = this[0]; // fail invalid templates early
    }

    /// <summary>Zero-based label; throws for an out-of-range index.</summary>
    public LabelRecord this[int index]
    {
        get
        {
            if (index < 0 || index >= Count) throw new ArgumentOutOfRangeException(nameof(index));
            if (previewOf is not null) return previewOf[index];
            // With 3 unique labels and 2 copies, CompleteSets prints 0,1,2,0,1,2; otherwise each
            // label's copies sit together: 0,0,1,1,2,2.
            int uniqueIndex = options.CompleteSets ? index % unique : index / options.Copies;
            var source = sources[uniqueIndex / (n1 * n2)];
            // The second series varies fastest, then the first, then the source: with n1 = 3, n2 =
            // 2, unique index 7 gives source 1, a = 0, b = 1.
            int a = uniqueIndex / n2 % n1, b = uniqueIndex % n2;

            string Expand(string template)
            {
                // Reject unknown/unclosed braces by removing complete tokens first.
                string residue = Regex.Replace(template, @"\{([^{}:]+)(?::([^{}]+))?\}", "");
                // Once every well-formed token is removed, any brace left over means a malformed
                // template, such as "{N" or "{N}}".
                if (residue.Contains('{') || residue.Contains('}')) throw new ArgumentException("InvalidTemplate");
                return Regex.Replace(template, @"\{([^{}:]+)(?::([^{}]+))?\}", match =>
                {
                    string key = match.Groups[1].Value;
                    // The text after the colon is a .NET format string, so "{N:000}" turns 7 into
                    // "007".
                    string? format = match.Groups[2].Success ? match.Groups[2].Value : null;
                    object? value = key switch
                    {
                        "Sondeo" => source.Hole,
                        "Desde" => source.From,
                        "Hasta" => source.To,
                        "HastaCm" => source.To is { } to ? Math.Round(to * 100) : null,
                        "Muestra" => source.Sample,
                        "Texto" => source.Text,
                        "N" => options.Start + a * options.Step,
                        "N2" => options.Start2 + b * options.Step2,
                        "Tipo" => options.SampleType,
                        "Repeticion" => options.RepeatCode,
                        "Fecha" => date,
                        _ => throw new ArgumentException("UnknownToken")
                    };
                    // A token whose source has no value, such as an absent depth, stops the label
                    // rather than printing blank.
                    if (value is null) throw new ArgumentException("MissingTokenValue");
                    // A format can only apply to numbers; "{Sondeo:000}" is rejected.
                    if (format is not null && value is not IFormattable) throw new ArgumentException("InvalidTemplate");
                    try { return (value as IFormattable)?.ToString(format, CultureInfo.InvariantCulture) ?? value.ToString() ?? ""; }
                    catch (FormatException) { throw new ArgumentException("InvalidTemplate"); }
                });
            }

            // Prefix and Suffix are added around the expanded code and are not themselves scanned
            // for tokens.
            string code = options.Prefix + Expand(options.CodeTemplate) + options.Suffix;
            string text = Expand(options.TextTemplate);
            if (string.IsNullOrWhiteSpace(code) || code.Length > 2000 || text.Length > 2000)
                throw new ArgumentException("InvalidCode");
            // The " · " separator appears only when there is a footer, so with no footer and Date
            // on the footer is just the date.
            return new LabelRecord(code, text,
                options.Footer + (options.Date ? (options.Footer.Length > 0 ? " · " : "") + date : ""));
        }
    }

    /// <summary>Distinct labels in generation order, without printer copies.</summary>
    public IEnumerable<LabelRecord> Unique()
    {
        // In a job without CompleteSets, copies of a label are adjacent, so every Copies-th index
        // is a distinct label.
        if (previewOf is not null)
            for (int i = 0; i < Count; i++) yield return this[i];
        else
            for (int i = 0; i < unique; i++) yield return this[options.CompleteSets ? i : i * options.Copies];
    }
}

/// <summary>Physical page grid. Columns and rows are never refit to an existing queue.</summary>
public sealed class LabelPagination
{
    public LabelOptions Options { get; }
    public int Columns { get; }
    public int Rows { get; }
    public int Capacity => Columns * Rows;
    public int Pages { get; }
    /// <summary>
    /// On a roll the page is a single label.
    /// </summary>
    public float PageWidth => Options.Roll ? Options.Width : Options.PageWidth;
    public float PageHeight => Options.Roll ? Options.Height : Options.PageHeight;

    public LabelPagination(LabelOptions options, int count)
    {
        Options = options.Clone();
        var o = Options;
        if (new[] { o.Width, o.Height, o.PageWidth, o.PageHeight, o.Padding, o.Margin,
            o.GapX, o.GapY, o.OffsetX, o.OffsetY, o.FontSize, o.CodeWidth, o.CodeHeight }.Any(v => !float.IsFinite(v))
            || o.CodeWidth < 0 || o.CodeHeight < 0
            || o.Width < 10 || o.Height < 10 || o.Width > 500 || o.Height > 1000
            || o.Padding < 0 || o.Padding * 2 >= Math.Min(o.Width, o.Height) || o.Margin < 0 || o.GapX < 0 || o.GapY < 0
            || o.FontSize < 4 || o.FontSize > 72 || o.Dpi < 72 || o.Dpi > 1200)
            throw new ArgumentException("InvalidLayout");

        // n labels need only n − 1 gaps, hence the extra GapX; 0.001 absorbs float rounding.
        // Defaults: (210 − 14 + 2.5) / 62.5 = 3.18, so 3 columns.
        Columns = o.Roll ? 1 : (int)Math.Floor((o.PageWidth - 2 * o.Margin + o.GapX + 0.001) / (o.Width + o.GapX));
        // Defaults: (297 − 14 + 0) / 30 = 9.43, so 9 rows and 27 slots.
        Rows = o.Roll ? 1 : (int)Math.Floor((o.PageHeight - 2 * o.Margin + o.GapY + 0.001) / (o.Height + o.GapY));
        if (Columns < 1 || Rows < 1 || Columns > 100 || Rows > 100 || o.Skip < 0 || o.Skip >= Capacity || count < 1)
            throw new ArgumentException("InvalidLayout");
        // Ceiling of (count + Skip) / Capacity: 30 labels, Skip 2, Capacity 27 gives 58 / 27 = 2
        // pages.
        Pages = checked(count + o.Skip + Capacity - 1) / Capacity;
    }

    /// <summary>Slots of a zero-based page in reading order; skip slots yield no label.</summary>
    public IEnumerable<(int Index, RectangleF Area)> Slots(int page, int count)
    {
        if (page < 0 || page >= Pages) throw new ArgumentOutOfRangeException(nameof(page));
        for (int slot = 0; slot < Capacity; slot++)
        {
            // Skipped slots on page 0 give negative indices, and slots past the last label give
            // indices ≥ count; both are passed over.
            int index = page * Capacity + slot - Options.Skip;
            if (index < 0 || index >= count) continue;
            // Slots fill rows left to right: with 3 columns, slot 4 is column 1, row 1, so x = 7 +
            // 62.5 + OffsetX under default sizes.
            yield return (index, new RectangleF(
                (Options.Roll ? 0 : Options.Margin) + slot % Columns * (Options.Width + Options.GapX) + Options.OffsetX,
                (Options.Roll ? 0 : Options.Margin) + slot / Columns * (Options.Height + Options.GapY) + Options.OffsetY,
                Options.Width, Options.Height));
        }
    }
}
