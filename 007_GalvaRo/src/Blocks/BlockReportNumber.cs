using System.Globalization;
using GarmeRen;

namespace GalvaRo.Blocks;

public static partial class BlockReport
{
    /// <summary>
    /// The numeric value of a block field: null when the value is missing (null, DBNull or blank
    /// text). A value that is not a finite number throws <see cref="BlockReportValueException"/>
    /// with the given code.
    /// </summary>
    public static double? Number(BlockEntity block, BlockFieldDef field, string code)
    {
        object? raw = block.Values is not null && field.Index >= 0 && field.Index < block.Values.Length ? block.Values[field.Index] : null;
        if (raw is null or DBNull || raw is string blank && string.IsNullOrWhiteSpace(blank)) return null;
        double value = double.NaN;
        if (raw is string text) double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out value);
        else if (raw is byte or sbyte or short or ushort or int or uint or long or ulong or float or double or decimal)
            value = Convert.ToDouble(raw, CultureInfo.InvariantCulture);
        return double.IsFinite(value) ? value : throw new BlockReportValueException(code, field.Name, block);
    }
}
