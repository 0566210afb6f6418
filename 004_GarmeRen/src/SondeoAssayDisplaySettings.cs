/*
 * Holds how an assay field is drawn along a hole and how its legend name is chosen.
 * CalculateDisplayWidth turns a value into a width, Clone and CopyFrom copy every property, and
 * GetLegendName picks a legend from the settings, the legacy arguments or the group's field list.
 */
using System;
using System.Linq;

namespace GarmeRen
{
    public class SondeoAssayDisplaySettings
    {
        public string FieldName { get; set; } = string.Empty;
        public double FixedRadius { get; set; } = 1;
        public string LegendName { get; set; } = string.Empty;
        public bool Enabled { get; set; }
        public bool UseFixedRadius { get; set; }
        public double MinimumValue { get; set; }
        public double MaximumValue { get; set; }
        public double SubtractValue { get; set; }
        public double UpperCutoff { get; set; }
        public double ScaleValueForTenMetres { get; set; }
        public bool IsInitialized { get; set; }

        /// <summary>
        /// Returns 0 for disabled settings, NaN or infinite values, values at or below
        /// SubtractValue and a non-positive scale span; otherwise the value, capped at UpperCutoff,
        /// minus SubtractValue is scaled so that ScaleValueForTenMetres maps to 10.
        /// </summary>
        public double CalculateDisplayWidth(double assayValue)
        {
            if (!Enabled || double.IsNaN(assayValue) || double.IsInfinity(assayValue))
                return 0;
            if (UseFixedRadius)
                return double.IsFinite(FixedRadius) && FixedRadius > 0 ? FixedRadius : 0;

            double subtract = SubtractValue;
            // Example: subtract 0.5, cutoff 5, scale 2.5: value 3 gives 2.5 / 2 × 10 = 12.5, and
            // value 8 is capped at 5 and gives 22.5. The cap never falls below SubtractValue.
            double effective = Math.Min(assayValue, Math.Max(UpperCutoff, subtract)) - subtract;
            if (effective <= 0)
                return 0;
            double denominator = ScaleValueForTenMetres - subtract;
            if (denominator <= 0 || double.IsNaN(denominator) || double.IsInfinity(denominator))
                return 0;
            return 10 * effective / denominator;
        }

        public SondeoAssayDisplaySettings Clone() => new()
        {
            FieldName = FieldName,
            LegendName = LegendName,
            Enabled = Enabled,
            UseFixedRadius = UseFixedRadius,
            FixedRadius = FixedRadius,
            MinimumValue = MinimumValue,
            MaximumValue = MaximumValue,
            SubtractValue = SubtractValue,
            UpperCutoff = UpperCutoff,
            ScaleValueForTenMetres = ScaleValueForTenMetres,
            IsInitialized = IsInitialized
        };

        public void CopyFrom(SondeoAssayDisplaySettings source)
        {
            // A null source leaves this instance unchanged.
            if (source == null)
                return;
            FieldName = source.FieldName;
            LegendName = source.LegendName;
            Enabled = source.Enabled;
            UseFixedRadius = source.UseFixedRadius;
            FixedRadius = source.FixedRadius;
            MinimumValue = source.MinimumValue;
            MaximumValue = source.MaximumValue;
            SubtractValue = source.SubtractValue;
            UpperCutoff = source.UpperCutoff;
            ScaleValueForTenMetres = source.ScaleValueForTenMetres;
            IsInitialized = source.IsInitialized;
        }
    }

    public static class SondeoAssayLegends
    {
        /// <summary>
        /// Order: a non-blank LegendName; then legacyLegend when the chosen field matches
        /// legacyField ignoring case and surrounding spaces, which includes display having no field
        /// name; then the matching group field's DefaultLegendName; otherwise an empty string.
        /// </summary>
        public static string GetLegendName(SondeoGroup group,
            SondeoAssayDisplaySettings display,
            string? legacyField = null, string? legacyLegend = null)
        {
            if (!string.IsNullOrWhiteSpace(display?.LegendName))
                return display.LegendName.Trim();
            string? fieldName = string.IsNullOrWhiteSpace(display?.FieldName)
                ? legacyField : display.FieldName;
            if (string.Equals(fieldName?.Trim(), legacyField?.Trim(), StringComparison.OrdinalIgnoreCase)
                && !string.IsNullOrWhiteSpace(legacyLegend))
                return legacyLegend.Trim();
            return group.AssayFields
                .FirstOrDefault(f => f != null && string.Equals(
                    f.Name?.Trim(), fieldName?.Trim(), StringComparison.OrdinalIgnoreCase))
                ?.DefaultLegendName?.Trim() ?? string.Empty;
        }
    }
}
