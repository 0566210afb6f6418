/*
 * Borehole import data: each source file pairs a kind, a block table, column mappings and its
 * first data row with interval corrections; one settings object governs reading; the result
 * carries the built group, holes, issues and counts.
 */
using System;
using System.Collections.Generic;
using GalvaRo.Blocks;
using GarmeRen;

namespace GalvaRo.Boreholes
{
    public sealed record SondeoImportFile(
        SondeoImportKind Kind,
        BlockImportTable Table,
        List<SondeoImportColumn> Columns,
        int FirstDataRow = 2)
    {
        /// <summary>
        /// Get-only and created empty, so callers add corrections rather than replace the list.
        /// </summary>
        public List<SondeoIntervalCorrection> Corrections { get; } = new();
    }

    public sealed class SondeoImportSettings
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public bool DatabaseRecordsOnly { get; set; }
        public bool ExtendSurvey { get; set; } = true;
        public bool MergeAdjacentLithology { get; set; } = true;
        public SondeoDipConvention DipConvention { get; set; }
        public SondeoAngleUnit AngleUnit { get; set; }
        public bool SkipErrors { get; set; }
        public bool KeepUnitsInNames { get; set; }
        /// <summary>
        /// Ordinal case-insensitive matching makes "A1" and "a1" exclude the same hole; assigning
        /// another set drops this comparer.
        /// </summary>
        public HashSet<string> ExcludedHoleKeys { get; set; } = new(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Only this conversion has an explicit default; the other two start at the enum's zero
        /// value.
        /// </summary>
        public SondeoAssayConversion NotAnalyzed { get; set; } = SondeoAssayConversion.Null;
        public SondeoAssayConversion BelowDetection { get; set; }
        public SondeoAssayConversion OtherNonNumeric { get; set; }
    }

    public sealed record SondeoImportIssue(
        SondeoImportKind File,
        int Row,
        string Hole,
        string Code,
        bool Warning = false,
        int RelatedRow = 0,
        string Detail = "");

    public sealed record SondeoImportResult(
        SondeoGroup Group,
        List<Sondeo> Holes,
        List<SondeoImportIssue> Issues,
        int ErrorCount,
        int WarningCount,
        int ExcludedHoles);
}
