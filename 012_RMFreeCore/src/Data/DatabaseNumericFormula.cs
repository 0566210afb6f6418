/*
 * Validates a user-typed arithmetic formula over numeric columns and turns it into engine-quoted
 * expression text or a per-row evaluator. Parse walks the text once, switching between expecting
 * an operand and expecting an operator. It resolves each field name against the schema and emits a
 * normalized string with spaced operators, point decimals and escaped names. Normalize supplies
 * the engine's quoting, and Compile re-reads that normalized string with a recursive-descent
 * parser, relying on Parse having already rejected malformed input. ConvertResult then fits a
 * computed double into the column's .NET type.
 */
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data;

/// <summary>One selectable operation in the numeric-formula UI.</summary>
public sealed record DatabaseFormulaOperation(string Symbol, string DescriptionKey);

/// <summary>Strict numeric expression syntax: fields, numbers, +,-,*,/, parentheses, and EXP(x).</summary>
public static class DatabaseNumericFormula
{
    /// <summary>
    /// Anchored by \G so it matches only at the index passed to Match; accepts forms such as 12,
    /// 1,5, .5, 3. and 2e-3, with a comma or a point as decimal separator.
    /// </summary>
    private static readonly Regex Number = new(@"\G(?:\d+(?:[.,]\d*)?|[.,]\d+)(?:[eE][+-]?\d+)?",
        RegexOptions.CultureInvariant);

    /// <summary>
    /// Symbols offered by the formula UI, each paired with a description key; opening and closing
    /// parentheses are separate entries.
    /// </summary>
    public static IReadOnlyList<DatabaseFormulaOperation> Operations { get; } =
        Array.AsReadOnly(new[]
        {
            new DatabaseFormulaOperation("+", "Add"), new DatabaseFormulaOperation("-", "Subtract"),
            new DatabaseFormulaOperation("*", "Multiply"), new DatabaseFormulaOperation("/", "Divide"),
            new DatabaseFormulaOperation("()", "Parentheses"), new DatabaseFormulaOperation(")", "CloseParenthesis"),
            new DatabaseFormulaOperation("EXP", "Exp")
        });

    /// <summary>
    /// Every rejection uses the same message and records the character index where parsing stopped
    /// in Data["Position"].
    /// </summary>
    private static ArgumentException Invalid(int position) =>
        new ArgumentException("InvalidFieldValue") { Data = { ["Position"] = position } };

