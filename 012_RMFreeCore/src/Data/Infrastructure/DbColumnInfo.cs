/*
 * Describes one table column as an engine's schema reading reports it. DatabaseFieldValue and the
 * engines' field parameters read these properties to validate, parse and type values.
 */
namespace RMFreeCore.Data.Infrastructure;

public sealed class DbColumnInfo
{
    public string Name { get; set; } = "";
    public Type DataType { get; set; } = typeof(object);
    public bool IsKey { get; set; }
    public bool IsNullable { get; set; }
    public int? MaxLength { get; set; }
    public string? SqlTypeName { get; set; }
    public bool IsReadOnly { get; set; }
    public bool IsAutoIncrement { get; set; }
    public int? NumericPrecision { get; set; }
    public int? NumericScale { get; set; }
}
