/*
 * Characterization of one zone: its id and names, plus a list of field values that starts empty.
 */
using System.Collections.Generic;

namespace OreControl.Models
{
    public class ZoneCharacterization
    {
        public int zone_id { get; set; }
        public string zone_name { get; set; }
        public string characterization_name { get; set; }
        public List<ZoneFieldValue> characterization { get; set; } = new List<ZoneFieldValue>();
    }
}
