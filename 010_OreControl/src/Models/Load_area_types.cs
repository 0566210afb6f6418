/*
 * A load area type with a numeric id and a name that defaults to empty.
 */
namespace OreControl.Models
{
    public class Load_area_types
    {
        public int Id { get; set; }
        public string Name { get; set; } = "";
    }
}
