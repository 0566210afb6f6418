/*
 * One field value of a zone, with nullable numeric, boolean, text and reference slots for
 * different field types.
 */
namespace OreControl.Models
{
    public class ZoneFieldValue
    {
        public string field_name { get; set; }
        public double? numeric_value { get; set; }
        public bool? boolean_value { get; set; }
        public string text_value { get; set; }
        public string reference_value { get; set; }
    }
}
