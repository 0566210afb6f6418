/*
 * Rewrites a PostgreSQL condition so bare column names are double-quoted with their stored case,
 * letting them be typed in any case. QuoteFields scans the text with one token regex. It copies
 * string literals, quoted identifiers, dollar-quoted bodies, comments and numbers unchanged, and
 * replaces only name tokens that match a table column. Prepare applies this only to the PostgreSQL
 * engine and to non-blank conditions, reading the table schema when none is passed.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace RMFreeCore.Data.Infrastructure.PostgreSql;

public static class PostgreSqlSqlNames
{
    private static readonly Regex Token = new(
        "(?<string>[eE]'(?:''|\\\\.|[^'\\\\])*'|(?:[uU]&)?'(?:''|[^'])*')\n" +
        "|(?<quoted>\"(?:\"\"|[^\"])*\")\n" +
        "|(?<dollar>\\$(?:[A-Za-z_][A-Za-z_0-9]*)?\\$)\n" +
        "|(?<comment>--[^\\r\\n]*|/\\*)\n" +
        "|(?<number>(?:\\d+(?:\\.\\d*)?|\\.\\d+)(?:[eE][+-]?\\d+)?)\n" +
        "|(?<name>[\\p{L}_][\\p{L}\\p{N}_$]*)",
        RegexOptions.IgnorePatternWhitespace | RegexOptions.CultureInvariant);

    /// <summary>
    /// These words are never quoted, even when a column has the same name, such as a column called
    /// date.
    /// </summary>
    private static readonly HashSet<string> Keywords = new(
        "AND OR NOT IS NULL TRUE FALSE UNKNOWN BETWEEN IN LIKE ILIKE SIMILAR TO ESCAPE DISTINCT FROM CASE WHEN THEN ELSE END AS AT TIME ZONE COLLATE CURRENT_DATE CURRENT_TIME CURRENT_TIMESTAMP LOCALTIME LOCALTIMESTAMP SELECT EXISTS ALL ANY SOME ARRAY ROW CAST EXTRACT LEADING TRAILING BOTH FOR OVERLAPS INTERVAL DATE TIMESTAMP".Split(' '),
        StringComparer.OrdinalIgnoreCase);

    public static string Prepare(IDatabaseEngine engine, string table, string condition,
        IEnumerable<DbColumnInfo>? schema = null)
    {
        return engine is PostgreSqlDatabaseEngine &&
               !string.IsNullOrWhiteSpace(condition)
            ? QuoteFields(condition, (schema ?? engine.GetTableSchema(table))
                .Select(c => c.Name))
            : condition;
    }

    public static string QuoteFields(string condition, IEnumerable<string> fields)
    {
        // Names are grouped case-insensitively, and a group holds every spelling that differs only
        // in case, for example "Name" and "name".
        var names = fields.GroupBy(n => n, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.ToArray(), StringComparer.OrdinalIgnoreCase);
        var result = new StringBuilder(condition.Length);
        var cursor = 0;
        foreach (Match match in Token.Matches(condition))
        {
            // This skips tokens lying inside a dollar body or comment that has already been copied
            // whole.
            if (match.Index < cursor)
                continue;
            result.Append(condition, cursor, match.Index - cursor);
            var text = match.Value;
            cursor = match.Index + match.Length;
            if (match.Groups["dollar"].Success)
            {
                // A dollar-quoted body is copied through its matching closing tag. If there is no
                // closing tag, the condition is returned unchanged.
                var end = condition.IndexOf(text, cursor, StringComparison.Ordinal);
                if (end < 0)
                    return condition;
                cursor = end + text.Length;
                result.Append(condition, match.Index, cursor - match.Index);
                continue;
            }
            if (text == "/*")
            {
                // The depth counter allows nested comments, and an unterminated comment is copied
                // through to the end of the text.
                var depth = 1;
                while (cursor < condition.Length && depth > 0)
                {
                    if (condition.AsSpan(cursor).StartsWith("/*"))
                    {
                        depth++;
                        cursor += 2;
                    }
                    else if (condition.AsSpan(cursor).StartsWith("*/"))
                    {
                        depth--;
                        cursor += 2;
                    }
                    else
                    {
                        cursor++;
                    }
                }
                result.Append(condition, match.Index, cursor - match.Index);
                continue;
            }
            // A SELECT anywhere stops the rewrite and returns the original text, which leaves
            // subqueries exactly as typed.
            if (match.Groups["name"].Success &&
                text.Equals("SELECT", StringComparison.OrdinalIgnoreCase))
                return condition;
            var next = cursor;
            while (next < condition.Length && char.IsWhiteSpace(condition[next]))
                next++;
            var previous = match.Index - 1;
            while (previous >= 0 && char.IsWhiteSpace(condition[previous]))
                previous--;
            // A name qualifies when it is not a keyword, is not followed by "(" (a function call)
            // or "." (a qualifier), and is not preceded by ":" (a cast target) or "@".
            var candidate = match.Groups["name"].Success &&
                !Keywords.Contains(text) &&
                !(next < condition.Length && condition[next] is '(' or '.') &&
                !(previous >= 0 && condition[previous] is ':' or '@');
            // An exact lowercase match wins; otherwise the single spelling is used, and several
            // spellings with none lowercase leave the name unquoted. With columns "Nombre" and
            // "nombre", typing NOMBRE gives "nombre"; with only "Nombre", typing nombre gives
            // "Nombre".
            var field = candidate && names.TryGetValue(text, out var matches)
                ? matches.FirstOrDefault(n => n == text.ToLowerInvariant()) ??
                    (matches.Length == 1 ? matches[0] : null)
                : null;
            if (field is not null)
                text = $"\"{field.Replace("\"", "\"\"")}\"";
            result.Append(text);
        }
        // Text after the last token is copied unchanged.
        result.Append(condition, cursor, condition.Length - cursor);
        return result.ToString();
    }
}
