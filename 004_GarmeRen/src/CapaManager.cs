using System.Collections.Generic;
using System.Linq;

namespace GarmeRen
{
    /// <summary>
    /// Clase que controla todo lo relativo a las capas con el concepto de grupos
    /// </summary>
    public sealed class CapaManager
    {
        /// <summary>
        /// Grupos de elementos que en este caso son de la clase CapaGroup
        /// </summary>
        public List<CapaGroup> Groups { get; set; } = [];

        /// <summary>
        /// Permite establecer el contador de grupos, en este caso CAPA
        /// </summary>
        public int GroupCount => Groups.Count;
        /// <summary>
        /// Permite establecer el contador de entidades
        /// </summary>
        public int UnitCount => Groups.Sum(g => g.Units.Count);
    }
}
