/*
 * Pairs an entity type with a group index and compares refs by both fields.
 */
namespace GarmeRen
{
    public struct EntityRef
    {
        public TipoEntidad Tipo;
        public int GroupIndex;
        public override bool Equals(object? obj)
        {
            if (obj is not EntityRef r) return false;
            return Tipo == r.Tipo && GroupIndex == r.GroupIndex;
        }
        public override int GetHashCode() => Tipo.GetHashCode() ^ GroupIndex.GetHashCode();
    }
}
