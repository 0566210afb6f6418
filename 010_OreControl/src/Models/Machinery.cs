/*
 * A machine as deserialized from the machineries query, with a type id, a short name, a display
 * color and an active flag.
 */
namespace OreControl.Models
{
    public class Machinery
    {
        public int Id { get; set; }
        public string Description { get; set; }
        public string Name { get; set; } = "";
        public int type_id { get; set; }
        public string short_name { get; set; }
        public string color { get; set; }
        public bool is_active { get; set; }
    }
}
