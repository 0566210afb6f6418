/*
 * Holds one lithology interval of a hole, Desde to Hasta, with code, names and packed colour.
 */
namespace RMFreeCore.Models
{
    public sealed class LitoIntervalRaw
    {
        public int IdSondeo { get; set; }
        public double Desde { get; set; }
        public double Hasta { get; set; }

        public int IdLito { get; set; }
        public int ColorArgb { get; set; }   // 0xAARRGGBB

        public string NombreCorto { get; set; } = "";
        public string Descripcion { get; set; } = "";


    }
}
