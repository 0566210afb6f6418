/*
 * A material with an id, a name that defaults to empty, and an active flag.
 */
namespace OreControl.Models
{
    public class Materials
    {
        public int Id { get; set; }
        public string Name { get; set; } = "";
        public bool is_active { get; set; }
    }
}
