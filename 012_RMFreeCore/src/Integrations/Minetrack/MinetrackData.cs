/*
 * Models a fleet's tracked machines and keeps each machine's latest position plus a short movement
 * trail. The records carry work, machine and position data; MinetrackCatalog builds id-to-name
 * tables from key/value pairs. MinetrackFleet takes position batches through Apply, serves the
 * latest positions through Current and recent paths through Trail. All fleet state sits behind a
 * single lock object, so calls from different threads run one at a time.
 */
namespace RMFreeCore.Integrations.Minetrack
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public sealed record MinetrackWork(int Id, string Name);

    public sealed record MinetrackMachine(int Id, string Name, string ShortName, int TypeId, string Color)
    {
        public double? CapacityM3 { get; init; }
        public double? CapacityTm { get; init; }
    }

    public sealed record MinetrackPosition(
        int MachineryId,
        double Longitude,
        double Latitude,
        double? Altitude,
        DateTimeOffset Time,
        double? Speed,
        int? MaterialId,
        string MaterialName,
        int? LoadAreaId,
        int? ZoneId,
        int? OperatorId,
        string Color,
        string MaterialColor,
        int? WorkId,
        int? UserId = null);

    public sealed class MinetrackCatalog
    {
        /// <summary>The catalogue LoadCatalogAsync returns: machines by name, unload points as areas, materials.</summary>
        public MinetrackCatalog(IEnumerable<KeyValuePair<int, string>> machines,
            IEnumerable<KeyValuePair<int, string>> unloadPoints, IEnumerable<KeyValuePair<int, string>> materials)
        {
            // Each machine's name is used as both Name and ShortName, with TypeId 0 and an empty
            // color; a repeated key overwrites, so the last pair wins.
            foreach (var machine in machines) Machines[machine.Key] = new MinetrackMachine(machine.Key, machine.Value, machine.Value, 0, "");
            foreach (var point in unloadPoints) Areas[point.Key] = point.Value;
            foreach (var material in materials) Materials[material.Key] = material.Value;
        }

        public Dictionary<int, MinetrackMachine> Machines { get; } = new Dictionary<int, MinetrackMachine>();
        public Dictionary<int, string> Types { get; } = new Dictionary<int, string>();
        public Dictionary<int, string> Areas { get; } = new Dictionary<int, string>();
        public Dictionary<int, string> Zones { get; } = new Dictionary<int, string>();
        public Dictionary<int, string> Materials { get; } = new Dictionary<int, string>();
        public Dictionary<int, string> Operators { get; } = new Dictionary<int, string>();
        public List<string> UnavailableCatalogs { get; } = new List<string>();
    }

    public sealed class MinetrackFleet
    {
        /// <summary>
        /// Current drops machines whose latest fix is older than this; TrailWindow bounds how far
        /// back Trail keeps points.
        /// </summary>
        public static readonly TimeSpan RecentWindow = TimeSpan.FromMinutes(2);
        public static readonly TimeSpan TrailWindow = TimeSpan.FromMinutes(1);
        private readonly object gate = new object();
        /// <summary>
        /// Latest accepted position per machine id; trails holds that machine's time-ordered path.
        /// </summary>
        private readonly Dictionary<int, MinetrackPosition> positions = new Dictionary<int, MinetrackPosition>();
        private readonly Dictionary<int, List<MinetrackPosition>> trails = new Dictionary<int, List<MinetrackPosition>>();
        /// <summary>Lookup tables by id, filled by MinetrackClient.LoadCatalogAsync.</summary>
        public Dictionary<int, string> Names { get; } = new();
        public Dictionary<int, string> UnloadPoints { get; } = new();
        public Dictionary<int, string> Materials { get; } = new();
        public Dictionary<int, string> Operators { get; } = new();
        public Dictionary<int, string> MachineryStatuses { get; } = new();

        public void Clear()
        {
            lock (this.gate)
            {
                this.positions.Clear();
                this.trails.Clear();
            }
        }

        public IReadOnlyList<MinetrackPosition> Trail(int machineId, DateTimeOffset now)
        {
            lock (this.gate)
            {
                if (!this.trails.TryGetValue(machineId, out List<MinetrackPosition>? trail)) return Array.Empty<MinetrackPosition>();
                // Points older than one minute are removed from the stored trail for good; points
                // later than now stay stored but are left out of the result.
                trail.RemoveAll(p => now - p.Time > TrailWindow);
                return trail.Where(p => p.Time <= now).ToArray();
            }
        }

        public void Apply(IEnumerable<MinetrackPosition> updates, int workId)
        {
            lock (this.gate)
            {
                // Sorting by time lets the newest update in a batch end up as the current
                // position.
                foreach (MinetrackPosition update in updates.OrderBy(p => p.Time))
                {
                    if (update.MachineryId <= 0) continue;
                    // An update with no WorkId is kept; only a differing WorkId is skipped.
                    if (update.WorkId is int actualWorkId && actualWorkId != workId) continue;
                    // Drops non-finite or out-of-range coordinates, e.g. longitude 181 or latitude
                    // NaN.
                    if (!double.IsFinite(update.Longitude) || !double.IsFinite(update.Latitude) || Math.Abs(update.Longitude) > 180 || Math.Abs(update.Latitude) > 90) continue;
                    if (update.Altitude is double altitude && !double.IsFinite(altitude)) continue;
                    // An update older than the stored one is ignored; one with an equal time
                    // replaces it.
                    if (this.positions.TryGetValue(update.MachineryId, out MinetrackPosition? current) && update.Time < current.Time) continue;
                    this.positions[update.MachineryId] = update;
                    if (!this.trails.TryGetValue(update.MachineryId, out List<MinetrackPosition>? trail))
                    {
                        trail = new List<MinetrackPosition>();
                        this.trails[update.MachineryId] = trail;
                    }
                    // && binds before ||, so a point is appended when the trail is empty or it is
                    // both newer and moved; a newer point at the same coordinates replaces the
                    // last one, so a parked machine keeps one point with the latest time.
                    if (trail.Count == 0 || update.Time > trail[^1].Time && (update.Longitude != trail[^1].Longitude || update.Latitude != trail[^1].Latitude))
                        trail.Add(update);
                    else if (update.Time > trail[^1].Time)
                        trail[^1] = update;
                    // Keeps at most 120 points by dropping the oldest ones.
                    if (trail.Count > 120)
                        trail.RemoveRange(0, trail.Count - 120);
                }
            }
        }

        public IReadOnlyList<MinetrackPosition> Current(DateTimeOffset now)
        {
            lock (this.gate)
            {
                // Evicts machines whose fix is more than two minutes old or more than five minutes
                // ahead of now, along with their trails; the ids are copied with ToArray first
                // because removing entries while enumerating the dictionary would throw.
                foreach (int id in this.positions.Where(pair => now - pair.Value.Time > RecentWindow || pair.Value.Time - now > TimeSpan.FromMinutes(5)).Select(pair => pair.Key).ToArray()) { this.positions.Remove(id); this.trails.Remove(id); }
                // Results are ordered by machine id so callers get a stable order.
                return this.positions.Values.OrderBy(p => p.MachineryId).ToArray();
            }
        }
    }
}
