using System.Collections.Generic;
using System.Linq;

namespace GarmeRen
{
    /// <summary>
    /// Clase implementadora de la interfaz IEntityGroupCollection para grupos CAPA
    /// </summary>
    public sealed class CapaGroupCollection : IEntityGroupCollection
    {
        /// <summary>
        /// The manager owns the groups; this collection only views them.
        /// </summary>
        private readonly CapaManager _manager;

        public CapaGroupCollection(CapaManager manager) => _manager = manager;

        /// <summary>
        /// Builds a new list on each access, so adding to or removing from it leaves the manager's
        /// Groups unchanged.
        /// </summary>
        public IList<IEntityGroup> Groups => _manager.Groups.Cast<IEntityGroup>().ToList();
    }
}
