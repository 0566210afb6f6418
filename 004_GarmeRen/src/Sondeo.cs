/*
 * Plain data for one drill hole and its survey stations: collar coordinates, deviation readings,
 * 3D points, interval lists and total length, with no behaviour of its own.
 */
namespace GarmeRen;

public class Sondeo
{
    public int GroupIndex { get; set; }
    public string Id { get; set; } = string.Empty;
    public string Nombre { get; set; } = string.Empty;
    /// <summary>
    /// Active starts true and every list starts empty, so a new hole is included and its lists are
    /// not null until replaced.
    /// </summary>
    public bool Active { get; set; } = true;
    public bool IsPlanned { get; set; }
    public bool IsGC { get; set; }
    public double X0 { get; set; }
    public double Y0 { get; set; }
    public double Z0 { get; set; }
    public List<SondeoDesviacion> Desviaciones { get; set; } = new();
    public List<Point3D> Puntos3D { get; set; } = new();
    public List<SondeoIntervalo> Lithologias { get; set; } = new();
    public List<SondeoIntervalo> Zonas { get; set; } = new();
    public List<SondeoIntervaloMulti> Assays { get; set; } = new();
    public double LongitudTotal { get; set; }
    /// <summary>Distance along the hole where its samples start (0 at the collar).</summary>
    public double DesdeDistancia { get; set; }
}

public class SondeoDesviacion
{
    public double Distancia { get; set; }
    public double Azimut { get; set; }
    public double Inclinacion { get; set; }
}
