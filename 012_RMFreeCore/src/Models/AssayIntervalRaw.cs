/*
 * Holds one sample interval of a hole, Desde to Hasta, with untyped values.
 */
using System.Collections.Generic;


namespace RMFreeCore.Models
{
    public sealed class AssayIntervalRaw
    {
        public int IdSondeo { get; set; }
        public double Desde { get; set; }
        public double Hasta { get; set; }

        // valores embebidos por interval
        public List<object> Valores { get; set; } = new();
    }
}
