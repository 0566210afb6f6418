/*
 * A load area with an id, a name, a type id and an active flag.
 */
namespace OreControl.Models
{
    public class load_areas
    {
        public int Id { get; set; }
        public string Name { get; set; } = "";
        public int type_id { get; set; }
        public bool is_active { get; set; }
    }
}
