using OreControl.Models;

namespace OreControl.Services
{
    public static class AppData
    {
        /// <summary>
        /// Process-wide static caches that start empty, with Zones and LoadAreas exposed as fields
        /// and the rest as settable properties.
        /// </summary>
        public static List<Zones> Zones = new List<Zones>();
        public static List<load_areas> LoadAreas = new List<load_areas>();
        public static List<ZoneCharacterization> ZoneCharacterization { get; set; } = new List<ZoneCharacterization>();
        /// <summary>
        /// Nested map: an outer int key, then a string key, leading to a ZoneFieldValue.
        /// </summary>
        public static Dictionary<int, Dictionary<string, ZoneFieldValue>> ZoneCharLookup { get; set; }
            = new Dictionary<int, Dictionary<string, ZoneFieldValue>>();
        public static List<ZoneCharacterizationConfig> ZoneFieldsClean { get; set; } = new List<ZoneCharacterizationConfig>();
        /// <summary>
        /// Field configurations indexed by name, alongside the ZoneFieldsClean list of the same
        /// type.
        /// </summary>
        public static Dictionary<string, ZoneCharacterizationConfig> ZoneFieldByName { get; set; }
            = new Dictionary<string, ZoneCharacterizationConfig>();

    }
}
