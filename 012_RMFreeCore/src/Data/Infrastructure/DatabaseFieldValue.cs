/*
 * Classifies a column's CLR type, checks a value against the column's constraints, maps the column
 * to an ADO.NET DbType, and parses user text into a column value. Parse uses Kind to pick a parser
 * and Number for numeric kinds, then finishes with Validate, so every value it returns has passed
 * the same checks as a directly validated one. Failures are ArgumentExceptions whose message is a
 * short code such as "InvalidFieldValue" or "FieldPrecision".
 */
using System.Data;
using System.Globalization;

namespace RMFreeCore.Data.Infrastructure;

public static class DatabaseFieldValue
{
    /// <summary>
    /// Integral types of any width and sign map to Integer, and float, double and decimal map to
    /// Number. Guid, TimeSpan, DateTimeOffset and DateOnly have TypeCode Object, so they are
    /// recognised by comparing the type itself. Anything else is Unsupported.
    /// </summary>
    public static DatabaseFieldKind Kind(DbColumnInfo column) =>
        Type.GetTypeCode(column.DataType) switch
        {
            TypeCode.SByte or TypeCode.Byte or TypeCode.Int16 or TypeCode.UInt16 or
            TypeCode.Int32 or TypeCode.UInt32 or TypeCode.Int64 or TypeCode.UInt64
                => DatabaseFieldKind.Integer,
            TypeCode.Single or TypeCode.Double or TypeCode.Decimal => DatabaseFieldKind.Number,
            TypeCode.Char or TypeCode.String => DatabaseFieldKind.Text,
            TypeCode.Boolean => DatabaseFieldKind.Boolean,
            TypeCode.DateTime => DatabaseFieldKind.DateTime,
            _ => column.DataType == typeof(Guid) ? DatabaseFieldKind.Unique :
                column.DataType == typeof(TimeSpan) ? DatabaseFieldKind.Duration :
                    column.DataType == typeof(DateTimeOffset) || column.DataType == typeof(DateOnly)
                        ? DatabaseFieldKind.DateTime : DatabaseFieldKind.Unsupported
        };

    public static void Validate(DbColumnInfo column, object? value)
    {
        // The checks run in a fixed order. Read-only and auto-increment columns are refused even
        // when the value is null. After that, null is accepted only for nullable columns.
        if (column.IsReadOnly || column.IsAutoIncrement)
            throw new ArgumentException("ReadOnlyField");
        if (Kind(column) == DatabaseFieldKind.Unsupported)
            throw new ArgumentException("UnsupportedField");
        if (value is null)
        {
            if (!column.IsNullable)
                throw new ArgumentException("NullNotAllowed");
            return;
        }
        // The runtime type must equal DataType exactly, so an int value for an Int64 column is
        // refused rather than widened.
        if (value.GetType() != column.DataType)
            throw new ArgumentException("InvalidFieldValue");
        if (value is double d && !double.IsFinite(d) ||
            value is float f && !float.IsFinite(f))
            throw new ArgumentException("InvalidFieldValue");
        // A MaxLength of null or 0 means no length limit.
        if (value is string text && column.MaxLength is > 0 && text.Length > column.MaxLength.Value)
            throw new ArgumentException("FieldTooLong");
        if (value is decimal number)
        {
            // Scale check: with scale 2, the value 1.234 rounds to 1.23, which differs, so it
            // fails, while 1.20 passes. Scales above 28 are skipped because decimal.Round accepts
            // at most 28.
            if (column.NumericScale is int scale and >= 0 and <= 28 &&
                decimal.Round(number, scale) != number)
                throw new ArgumentException("FieldPrecision");
            if (column.NumericPrecision is int precision and > 0 &&
                column.NumericScale is int instance and >= 0)
            {
                // Integer-digit check: precision 5 with scale 2 leaves 3 integer digits, so the
                // absolute value must be below 10^3. For example, 999.99 passes and 1000 fails.
                // Powers from 10^29 up do not fit in a decimal, hence the limit of under 29.
                var integerDigits = precision - instance;
                if (integerDigits >= 0 && integerDigits < 29 &&
                    Math.Abs(number) >= (decimal)Math.Pow(10, integerDigits))
                    throw new ArgumentException("FieldPrecision");
            }
        }
    }

