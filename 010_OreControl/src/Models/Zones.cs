/*
 * A zone with an id, an active flag and a name that defaults to empty.
 */
namespace OreControl.Models
{
    public class Zones
    {
        public int id { get; set; }
        public bool is_active { get; set; }
        public string name { get; set; } = "";
    }
}
