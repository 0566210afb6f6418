/*
 * Records that hold a block report's counts, volume and tonnes, plus per-grade means and missing
 * counts.
 */
using System.Collections.Generic;
using GarmeRen;

namespace GalvaRo.Blocks;

public sealed record BlockReportGrade(string Name, double? Mean, long Missing, double KnownTonnes, bool Percentage);

public sealed record BlockReportSummary(
    long Blocks,
    double Volume,
    double Tonnes,
    IReadOnlyList<BlockReportGrade> Grades);