    /// <summary>
    /// Covers the same types as Kind but gives each its own DbType, for example TimeSpan as Time
    /// and DateOnly as Date. An unsupported type throws instead of falling back to a default.
    /// </summary>
    public static DbType ParameterType(DbColumnInfo column) =>
        Type.GetTypeCode(column.DataType) switch
        {
            TypeCode.Byte => DbType.Byte,
            TypeCode.SByte => DbType.SByte,
            TypeCode.Int16 => DbType.Int16,
            TypeCode.UInt16 => DbType.UInt16,
            TypeCode.Int32 => DbType.Int32,
            TypeCode.UInt32 => DbType.UInt32,
            TypeCode.Int64 => DbType.Int64,
            TypeCode.UInt64 => DbType.UInt64,
            TypeCode.Single => DbType.Single,
            TypeCode.Double => DbType.Double,
            TypeCode.Decimal => DbType.Decimal,
            TypeCode.Boolean => DbType.Boolean,
            TypeCode.DateTime => DbType.DateTime,
            TypeCode.Char or TypeCode.String => DbType.String,
            _ => column.DataType == typeof(Guid) ? DbType.Guid :
                column.DataType == typeof(TimeSpan) ? DbType.Time :
                    column.DataType == typeof(DateOnly) ? DbType.Date :
                        column.DataType == typeof(DateTimeOffset) ? DbType.DateTimeOffset :
                            throw new ArgumentException("UnsupportedField")
        };

    /// <summary>
    /// Reads text typed by the user as a value of the column's type and checks it with Validate;
    /// isNull gives null. Text that does not parse throws ArgumentException("InvalidFieldValue").
    /// </summary>
    public static object? Parse(DbColumnInfo column, string text, bool isNull, CultureInfo culture)
    {
        object? value;
        try
        {
            // The underlying non-nullable type picks char versus string and DateTimeOffset versus
            // DateTime here, and sets the numeric target in Number.
            Type type = Nullable.GetUnderlyingType(column.DataType) ?? column.DataType;
            // With isNull the text is ignored entirely, and Validate still rejects the null for a
            // non-nullable column. Booleans accept "1" and "0" in addition to what bool.Parse
            // accepts.
            value = isNull ? null : Kind(column) switch
            {
                DatabaseFieldKind.Integer or DatabaseFieldKind.Number => Number(text, type, culture),
                DatabaseFieldKind.Text => type == typeof(char) ? char.Parse(text) : text,
                DatabaseFieldKind.Boolean => text.Trim() switch { "1" => true, "0" => false, var t => bool.Parse(t) },
                DatabaseFieldKind.DateTime => type == typeof(DateTimeOffset)
                    ? DateTimeOffset.Parse(text, culture) : DateTime.Parse(text, culture),
                DatabaseFieldKind.Unique => Guid.Parse(text.Trim()),
                DatabaseFieldKind.Duration => TimeSpan.Parse(text.Trim(), culture),
                _ => throw new ArgumentException("UnsupportedField")
            };
        }
        catch (Exception ex) when (ex is FormatException or OverflowException or InvalidCastException)
        {
            // Only parse and conversion failures are rewrapped, with the original exception kept
            // as inner. Other exceptions pass through unchanged, such as the UnsupportedField
            // ArgumentException.
            throw new ArgumentException("InvalidFieldValue", ex);
        }
        Validate(column, value);
        return value;
    }

    /// <summary>
    /// Float and double columns parse as double, allowing an exponent and thousands separators, and
    /// are then converted. Every other numeric column parses as decimal, so "1e3" gives 1000. For
    /// non-decimal columns a fraction such as "2.5" throws FormatException, and converting 300 to
    /// byte throws OverflowException. Parse turns both into InvalidFieldValue.
    /// </summary>
    private static object Number(string text, Type type, CultureInfo culture)
    {
        if (type == typeof(double) || type == typeof(float))
            return Convert.ChangeType(double.Parse(text.Trim(), NumberStyles.Float | NumberStyles.AllowThousands, culture), type, culture);
        decimal number = decimal.Parse(text.Trim(), NumberStyles.Number | NumberStyles.AllowExponent, culture);
        if (type != typeof(decimal) && number != decimal.Truncate(number)) throw new FormatException();
        return Convert.ChangeType(number, type, culture);
    }
}
