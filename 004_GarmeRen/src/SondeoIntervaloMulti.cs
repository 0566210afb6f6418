namespace GarmeRen;

/// <summary>Represents an interval containing assays for multiple drillhole fields.</summary>
public class SondeoIntervaloMulti
{
    /// <summary>Gets or sets the from.</summary>
    public double Desde { get; set; }
    /// <summary>Gets or sets the to.</summary>
    public double Hasta { get; set; }
    /// <summary>Gets the values.</summary>
    public List<SondeoAssayValue> Valores { get; set; } = new();

    /// <summary>Gets or sets the start point.</summary>
    public Point3D PuntoInicio { get; set; }
    /// <summary>Gets or sets the end point.</summary>
    public Point3D PuntoFin { get; set; }

    /// <summary>Returns the value for a field index, using direct indexing when possible and scanning only if needed.</summary>
    public SondeoAssayValue? GetAssayValue(int fieldIndex)
    {
        if (fieldIndex < 0 || Valores == null)
            return null;

        // Values are normally stored in field order, so indexing directly avoids a scan; the
        // stored FieldIndex is checked because the list may be sparse or out of order.
        if (fieldIndex < Valores.Count)
        {
            var candidate = Valores[fieldIndex];
            if (candidate != null && candidate.FieldIndex == fieldIndex)
                return candidate;
        }

        // When no value has this index the result is null.
        return Valores.FirstOrDefault(v => v != null && v.FieldIndex == fieldIndex);
    }
}
