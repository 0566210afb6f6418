namespace RMFreeCore.Models
{
    // ---- Traces raw ----
    public sealed class SondeoDesviacionRaw
    {
        /// <summary>
        /// Distance along the hole, in metres.
        /// </summary>
        public double Distancia { get; set; } // metros
        public double Azimut { get; set; }    // degrees DB convention
        public double Inclinacion { get; set; }    // degrees DB convention
    }

}
