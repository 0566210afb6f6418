/*
 * Defines immutable record types that carry zone data for holes: selectable zones with a display
 * caption, defined zone intervals, a catalog that pairs zones with a name-length limit, and
 * results of intersecting or deleting zones per hole. These types only hold values; nothing here
 * reads or writes storage, so the code that fills them decides what From, To and RowId mean.
 * Records compare by value, but their List properties compare by reference, so two instances with
 * equal list contents in different list objects are unequal.
 */
using System.Collections.Generic;
using System.Globalization;

namespace RMFreeCore.Data.Factory
{
    public sealed record SondeoZoneChoice
    {
        public SondeoZoneChoice(int Id, string Name)
        {
            this.Id = Id;
            this.Name = Name;
        }
        public int Id { get; init; }
        public string Name { get; init; }
        /// <summary>
        /// Formats the id with the invariant culture so the caption reads the same in any locale;
        /// for example, Name "Oxide" with Id 12 gives "Oxide [12]", and a null Name yields " [12]".
        /// </summary>
        public string Caption => Name + " [" + Id.ToString(CultureInfo.InvariantCulture) + "]";

        /// <summary>
        /// Lets callers write var (id, name) = choice, in the same order as the constructor.
        /// </summary>
        public void Deconstruct(
            out int Id,
            out string Name)
        {
            Id = this.Id;
            Name = this.Name;
        }
    }
    /// <summary>
    /// One intersection for a hole, with required numeric bounds; CreatedZone is only carried here
    /// and is never computed.
    /// </summary>
    public sealed record SondeoZoneIntersectionResult
    {
        public SondeoZoneIntersectionResult(
            int HoleId,
            int ZoneId,
            string ZoneName,
            double From,
            double To,
            bool CreatedZone)
        {
            this.HoleId = HoleId;
            this.ZoneId = ZoneId;
            this.ZoneName = ZoneName;
            this.From = From;
            this.To = To;
            this.CreatedZone = CreatedZone;
        }
        public int HoleId { get; init; }
        public int ZoneId { get; init; }
        public string ZoneName { get; init; }
        public double From { get; init; }
        public double To { get; init; }
        public bool CreatedZone { get; init; }

        public void Deconstruct(
            out int HoleId,
            out int ZoneId,
            out string ZoneName,
            out double From,
            out double To,
            out bool CreatedZone)
        {
            HoleId = this.HoleId;
            ZoneId = this.ZoneId;
            ZoneName = this.ZoneName;
            From = this.From;
            To = this.To;
            CreatedZone = this.CreatedZone;
        }
    }
    /// <summary>
    /// From and To are nullable, so a defined zone may lack either bound, and RowId is null when
    /// the caller omits it.
    /// </summary>
    public sealed record SondeoDefinedZone
    {
        public SondeoDefinedZone(
            int ZoneId,
            string ZoneName,
            double? From,
            double? To,
            long? RowId = default(long?))
        {
            this.ZoneId = ZoneId;
            this.ZoneName = ZoneName;
            this.From = From;
            this.To = To;
            this.RowId = RowId;
        }
        public int ZoneId { get; init; }
        public string ZoneName { get; init; }
        public double? From { get; init; }
        public double? To { get; init; }
        public long? RowId { get; init; }

        public void Deconstruct(
            out int ZoneId,
            out string ZoneName,
            out double? From,
            out double? To,
            out long? RowId)
        {
            ZoneId = this.ZoneId;
            ZoneName = this.ZoneName;
            From = this.From;
            To = this.To;
            RowId = this.RowId;
        }
    }
    public sealed record SondeoZoneCatalog
    {
        public SondeoZoneCatalog(
            List<SondeoZoneChoice> Zones,
            int MaxNameLength)
        {
            this.Zones = Zones;
            this.MaxNameLength = MaxNameLength;
            // Intersections is not a constructor parameter, so each catalog starts with its own
            // empty list. A with-expression copies the reference, so the copy shares that list.
            Intersections = new List<SondeoDefinedZone>();
        }
        public List<SondeoZoneChoice> Zones { get; init; }
        /// <summary>
        /// Stored as given, with no check here against the lengths of the names in Zones.
        /// </summary>
        public int MaxNameLength { get; init; }
        public List<SondeoDefinedZone> Intersections { get; init; }

        /// <summary>
        /// Yields only Zones and MaxNameLength, so positional deconstruction never exposes
        /// Intersections.
        /// </summary>
        public void Deconstruct(
            out List<SondeoZoneChoice> Zones,
            out int MaxNameLength)
        {
            Zones = this.Zones;
            MaxNameLength = this.MaxNameLength;
        }
    }
    /// <summary>
    /// Holds the same fields as SondeoDefinedZone, but here From and To are required and RowId
    /// comes first in the constructor.
    /// </summary>
    public sealed record SondeoZoneIntersectionReference
    {
        public SondeoZoneIntersectionReference(
            long? RowId,
            int ZoneId,
            string ZoneName,
            double From,
            double To)
        {
            this.RowId = RowId;
            this.ZoneId = ZoneId;
            this.ZoneName = ZoneName;
            this.From = From;
            this.To = To;
        }
        public long? RowId { get; init; }
        public int ZoneId { get; init; }
        public string ZoneName { get; init; }
        public double From { get; init; }
        public double To { get; init; }

        public void Deconstruct(
            out long? RowId,
            out int ZoneId,
            out string ZoneName,
            out double From,
            out double To)
        {
            RowId = this.RowId;
            ZoneId = this.ZoneId;
            ZoneName = this.ZoneName;
            From = this.From;
            To = this.To;
        }
    }
    /// <summary>
    /// Groups intersection results under one HoleId; nothing checks that each item's HoleId matches
    /// it.
    /// </summary>
    public sealed record SondeoZoneDeletionResult
    {
        public SondeoZoneDeletionResult(
            int HoleId,
            List<SondeoZoneIntersectionResult> Intersections)
        {
            this.HoleId = HoleId;
            this.Intersections = Intersections;
        }
        public int HoleId { get; init; }
        public List<SondeoZoneIntersectionResult> Intersections { get; init; }

        public void Deconstruct(
            out int HoleId,
            out List<SondeoZoneIntersectionResult> Intersections)
        {
            HoleId = this.HoleId;
            Intersections = this.Intersections;
        }
    }
}
