using System.Data.Common;
using System.Globalization;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Capas;

/// <summary>
/// Name is "table.column"; Expression is the quoted column under the R or C alias used in the
/// query.
/// </summary>
public sealed record CapaSelectionField(string Name, string Expression, DbColumnInfo Column);

public static class CapaSelection
{
    /// <summary>
    /// The last two operators take no right-hand value.
    /// </summary>
    public static IReadOnlyList<string> Operations { get; } = ["=", "<>", ">", ">=", "<", "<=", "LIKE", "NOT LIKE", "IS NULL", "IS NOT NULL"];

    /// <summary>
    /// One condition "expression operator value" for the editable WHERE text of CapaDataReader.ReadUnits: the value
    /// is read in the culture given (the current one when null) as a value of the field's kind and written as a
    /// literal of the engine. A value that does not suit the field throws ArgumentException.
    /// </summary>
    public static string Condition(CapaSelectionField field, string operation, string value, BlockDatabaseType engine, CultureInfo? culture)
    {
        if (!Operations.Contains(operation)) throw new ArgumentException("InvalidOperation");
        if (operation.StartsWith("IS ", StringComparison.Ordinal)) return field.Expression + " " + operation;
        culture ??= CultureInfo.CurrentCulture;
        bool access = engine is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;
        // MySQL and MariaDB also read a backslash inside a quoted string as an escape.
        string Text(string text) => "'" + (engine is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb ? text.Replace("\\", "\\\\") : text).Replace("'", "''") + "'";
        string literal;
        try
        {
            literal = operation.EndsWith("LIKE", StringComparison.Ordinal) ? Text(value) : DatabaseFieldValue.Kind(field.Column) switch
            {
                DatabaseFieldKind.Integer => long.Parse(value.Trim(), NumberStyles.Integer, culture).ToString(CultureInfo.InvariantCulture),
                DatabaseFieldKind.Number => double.Parse(value.Trim(), NumberStyles.Float | NumberStyles.AllowThousands, culture) is var number && double.IsFinite(number)
                    ? number.ToString("R", CultureInfo.InvariantCulture) : throw new FormatException(),
                DatabaseFieldKind.Text => Text(value),
                DatabaseFieldKind.Boolean => (value.Trim() switch { "1" => true, "0" => false, var t => bool.Parse(t) }) ? "TRUE" : "FALSE",
                DatabaseFieldKind.DateTime => (access ? "#" : "'") + DateTime.Parse(value, culture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + (access ? "#" : "'"),
                _ => throw new ArgumentException("UnsupportedField")
            };
        }
        catch (Exception ex) when (ex is FormatException or OverflowException)
        {
            throw new ArgumentException("InvalidFieldValue", ex);
        }
        return field.Expression + " " + operation + " " + literal;
    }
}
