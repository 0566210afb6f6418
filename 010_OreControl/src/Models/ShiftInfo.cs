/*
 * Summary of one shift: start and end as text, machine and operator names, and the shift id.
 */
namespace OreControl.Models
{
    public class ShiftInfo
    {
        public string date_start { get; set; }
        public string date_end { get; set; }
        public string machinery_name { get; set; }
        public string operator_name { get; set; }
        public int shift_id { get; set; }
    }
}
