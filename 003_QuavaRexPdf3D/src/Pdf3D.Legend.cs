/*
 * Turns a project's legend overlays into plain rows, places the rows as boxes on pages, and paints
 * those boxes with GDI+. Capture reads the overlays under the project's lock and returns legends
 * of text and ARGB colour rows. Build measures those legends on a 1×1 bitmap and returns per-page
 * lists of boxes plus the common sidebar width. Draw paints a sequence of those boxes. Boxes with
 * no colour are painted as titles and the rest as swatch rows.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using MelviLor;
using GarmeRen;

namespace QuavaRex.Pdf3D;

public sealed record PdfLegendRow(string Text, int ColorArgb);
public sealed record PdfLegend(string Name, List<PdfLegendRow> Rows);
internal sealed record LegendLayout(List<List<LegendText>> Pages, float SidebarWidth);

internal static class PdfLegendLayout
{
    /// <summary>
    /// Each call returns a new pixel-sized font that the caller must dispose.
    /// </summary>
    internal static Font RowFont() => new("Segoe UI", 8, FontStyle.Regular, GraphicsUnit.Pixel);
    internal static Font TitleFont() => new("Segoe UI", 9, FontStyle.Bold, GraphicsUnit.Pixel);

    internal static LegendLayout Build(IReadOnlyList<PdfLegend> legends, CancellationToken token)
    {
        var pages = new List<List<LegendText>> { new() };
        using var bitmap = new Bitmap(1, 1);
        using var g = Graphics.FromImage(bitmap);
        using var rowFont = RowFont();
        using var titleFont = TitleFont();
        using var widthRowFont = new Font("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Pixel);
        using var widthTitleFont = new Font("Segoe UI", 10, FontStyle.Bold, GraphicsUnit.Pixel);
        // Each legend gets the wider of its title plus 16 and its widest row plus 36 (64 when it
        // has no rows), rounded up and clamped to 64–220. It is measured with fonts one pixel
        // larger than the drawing fonts. For example, a title measuring 100 and a row measuring
        // 150 give max(116, 186) = 186.
        var fittedWidths = legends.Select(legend => Math.Clamp(
            (float)Math.Ceiling(Math.Max(g.MeasureString(legend.Name, widthTitleFont).Width + 16,
                legend.Rows.Select(row => g.MeasureString(row.Text, widthRowFont).Width + 36).DefaultIfEmpty(64).Max())),
            64, 220)).ToArray();
        float sidebar = fittedWidths.DefaultIfEmpty(0).Max();
        // A sidebar of 186 gives 790 / 198 = 3.99, so 3 columns. With no legends the sidebar is 0,
        // which gives 65, clamped to 8.
        int columns = Math.Clamp((int)(790 / (sidebar + 12)), 1, 8);
        int page = 0, column = 0;
        float y = 105;
        float width = 0;
        void NextColumn()
        {
            // Page 0 has one column, so it moves straight to a new page; the short-circuit leaves
            // its column count alone. Later pages fill their columns before a new page is added.
            if (page == 0 || ++column == columns)
            {
                pages.Add(new()); page++; column = 0;
            }
            y = 105;
        }
        // On page 0 each box is right-aligned to x = 810. On later pages the column slots spread
        // so the first slot starts at 32 and the last ends at 810. Narrower legends are
        // right-aligned inside their sidebar-wide slot.
        float Left() => (page == 0 ? 810 - width :
            32 + (columns > 1 ? column * (778 - sidebar) / (columns - 1) : 0) + sidebar - width);

        for (int index = 0; index < legends.Count; index++)
        {
            token.ThrowIfCancellationRequested();
            var legend = legends[index];
            width = fittedWidths[index];
            float rowWidth = width - 36;
            // The title is wrapped to width - 16 and its height is capped at 90.
            float titleHeight = Math.Min(90,
                (float)Math.Ceiling(g.MeasureString(legend.Name, titleFont, (int)(width - 16)).Height) + 6);
            void AddTitle()
            {
                pages[page].Add(new(new RectangleF(Left(), y, width, titleHeight), legend.Name, null));
                y += titleHeight;
            }
            // Content lies between y = 105 and 525. A title without 15 units of room below it
            // moves to the next column.
            if (y + titleHeight + 15 > 525) NextColumn();
            AddTitle();
            foreach (var entry in legend.Rows)
            {
                // An empty row text becomes a space so that it still produces a swatch line.
                var text = string.IsNullOrEmpty(entry.Text) ? " " : entry.Text;
                while (text.Length > 0)
                {
                    token.ThrowIfCancellationRequested();
                    // `fitted` receives how many characters fit in a rowWidth × 280 box. The rest
                    // carries over to further parts of the same row.
                    g.MeasureString(text, rowFont, new SizeF(rowWidth, 280), StringFormat.GenericDefault, out int fitted, out int lines);
                    fitted = Math.Clamp(fitted, 1, text.Length);
                    // This steps back so that a surrogate pair is never split between two parts.
                    if (fitted < text.Length && char.IsHighSurrogate(text[fitted - 1])) fitted--;
                    var part = text[..fitted];
                    text = text[fitted..];
                    float height = Math.Max(14, (float)Math.Ceiling(g.MeasureString(part, rowFont, (int)rowWidth).Height) + 3);
                    // A part that overflows the column moves to the next one, and the legend title
                    // is repeated above it.
                    if (y + height > 525)
                    {
                        NextColumn();
                        AddTitle();
                    }
                    pages[page].Add(new(new RectangleF(Left(), y, width, height), part, entry.ColorArgb));
                    y += height;
                }
            }
            y += 6;
        }
        return new(pages, sidebar);
    }

    internal static void Draw(Graphics g, IEnumerable<LegendText> items)
    {
        using var title = TitleFont();
        using var rowFont = RowFont();
        using var dark = new SolidBrush(Color.FromArgb(36, 51, 68));
        using var line = new Pen(Color.FromArgb(216, 222, 228), 0.5F);
        using var swatchBackground = new SolidBrush(Color.FromArgb(241, 244, 247));
        using var format = new StringFormat { Trimming = StringTrimming.EllipsisCharacter };
        foreach (var entry in items)
        {
            var r = entry.Bounds;
            // A null colour marks a title, drawn in bold on a shaded box and trimmed with an
            // ellipsis.
            if (entry.Color is not int color)
            {
                g.FillRectangle(swatchBackground, r);
                g.DrawString(entry.Text, title, dark, new RectangleF(r.X + 8, r.Y + 3, r.Width - 16, r.Height - 6), format);
                continue;
            }
            g.DrawLine(line, r.X, r.Bottom, r.Right, r.Bottom);
            // This centres the 8-high swatch; a 14-high row gives r.Y + 3.
            float y = r.Y + (r.Height - 8) / 2;
            using var fill = new SolidBrush(Color.FromArgb(color));
            g.FillRectangle(fill, r.X + 7, y, 17, 8);
            g.DrawRectangle(line, r.X + 7, y, 17, 8);
            g.DrawString(entry.Text, rowFont, dark, new RectangleF(r.X + 30, r.Y + 1.5F, r.Width - 36, r.Height - 3));
        }
    }
}

public static class PdfLegendSnapshot
{
    public static List<PdfLegend> Capture(ProyectoGeom project, bool view3D)
    {
        var legends = new List<PdfLegend>();
        // The lock is held while usage is read, overlays are filtered and every definition is
        // loaded.
        lock (project.SyncGeom)
        {
            var used = ProjectLegendUsageService.GetUsedLegendNames(project).ToHashSet(StringComparer.OrdinalIgnoreCase);
            // Overlays are kept when they are visible in the requested view and their name is in
            // use. Names are compared without regard to case and each appears once.
            foreach (var name in project.LegendOverlays.Where(s =>
                s is not null && (view3D ? s.Visible3D : s.Visible2D) && used.Contains(s.LegendName))
                .Select(s => s.LegendName).Distinct(StringComparer.OrdinalIgnoreCase).ToArray())
            {
                var definition = ProjectLegendUsageService.LoadOverlayLegendDefinition(project, name);
                if (definition is null) continue;
                var items = definition.Items.Where(i => i is not null).ToList();
                var rows = new List<PdfLegendRow>();
                if (definition.IsNumeric)
                    items = items.OrderByDescending(i => i.MinValue).ToList();
                // With thresholds 10 and 5 after the descending sort, the rows read "≥ 10", "5 -
                // 10" and finally "< 5" in the null colour.
                if (definition.IsNumeric)
                {
                    for (int i = 0; i < items.Count; i++)
                        rows.Add(new(i == 0 ? $"≥ {Num(items[i].MinValue)}" :
                            $"{Num(items[i].MinValue)} - {Num(items[i - 1].MinValue)}", SondeoIntervalColor.ToArgb(items[i].ColorArgb)));
                    if (items.Count > 0)
                        rows.Add(new($"< {Num(items[^1].MinValue)}", SondeoIntervalColor.ToArgb(definition.NullColor)));
                }
                else
                {
                    // A null ExactValue becomes an empty label. A trailing "-" row in the null
                    // colour follows any items.
                    rows.AddRange(items.Select(i => new PdfLegendRow(i.ExactValue ?? "", SondeoIntervalColor.ToArgb(i.ColorArgb))));
                    if (items.Count > 0) rows.Add(new("-", SondeoIntervalColor.ToArgb(definition.NullColor)));
                }
                // Legends without rows are dropped. A blank definition name falls back to the
                // overlay name.
                if (rows.Count > 0)
                    legends.Add(new(string.IsNullOrWhiteSpace(definition.Name) ? name : definition.Name, rows));
            }
        }
        return legends;
    }
    /// <summary>
    /// Uses six significant digits in the current culture; null becomes "-".
    /// </summary>
    internal static string Num(double? value) => value?.ToString("G6", System.Globalization.CultureInfo.CurrentCulture) ?? "-";
}
