/*
 * Holds the mutable settings that point drill-hole data at a deposit, a connection and named
 * tables. Only the sondeos and angulos tables have non-empty defaults. Clone builds fresh
 * DepositInfo and ConnectionInfo objects, so editing a copy's deposit or connection leaves the
 * original untouched. A property added to those types has to be added to Clone as well to be
 * carried over.
 */
using System.Text.Json.Serialization;
using System.Xml.Serialization;

namespace RMFreeCore.Models;

public sealed class SondeoDataSourceContext
{
    public string SelectionId { get; set; } = string.Empty;

    public bool RequireConfiguredDeposit { get; set; }

    public string SondeosTable { get; set; } = "sondeos";

    public string DeviationsTable { get; set; } = "angulos";

    public string AssaysTable { get; set; } = string.Empty;

    public string AssayFieldsTable { get; set; } = string.Empty;

    public string LithologyTable { get; set; } = string.Empty;

    public string LithologyLegendTable { get; set; } = string.Empty;

    /// <summary>
    /// Kept out of both JSON and XML serialization, and not copied by Clone, so a clone starts with
    /// null.
    /// </summary>
    [JsonIgnore]
    [XmlIgnore]
    public bool? SourceAvailable { get; set; }

    /// <summary>
    /// Every other property of the context is copied. A null Deposit or Connection stays null in
    /// the copy.
    /// </summary>
    public SondeoDataSourceContext Clone() => new()
    {
        SelectionId = SelectionId,
        RequireConfiguredDeposit = RequireConfiguredDeposit,
        SondeosTable = SondeosTable,
        DeviationsTable = DeviationsTable,
        AssaysTable = AssaysTable,
        AssayFieldsTable = AssayFieldsTable,
        LithologyTable = LithologyTable,
        LithologyLegendTable = LithologyLegendTable,
        Deposit = Deposit is null ? null : new DepositInfo
        {
            Codigo = Deposit.Codigo,
            ZonaUtm = Deposit.ZonaUtm,
            Hemi = Deposit.Hemi,
            IdConnection = Deposit.IdConnection,
            Nombre = Deposit.Nombre,
            TipoBd = Deposit.TipoBd,
            Directorio = Deposit.Directorio,
            BdGeodata = Deposit.BdGeodata,
            OrigenX = Deposit.OrigenX,
            OrigenY = Deposit.OrigenY,
            Descripcion = Deposit.Descripcion,
            FileAccess = Deposit.FileAccess
        },
        Connection = Connection is null ? null : new ConnectionInfo
        {
            Nombre = Connection.Nombre,
            Host = Connection.Host,
            Port = Connection.Port,
            User = Connection.User,
            Password = Connection.Password,
            Database = Connection.Database,
            Tipo = Connection.Tipo
        }
    };

    public DepositInfo? Deposit { get; set; }

    public ConnectionInfo? Connection { get; set; }
}
