/*
 * A labelled range whose minimum and maximum may each be absent.
 */
namespace OreControl.Models
{
    public class ZoneThreshold
    {
        public string label { get; set; }
        public double? min_value { get; set; }
        public double? max_value { get; set; }
    }
}
