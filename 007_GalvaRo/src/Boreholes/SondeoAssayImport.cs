using GalvaRo.Blocks;
using GarmeRen;
using System.Globalization;
using System.Text.RegularExpressions;

namespace GalvaRo.Boreholes;

/// <summary>
/// Static helper class for importing and processing borehole assay data with support for unit detection,
/// special value handling, and data type inference.
/// </summary>
public static class SondeoAssayImport
{
    /// <summary>
    /// Contains common unit abbreviations and symbols used in borehole assay data files.
    /// </summary>
    public readonly static string[] CommonUnits = [
        "", "%", "ppm", "ppb", "g/t", "mg/kg", "µg/kg", "kg/t", "g/kg", "mg/t", "oz/t" ];

    /// <summary>Splits a header like "Zn (ppm)" into its field name ("Zn") and unit ("ppm").</summary>
    /// <remarks>The unit is taken only when the string in brackets is a known unit,<br/>
    /// so a name with brackets that are part of the name itself is left untouched.</remarks>
    public static (string Name, string Unit) SplitHeader(string header)
    {
        var match = Regex.Match(header, @"^\s*(.+?)\s*[\(\[]\s*([^()\[\]]+)\s*[\)\]]\s*$");

        // A trailing "_unit" is accepted too, as long as it is one of the known units
        if (!match.Success)
            match = Regex.Match(header, @"^\s*(.*\S)\s*_\s*([^_]+)\s*$");

        if (match.Success)
        {
            string unit = match.Groups[2].Value.Trim();
            string canonical = CommonUnits.FirstOrDefault(
                u => u.Equals(unit, StringComparison.OrdinalIgnoreCase));

            if (canonical != null)
                return (match.Groups[1].Value.Trim(), canonical);
        }

        return (header.Trim(), "");
    }

    public static bool NotAnalyzed(string text)
    {
        if (BlockTableImport.Missing(text))
            return true;

        string normalized = Regex.Replace(text.Trim().ToLowerInvariant(), @"[\s./_-]", "");

        return normalized is "na"
            or "sd"
            or "null"
            or "none"
            or "notanalysed"
            or "notanalyzed"
            or "noanalizado"
            or "sindatos";
    }

    public static bool BelowDetection(string text, out double limit)
    {
        text = text.Trim();
        limit = 0;

        if (text.StartsWith("<=", StringComparison.Ordinal))
            text = text[2..];
        else if (text.StartsWith('<') || text.StartsWith('≤'))
            text = text[1..];
        else
            return false;

        return BlockTableImport.Number(text.Trim(), out limit) && limit >= 0;
    }

    /// <summary>
    /// Determines whether the field type holds numeric values.
    /// </summary>
    public static bool Numeric(BlockFieldType type) =>
        (uint)type <= (uint)BlockFieldType.Double;

    /// <summary>Infers a column type from the values of its assay cells, which may also hold special values.</summary>
    public static BlockFieldType Infer(
        IEnumerable<string> cells, string unit, CancellationToken token = default)
    {
        bool numericUnit = unit.Length > 0;
        bool values = false;

        foreach (string cell in cells)
        {
            token.ThrowIfCancellationRequested();

            if (NotAnalyzed(cell))
                continue;

            values = true;

            if (BlockTableImport.Number(cell, out _) || BelowDetection(cell, out _))
                numericUnit = true;
        }

        if (!numericUnit && values)
            return BlockFieldType.String;
        
        return BlockFieldType.Double;
    }

    /// <summary>
    /// Returns the name to give the column's field, with its unit in brackets when KeepUnitsInNames is set.
    /// </summary>
    public static string FieldName(SondeoImportColumn column, SondeoImportSettings settings)
    {
        string name = column.Name.Trim();
        string unit = column.Unit.Trim();

        if (!settings.KeepUnitsInNames || unit.Length == 0)
            return name;

        return name.EndsWith("(" + unit + ")", StringComparison.OrdinalIgnoreCase) ? name : name + " (" + unit + ")";
    }

    /// <summary>
    /// Reads every assay file and counts the special values among its element cells.
    /// </summary>
    public static SondeoAssaySpecialValues Inspect(IEnumerable<SondeoImportFile> files, CancellationToken token = default)
    {
        int below = 0, notAnalyzed = 0, other = 0;
        var hasBelow = new HashSet<string>();
        var hasMissing = new HashSet<string>();
        var hasOther = new HashSet<string>();

        foreach (var file in files.Where(f => f.Kind == SondeoImportKind.Assays))
        foreach (var col in file.Columns.Where(c => c.Include && c.Role == SondeoImportRole.Element && SondeoAssayImport.Numeric(c.Type)))
        foreach (var row in file.Table.Rows)
        {
            token.ThrowIfCancellationRequested();

            string cell = BlockTableImport.Cell(row, col.Source).Trim();
            if (cell.Length == 0 || BlockTableImport.Number(cell, out _))
                continue;

            if (SondeoAssayImport.NotAnalyzed(cell))
            {
                notAnalyzed++;
                if (hasMissing.Count < 4 )
                    hasMissing.Add(cell);
            }
            else if (SondeoAssayImport.BelowDetection(cell, out _))
            {
                below++;
                if (hasBelow.Count < 4)
                    hasBelow.Add(cell);
            }
            else
            {
                other++;
                if (hasOther.Count < 4)
                    hasOther.Add(cell);
            }
        }

        return new SondeoAssaySpecialValues(
            below, notAnalyzed, other,
            String.Join(", ", hasBelow),
            String.Join(", ", hasMissing),
            String.Join(", ", hasOther));
    }

    /// <summary>
    /// Converts an assay cell, translating the special values as configured.
    /// </summary>
    public static object? Value(string text, BlockFieldType type, SondeoImportSettings settings)
    {
        if (!SondeoAssayImport.Numeric(type))
            return BlockTableImport.Value(text, type);

        if (String.IsNullOrWhiteSpace(text))
            return null;
        else if (BlockTableImport.Number(text, out _))
            return BlockTableImport.Value(text, type);

        double parsed = 0.0;
        SondeoAssayConversion conversion = NotAnalyzed(text)
            ? settings.NotAnalyzed
            : BelowDetection(text, out parsed)
                ? settings.BelowDetection
                : settings.OtherNonNumeric;

        double? converted = conversion switch
        {
            SondeoAssayConversion.Null => null,
            SondeoAssayConversion.Zero => 0.0,
            SondeoAssayConversion.HalfLimit => parsed / 2,
            SondeoAssayConversion.DetectionLimit => parsed,
            _ => throw new ArgumentException("InvalidValue: " + text)
        };

        if (!converted.HasValue)
            return null;

        return BlockTableImport.Value(converted.Value.ToString("R", CultureInfo.InvariantCulture), type);
    }
}
