/*
 * Shift details from the shift_info query; its string fields default to empty. The hourmeter,
 * fuel, machinery code and machinery id fields are typed object, so System.Text.Json stores
 * whatever JSON value arrives there as a JsonElement.
 */
namespace OreControl.Models
{
    public class Shift_info
    {
        public string date_start { get; set; } = "";
        public string date_end { get; set; } = "";
        public string machinery_name { get; set; } = "";
        public string operator_name { get; set; } = "";
        public object hourmeter_start { get; set; }
        public object hourmeter_end { get; set; }
        public object gas_liters { get; set; }
        public string remarks { get; set; } = "";
        public object machinery_code { get; set; }
        public object machinery_id { get; set; }
        public int shift_id { get; set; }
    }
}