    /// <summary>Validates and rewrites the expression with escaped identifiers.</summary>
    public static string Parse(string text, IEnumerable<DbColumnInfo> schema,
        Func<string, string> escape, bool postgreSql = false)
    {
        // Exact-name index, which throws from ToDictionary if the schema holds two identically
        // named columns; the second index groups names case-insensitively so a differently cased
        // spelling can still resolve when it is unambiguous.
        Dictionary<string, DbColumnInfo> byName = schema.ToDictionary(c => c.Name, StringComparer.Ordinal);
        Dictionary<string, DbColumnInfo[]> foldedFields = byName.Values
            .GroupBy(c => c.Name, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.ToArray(), StringComparer.OrdinalIgnoreCase);
        StringBuilder output = new();
        // depth counts open parentheses, EXP( included, and is capped at 64; operand is true while
        // a value must come next, so an operator, a closing parenthesis or the end of text is
        // accepted only once it turns false.
        int i = 0, depth = 0;
        bool operand = true;
        while (i < text.Length)
        {
            char c = text[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (operand)
            {
                // A sign in operand position is unary and leaves operand true, so --2 is accepted
                // and emitted as "- - 2".
                if (c is '+' or '-')
                {
                    // Keep the sign separate from the following operand.
                    output.Append(c).Append(' ');
                    i++;
                    continue;
                }
                if (c == '(')
                {
                    if (depth >= 64) throw Invalid(i);
                    output.Append('('); i++; depth++; continue;
                }
                Match number = Number.Match(text, i);
                if (number.Success)
                {
                    // Accept a decimal comma from the UI and emit the invariant decimal point.
                    output.Append(number.Value.Replace(',', '.'));
                    i += number.Length; operand = false; continue;
                }
                // Quoted names use "…", […] or `…`, and a doubled closing delimiter stands for one
                // literal character, so [a]]b] reads as a]b.
                bool quoted = c is '"' or '[' or '`';
                string raw;
                if (quoted)
                {
                    char close = c == '[' ? ']' : c;
                    StringBuilder quotedName = new();
                    i++;
                    bool closed = false;
                    while (i < text.Length)
                    {
                        c = text[i++];
                        if (c == close)
                        {
                            if (i < text.Length && text[i] == close) { quotedName.Append(close); i++; continue; }
                            closed = true; break;
                        }
                        quotedName.Append(c);
                    }
                    // Running out of text before a lone closing delimiter leaves closed false, so
                    // an unterminated name is rejected.
                    if (!closed) throw Invalid(i);
                    raw = quotedName.ToString();
                }
                else
                {
                    int start = i;
                    // Bare names start with a letter or underscore; any other character in operand
                    // position, such as * or ), fails here.
                    if (!char.IsLetter(c) && c != '_') throw Invalid(i);
                    while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_')) i++;
                    raw = text[start..i];
                    int afterWord = i;
                    while (afterWord < text.Length && char.IsWhiteSpace(text[afterWord])) afterWord++;
                    // A bare word followed, after optional spaces, by ( must be EXP in any letter
                    // case; it is written as upper-case EXP( and counts toward the same depth cap
                    // as a plain parenthesis.
                    if (afterWord < text.Length && text[afterWord] == '(')
                    {
                        if (!raw.Equals("EXP", StringComparison.OrdinalIgnoreCase) || depth >= 64) throw Invalid(i);
                        output.Append("EXP("); i = afterWord + 1; depth++; continue;
                    }
                }
                // On PostgreSQL quoted identifiers match case-sensitively; unquoted ones are looked up in
                // lower case and otherwise fall back to a single case-insensitive match.
                DbColumnInfo? match = null;
                if (postgreSql && !quoted)
                    byName.TryGetValue(raw.ToLowerInvariant(), out match);
                else
                    byName.TryGetValue(raw, out match);
                // Outside PostgreSQL, with columns Price and price a bare PRICE finds two folded
                // candidates and is rejected, while with only Price it resolves to Price; quoted
                // names on PostgreSQL never use this fallback.
                if (match is null && !(postgreSql && quoted)
                    && foldedFields.TryGetValue(raw, out DbColumnInfo[]? foldedMatches)
                    && foldedMatches.Length == 1)
                    match = foldedMatches[0];
                // Unknown names and non-numeric columns fail at the index just past the name.
                if (match is null || !DatabaseNumericFormula.IsNumeric(match))
                    throw Invalid(i);
                // The schema's own spelling is escaped rather than the typed text, so differently
                // cased input still yields the real column name.
                output.Append(escape(match.Name));
                operand = false;
                continue;
            }
            // Reached only after an operand: ) closes a group only if one is open, and a binary
            // operator is padded with spaces and switches back to expecting an operand.
            if (c == ')' && depth > 0) { output.Append(')'); i++; depth--; continue; }
            if (c is '+' or '-' or '*' or '/') { output.Append(' ').Append(c).Append(' '); i++; operand = true; continue; }
            throw Invalid(i);
        }
        // Blank text, a trailing operator or an unclosed parenthesis ends with operand still true
        // or depth above zero, reported at the text length.
        if (operand || depth != 0) throw Invalid(i);
        return output.ToString();
    }

    public static bool IsNumeric(DbColumnInfo field)
    {
        DatabaseFieldKind kind = DatabaseFieldValue.Kind(field);
        return kind is DatabaseFieldKind.Integer or DatabaseFieldKind.Number;
    }

    /// <summary>A result of Compile as a value of the numeric column's type, checked as the write
    /// checks it; null stays null. A result the column type cannot hold throws InvalidFieldValue.</summary>
    public static object? ConvertResult(DbColumnInfo column, double? value)
    {
        if (!IsNumeric(column)) throw new ArgumentException("InvalidFieldValue");
        object? converted;
        // For integral column types the double is rounded to the nearest integer with halves going
        // to the even neighbour, so 2.5 becomes 2 and 3.7 becomes 4; an out-of-range value raises
        // OverflowException, rethrown as InvalidFieldValue.
        try { converted = value is null ? null : Convert.ChangeType(value.Value, column.DataType, CultureInfo.InvariantCulture); }
        catch (OverflowException ex) { throw new ArgumentException("InvalidFieldValue", ex); }
        DatabaseFieldValue.Validate(column, converted);
        return converted;
    }

    /// <summary>Engine-specific identifier quoting for normalized expressions.</summary>
    public static string QuoteField(string name, BlockDatabaseType engine) => engine switch
    {
        BlockDatabaseType.PostgreSql => "\"" + name.Replace("\"", "\"\"") + "\"",
        BlockDatabaseType.MySql or BlockDatabaseType.MariaDb => "`" + name.Replace("`", "``") + "`",
        // Ace and Jet both accept bracket-delimited identifiers even when configured for ANSI quoted strings.
        BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE => "[" + name.Replace("]", "]]") + "]",
        _ => throw new ArgumentException("NoDatabaseSource")
    };

    /// <summary>Parses the UI syntax into a portable expression whose field tokens are escaped for the engine.</summary>
    public static string Normalize(string expression, IEnumerable<DbColumnInfo> fields, BlockDatabaseType engine)
    {
        // Undefined enum values fail here; defined engines without a quoting rule fail inside
        // QuoteField when the first field is written.
        if (!Enum.IsDefined(engine)) throw new ArgumentException("NoDatabaseSource");
        // Quoting doubles the engine's closing delimiter inside the name, which is exactly the
        // escape that Parse and Compile undo when reading quoted names.
        return Parse(expression, fields, name => QuoteField(name, engine), engine == BlockDatabaseType.PostgreSql);
    }

    /// <summary>Compiles the expression into a row evaluator using .NET floating-point arithmetic
    /// and Convert.ToDouble for field values.</summary>
    public static Func<Func<string, object?>, double?> Compile(string expression,
        IEnumerable<DbColumnInfo> fields, BlockDatabaseType engine)
    {
        string text = Normalize(expression, fields, engine);
        int at = 0;
        // The 256 limit counts every parenthesis and operator character anywhere in the normalized
        // text, even inside quoted names, and so bounds how deeply the closures built below can
        // nest.
        if (text.Length > 8192 || text.Count(c => c is '(' or '*' or '+' or '-' or '/') > 256)
            throw new ArgumentException("InvalidFieldValue");
        // Parsing happens once here; the returned delegate only runs the prebuilt closures for
        // each row.
        Func<Func<string, object?>, double?> root = ParseAdditive();
        return row =>
        {
            double? result = root(row);
            // Overflow to infinity is rejected rather than stored.
            if (result.HasValue && !double.IsFinite(result.Value)) throw new ArgumentException("InvalidFieldValue");
            // A null result, produced when any field it depends on is null, is returned unchanged.
            return result;
        };

        // Space and the three local parsers share the cursor at, each advancing it through text.
        void Space() { while (at < text.Length && char.IsWhiteSpace(text[at])) at++; }
        Func<Func<string, object?>, double?> ParseAdditive()
        {
            Func<Func<string, object?>, double?> left = ParseMultiplicative();
            Space();
            // Builds left-associative chains, so 8 - 3 - 2 becomes (8 - 3) - 2 = 3; copying left
            // into a before reassigning keeps each closure pointing at the previous chain instead
            // of itself.
            while (at < text.Length && text[at] is '+' or '-')
            {
                char op = text[at++];
                var right = ParseMultiplicative();
                Func<Func<string, object?>, double?> a = left;
                left = row => op == '+' ? a(row) + right(row) : a(row) - right(row);
                Space();
            }
            return left;
        }
        Func<Func<string, object?>, double?> ParseMultiplicative()
        {
            Func<Func<string, object?>, double?> left = ParsePrimary();
            Space();
            while (at < text.Length && text[at] is '*' or '/')
            {
                char op = text[at++];
                var right = ParsePrimary();
                Func<Func<string, object?>, double?> a = left;
                left = row => {
                    double? l = op == '*' ? a(row) : a(row);
                    double? r = right(row);
                    // Division by zero throws instead of yielding infinity; a null divisor does
                    // not equal zero, so it falls through and the nullable division gives null.
                    if (op == '/' && r == 0) throw new ArgumentException("InvalidFieldValue");
                    return op == '*' ? l * r : l / r;
                };
                Space();
            }
            return left;
        }
        Func<Func<string, object?>, double?> ParsePrimary()
        {
            Space();
            char c = text[at];
            // Unary signs bind tighter than * and /, so - 2 * 3 evaluates as (-2) * 3, and they
            // may repeat.
            if (c is '+' or '-')
            {
                at++;
                Func<Func<string, object?>, double?> next = ParsePrimary();
                return row => c == '-' ? -next(row) : next(row);
            }
            if (c == '(')
            {
                at++;
                Func<Func<string, object?>, double?> right = ParseAdditive();
                // Stepping one character past the group skips the ) that Parse guaranteed is
                // there.
                Space(); at++; return right;
            }
            if (c is '"' or '[' or '`')
            {
                char close = c == '[' ? ']' : c;
                at++;
                StringBuilder raw = new();
                while (at < text.Length)
                {
                    char current = text[at++];
                    if (current != close) { raw.Append(current); continue; }
                    // A doubled delimiter unescapes to one, so the row callback receives the
                    // column name as the schema spells it.
                    if (at < text.Length && text[at] == close) { raw.Append(close); at++; continue; }
                    break;
                }
                string quoted = raw.ToString();
                return row =>
                {
                    object? v = row(quoted);
                    // Null or DBNull values become null, which lifted arithmetic carries through
                    // the rest of the expression; other values are converted with the invariant
                    // culture.
                    return v is null or DBNull ? null : Convert.ToDouble(v, CultureInfo.InvariantCulture);
                };
            }
            // Parse always writes EXP( in upper case with no space, so this literal check catches
            // every call; EXP of null stays null.
            if (text.AsSpan(at).StartsWith("EXP("))
            {
                at += 4;
                Func<Func<string, object?>, double?> argument = ParseAdditive();
                Space(); at++; return row => { double? v = argument(row); return v is null ? null : Math.Exp(v.Value); };
            }
            // Anything else is a number literal that Parse already rewrote with a decimal point,
            // so invariant parsing reads it; it is parsed once and captured as a constant.
            Match n = Number.Match(text, at); at += n.Length;
            double value = double.Parse(n.Value, CultureInfo.InvariantCulture);
            return _ => value;
        }
    }
}
