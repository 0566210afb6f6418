namespace GarmeRen;

/// <summary>Stores the selected database tables and columns that define how a drillhole group is loaded.</summary>
public sealed class SondeoTableSelection
{
    /// <summary>Gets or sets the deposit reference.</summary>
    public string DepositReference { get; set; } = "";
    /// <summary>Gets or sets the samples.</summary>
    public string Samples { get; set; } = "muestras";
    /// <summary>Gets or sets the elements.</summary>
    public string Elements { get; set; } = "elementos";
    /// <summary>Gets or sets the geology.</summary>
    public string Geology { get; set; } = "litologia";
    /// <summary>Gets or sets the lithologies.</summary>
    public string Lithologies { get; set; } = "idlitologia";
}
