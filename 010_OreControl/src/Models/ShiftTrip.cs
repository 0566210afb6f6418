/*
 * One machine trip as deserialized from the trips queries. It carries start and end as strings,
 * load and unload points, material, quantity and unit, the paired machine, and distances. Nullable
 * numbers and ids let missing JSON values stay null instead of becoming zero. GetTripsLast24hAsync
 * filters these records on date_start, so that field's text format matters.
 */
namespace OreControl.Models
{
    public class ShiftTrip
    {
        public string date_start { get; set; }
        public string date_end { get; set; }
        public double? distance { get; set; }
        public int load_point_id { get; set; }
        public string load_point_name { get; set; }
        public string machinery_code { get; set; }
        public int machinery_id { get; set; }
        public string machinery_name { get; set; }
        public string material { get; set; }
        public int material_id { get; set; }
        public double? next_distance { get; set; }
        public string operator_name { get; set; }
        public string paired_up_machine_code { get; set; }
        public int? paired_up_machine_id { get; set; }
        public string paired_up_machine_name { get; set; }
        public double? quantity { get; set; }
        public string quantity_unit { get; set; }
        public string time_to_next_trip { get; set; }
        public int shift_id { get; set; }
        public int? unload_point_id { get; set; }
        public string unload_point_name { get; set; }
        public int? zone_id { get; set; }
        public string updated_at { get; set; }
    }
}
