/*
 * Filters blocks by one field of their value arrays, using either a numeric or a case-insensitive
 * text comparison. Each filter returns a mask aligned with the block list in which true means the
 * block matched and is to be removed. Raw reads the field, giving null when the array is absent or
 * too short. Text and TryNumber then turn that value into a string or a finite double.
 * DistinctValues lists the different values a field holds, up to a limit, so a threshold can be
 * picked from them.
 */
using System.Globalization;
using GarmeRen;

namespace GalvaRo.Blocks;

/// <summary>
/// Truncated is true when the limit stopped collection before every block was read.
/// </summary>
public sealed record BlockFieldValues(IReadOnlyList<string> Values, bool Truncated);

/// <summary>
/// Missing counts blocks with no usable number; Minimum and Maximum are null when no block had one.
/// </summary>
public sealed record BlockFieldFilterResult(
    bool[] Remove, int Removed, int Missing,
    double? Minimum, double? Maximum);

public static class BlockFieldFilter
{
    /// <summary>
    /// A negative index marks a field without stored values.
    /// </summary>
    public static bool IsNumeric(BlockFieldDef field) =>
        field.Index >= 0 && field.DataType is BlockFieldType.Integer or BlockFieldType.Single or BlockFieldType.Double;

    public static bool IsFilterable(BlockFieldDef field) =>
        IsNumeric(field) || (field.Index >= 0 && field.DataType == BlockFieldType.String);

    /// <summary>
    /// Ordinal, case-insensitive tests against the field text; absent values read as "", so Equal
    /// with "" matches them and Contains with "" matches every block. Missing is always 0 and min
    /// and max stay null.
    /// </summary>
    public static BlockFieldFilterResult CalculateText(
        IReadOnlyList<BlockEntity> blocks, int fieldIndex,
        BlockTextComparison comparison, string threshold,
        CancellationToken cancellation = default)
    {
        if (fieldIndex < 0 || !Enum.IsDefined(comparison) || threshold is null)
            throw new ArgumentException("InvalidParameters");
        var remove = new bool[blocks.Count];
        int removed = 0;
        for (int i = 0; i < blocks.Count; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            string value = Text(Raw(blocks[i], fieldIndex));
            remove[i] = comparison switch
            {
                BlockTextComparison.Equal => value.Equals(threshold, StringComparison.OrdinalIgnoreCase),
                BlockTextComparison.NotEqual => !value.Equals(threshold, StringComparison.OrdinalIgnoreCase),
                BlockTextComparison.Contains => value.Contains(threshold, StringComparison.OrdinalIgnoreCase),
                BlockTextComparison.NotContains => !value.Contains(threshold, StringComparison.OrdinalIgnoreCase),
                BlockTextComparison.StartsWith => value.StartsWith(threshold, StringComparison.OrdinalIgnoreCase),
                BlockTextComparison.EndsWith => value.EndsWith(threshold, StringComparison.OrdinalIgnoreCase),
                _ => false,
            };
            if (remove[i]) removed++;
        }
        return new BlockFieldFilterResult(remove, removed, 0, null, null);
    }

