namespace GarmeRen;

/// <summary>Represents a drillhole interval with a single value.</summary>
public class SondeoIntervalo
{
    /// <summary>Gets or sets the from.</summary>
    public double Desde { get; set; }
    /// <summary>Gets or sets the to.</summary>
    public double Hasta { get; set; }
    /// <summary>Gets or sets the value.</summary>
    public string Valor { get; set; } = string.Empty;
    /// <summary>Gets or sets the description.</summary>
    public string Descripcion { get; set; } = string.Empty;
    /// <summary>Gets or sets the identifier item.</summary>
    public int IdItem { get; set; }
    /// <summary>Gets or sets the color argb.</summary>
    public int ColorArgb { get; set; }
    /// <summary>Gets or sets the start point.</summary>
    public Point3D PuntoInicio { get; set; }
    /// <summary>Gets or sets the end point.</summary>
    public Point3D PuntoFin { get; set; }
}
