using System.Text;

namespace QuavaRex.Labels;

/// <summary>
/// TSV clipboard support for one ordered field of a table. Quoted fields can
/// contain tabs and line breaks, matching the clipboard format produced by
/// spreadsheet and table applications.
/// </summary>
public static class LabelClipboard
{
    /// <summary>Converts clipboard text to non-empty cells in reading order.</summary>
    public static string[] Parse(string text)
    {
        // Whitespace-only cells are dropped, so blank rows and trailing tabs add no labels; an
        // empty or blank text yields an empty array.
        var cells = new List<string>();
        var cell = new StringBuilder();
        var quoted = false;
        var atStart = true;

        for (var i = 0; i < text.Length; i++)
        {
            var ch = text[i];
            if (quoted)
            {
                if (ch == '"' && i + 1 < text.Length && text[i + 1] == '"')
                {
                    cell.Append('"');
                    i++;
                }
                else if (ch == '"') quoted = false;
                else cell.Append(ch);
                continue;
            }

            // A quote opens a quoted field only as the first character of a cell; elsewhere it is
            // kept as a literal character.
            if (ch == '"' && atStart)
            {
                quoted = true;
                atStart = false;
                continue;
            }
            if (ch is '\t' or '\n' or '\r')
            {   // CRLF is one row break, not two cells.
                Flush();
                // A lone CR or LF is also a break; a blank row between breaks makes an empty cell,
                // which Flush drops.
                if (ch == '\r' && i + 1 < text.Length && text[i + 1] == '\n') i++;
            }
            else
            {
                cell.Append(ch);
                atStart = false;
            }
        }

        // An unclosed quote fails the whole paste instead of swallowing the rest of the text into
        // one cell.
        if (quoted) throw new ArgumentException("ClipboardInvalid");
        Flush();
        return [.. cells];

        void Flush()
        {
            var value = cell.ToString();
            if (!string.IsNullOrWhiteSpace(value)) cells.Add(value);
            cell.Clear();
            atStart = true;
            // The limit is checked after every cell, so a huge paste fails early instead of
            // building the whole list.
            if (cells.Count > 1_000_000) throw new ArgumentException("TooManyLabels");
        }
    }

    /// <summary>Joins cells in rows that Excel pastes into vertical fields.</summary>
    public static string Format(IEnumerable<string> cells) =>
        string.Join(Environment.NewLine,
            cells.Select(value => value.IndexOfAny(['"', '\t', '\r', '\n']) < 0
                ? value
                : "\"" + value.Replace("\"", "\"\"") + "\""));
}
