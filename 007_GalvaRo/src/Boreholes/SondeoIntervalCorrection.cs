using System.Globalization;

namespace GalvaRo.Boreholes;

/// <summary>Reversible record of a deliberately adjusted interval boundary.</summary>
public sealed record SondeoIntervalCorrection(int PreviousRow, int Row, string Hole,
    double PreviousTo, double NextFrom, double Boundary)
{
    /// <summary>Human-readable before and after values.</summary>
    public string Detail => $"{PreviousRow}: {PreviousTo.ToString("R", CultureInfo.InvariantCulture)} → " +
        $"{Boundary.ToString("R", CultureInfo.InvariantCulture)}; {Row}: " +
        $"{NextFrom.ToString("R", CultureInfo.InvariantCulture)} → {Boundary.ToString("R", CultureInfo.InvariantCulture)}";
}
