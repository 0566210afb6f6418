/*
 * Captures enough of a deposit's identity to find it again among loaded deposits. From copies the
 * identifying fields, including UTM zone and hemisphere, out of a DepositInfo. Matches compares
 * against a candidate, and Resolve applies Matches to a sequence.
 */
namespace RMFreeCore.Models;

public sealed record RecMinDepositReference(
    int Codigo,
    string Nombre,
    BlockDatabaseType TipoBd,
    int IdConnection,
    string Database,
    string FileAccess)
{
    public int ZonaUtm { get; init; }

    public string Hemi { get; init; } = "";

    public static RecMinDepositReference From(DepositInfo deposit)
    {
        return new RecMinDepositReference(
            deposit.Codigo,
            deposit.Nombre,
            deposit.TipoBd,
            deposit.IdConnection,
            deposit.BdGeodata,
            deposit.FileAccess)
        {
            ZonaUtm = deposit.ZonaUtm,
            Hemi = deposit.Hemi
        };
    }

    /// <summary>
    /// A nonzero Codigo alone decides the match. With Codigo 0, the database type must agree first.
    /// Access deposits then compare file paths ignoring case, so "C:\A.mdb" matches "c:\a.mdb".
    /// Other deposits need both the same connection id and an exactly equal database name. ZonaUtm
    /// and Hemi never take part in matching.
    /// </summary>
    public bool Matches(DepositInfo deposit)
    {
        if (Codigo != 0)
        {
            return deposit.Codigo == Codigo;
        }

        if (deposit.TipoBd != TipoBd)
        {
            return false;
        }

        return deposit.IsAccess
            ? string.Equals(deposit.FileAccess, FileAccess, StringComparison.OrdinalIgnoreCase)
            : deposit.IdConnection == IdConnection
              && string.Equals(deposit.BdGeodata, Database, StringComparison.Ordinal);
    }

    /// <summary>
    /// Returns the first match in enumeration order, or null when nothing matches.
    /// </summary>
    public DepositInfo? Resolve(IEnumerable<DepositInfo> deposits)
    {
        return deposits.FirstOrDefault(Matches);
    }
}