    /// <summary>
    /// Numeric fields are deduplicated by their round-trip formatted value, text fields
    /// case-insensitively, where the first spelling seen is kept.
    /// </summary>
    public static BlockFieldValues DistinctValues(
        IReadOnlyList<BlockEntity> blocks, BlockFieldDef field,
        CancellationToken cancellation = default, int limit = 1000)
    {
        if (!IsFilterable(field) || limit < 1)
            throw new ArgumentException("InvalidParameters");
        var values = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        bool truncated = false;
        foreach (var block in blocks)
        {
            cancellation.ThrowIfCancellationRequested();
            var raw = Raw(block, field.Index);
            string text;
            if (IsNumeric(field))
            {
                // Values in a numeric field that are not numbers are skipped rather than listed.
                if (!TryNumber(raw, out double number)) continue;
                text = number.ToString("R", CultureInfo.CurrentCulture);
            }
            else
            {
                text = Text(raw);
            }
            // Checking duplicates first means repeats never trigger truncation: with limit 2 and
            // values a, b, a, c, the list is a and b, and truncation happens at c.
            if (values.Contains(text)) continue;
            if (values.Count == limit) { truncated = true; break; }
            values.Add(text);
        }
        // Numeric values are ordered by value, so 9 comes before 10; the current culture both
        // formats and parses, so the round trip agrees.
        IEnumerable<string> ordered = IsNumeric(field)
            ? values.OrderBy(v => double.Parse(v, CultureInfo.CurrentCulture))
            : values.OrderBy(v => v, StringComparer.OrdinalIgnoreCase);
        return new BlockFieldValues(ordered.ToArray(), truncated);
    }

    private static object? Raw(BlockEntity block, int index) =>
        block.Values is not null && index < block.Values.Length ? block.Values[index] : null;

    /// <summary>
    /// Invariant formatting, so 1.5 becomes "1.5" on any machine.
    /// </summary>
    private static string Text(object? raw) =>
        raw is null or DBNull ? "" : Convert.ToString(raw, CultureInfo.InvariantCulture) ?? "";

    /// <summary>
    /// Blocks without a number are never removed, are counted as missing and stay out of min and
    /// max.
    /// </summary>
    public static BlockFieldFilterResult Calculate(IReadOnlyList<BlockEntity> blocks, int fieldIndex,
        BlockFieldComparison comparison, double threshold, CancellationToken cancellation = default)
    {
        if (fieldIndex < 0 || !Enum.IsDefined(comparison) || !double.IsFinite(threshold))
            throw new ArgumentException("InvalidParameters");
        var remove = new bool[blocks.Count];
        int removed = 0, missing = 0;
        double? min = null, max = null;
        for (int i = 0; i < blocks.Count; i++)
        {
            cancellation.ThrowIfCancellationRequested();
            var values = blocks[i].Values;
            if (!TryNumber(values is null || fieldIndex >= values.Length ? null : values[fieldIndex],
                    out var value)) { missing++; continue; }
            // Min and max cover every numeric value read, not only the removed ones.
            min = min.HasValue ? Math.Min(min.Value, value) : value;
            max = max.HasValue ? Math.Max(max.Value, value) : value;
            // Equal and NotEqual use exact double equality, so 0.1+0.2 does not equal 0.3.
            remove[i] = comparison switch
            {
                BlockFieldComparison.GreaterOrEqual => value >= threshold,
                BlockFieldComparison.Greater => value > threshold,
                BlockFieldComparison.Less => value < threshold,
                BlockFieldComparison.LessOrEqual => value <= threshold,
                BlockFieldComparison.Equal => value == threshold,
                BlockFieldComparison.NotEqual => value != threshold,
                _ => false,
            };
            if (remove[i]) removed++;
        }
        return new BlockFieldFilterResult(remove, removed, missing, min, max);
    }

    private static bool TryNumber(object? raw, out double value)
    {
        value = 0;
        // Null, DBNull and blank strings fail, so they count as missing and take no part in
        // comparisons or in min and max.
        if (raw is null or DBNull || raw is string text && string.IsNullOrWhiteSpace(text)) return false;
        // bool and DateTime are refused even though Convert could turn them into numbers.
        if (raw is bool or DateTime) return false;
        if (raw is string parseText)
            return double.TryParse(parseText, NumberStyles.Float, CultureInfo.InvariantCulture, out value) && double.IsFinite(value);
        // Any other type, such as char, counts as missing.
        if (raw is not (byte or sbyte or short or ushort or int or uint or long or ulong or float or double or decimal))
            return false;
        value = Convert.ToDouble(raw, CultureInfo.InvariantCulture);
        // Infinite or NaN float and double values count as missing too.
        return double.IsFinite(value);
    }
}
