/*
 * Turns JSON answers from a machine-tracking service into trips, positions and id-to-name tables,
 * then classifies material and map symbols from them. MinetrackJson looks properties up under a
 * loose name match and accepts numbers written either as JSON numbers or as strings. Positions
 * walks bare arrays and wrapper objects recursively to collect every well-formed position.
 * MinetrackProduction classifies by case-insensitive substrings and type ids, and picks the trip
 * that applies to a machine within a time window around a given moment.
 */
using System;

using System.Collections.Generic;

using System.Linq;

using System.Text.Json;



namespace RMFreeCore.Integrations.Minetrack;



/// <summary>
/// Time may be DateTimeOffset.MinValue; LatestTrip and CurrentTrip skip such trips.
/// </summary>
public sealed record MinetrackTrip(

    int MachineId,

    int? LoaderId,

    DateTimeOffset Time,

    string Material,

    string Unload)
{
    public double? Quantity { get; init; }
    public string QuantityUnit { get; init; } = "";
    public int? OperatorId { get; init; }
    public string OperatorName { get; init; } = "";
    public bool IsFinished { get; init; }
}



public static class MinetrackJson
{
    /// <summary>
    /// Makes "machinery_id", "machinery-id" and "MachineryId" all compare as "machineryid".
    /// </summary>
    static string Key(string value) => value.Replace("_", "").Replace("-", "").ToLowerInvariant();

    /// <summary>
    /// Returns the first property in document order that matches any of the names, not the first
    /// name that matches. When the element is not an object or nothing matches, it returns a
    /// default element whose ValueKind is Undefined, which callers test instead of null.
    /// </summary>
    public static JsonElement Property(JsonElement element, params string[] names)
    {
        if (element.ValueKind != JsonValueKind.Object) return default!;
        foreach (var property in element.EnumerateObject()) if (names.Any(name => Key(name) == Key(property.Name))) return property.Value;
        return default!;
    }

    public static string Text(JsonElement element, params string[] names)
    {
        var value = Property(element, names);
        // A missing, null or non-string value gives "", so a numeric name comes back as an empty
        // string.
        return value.ValueKind == JsonValueKind.String ? value.GetString() ?? "" : "";
    }

    public static double? Number(JsonElement element, params string[] names)
    {
        var value = Property(element, names);
        // String values are parsed with the invariant culture and NumberStyles.Float, so "12.5"
        // parses but "12,5" gives null.
        if (value.ValueKind == JsonValueKind.Number && value.TryGetDouble(out var number)) return number;
        return value.ValueKind == JsonValueKind.String && double.TryParse(value.GetString(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out number)
            ? number : null;
    }

    public static double? FiniteNumber(JsonElement element, params string[] names)
    {
        var value = Number(element, names);
        // Drops the NaN and infinite values that Number can return.
        return value is { } number && double.IsFinite(number) ? value : null;
    }

    public static bool HasValue(JsonElement element, params string[] names)
    {
        var value = Property(element, names);
        // Zero and false count as present, while whitespace-only strings count as absent.
        return value.ValueKind is not (JsonValueKind.Undefined or JsonValueKind.Null)
            && (value.ValueKind != JsonValueKind.String || !string.IsNullOrWhiteSpace(value.GetString()));
    }

    public static int? Integer(JsonElement element, params string[] names)
    {
        var value = Number(element, names);
        // Only whole values in int range pass: 3.0 and "7" give 3 and 7, while 3.5 and 3e10 give
        // null.
        return value is { } number && double.IsFinite(number) && number >= int.MinValue && number <= int.MaxValue && Math.Truncate(number) == number
            ? (int)number : null;
    }

    /// <summary>
    /// Fills a lookup table (machines, unload points, materials, operators, statuses) from the rows
    /// of a catalogue answer; rows without a whole id are skipped and a later row wins.
    /// </summary>
    public static void ApplyNames(Dictionary<int, string> target, JsonElement element)
    {
        // A row whose name is missing still overwrites the entry, with "".
        foreach (var row in Rows(element))
            if (Integer(row, "id") is { } id) target[id] = Text(row, "name", "nombre", "description");
    }

    public static IEnumerable<JsonElement> Rows(JsonElement element)
    {
        // Accepts a bare array or an object that wraps one under "data" or "results"; any other
        // shape gives no rows.
        if (element.ValueKind == JsonValueKind.Array) return element.EnumerateArray().ToArray();
        var nested = Property(element, "data", "results");
        return nested.ValueKind == JsonValueKind.Array ? nested.EnumerateArray().ToArray() : Array.Empty<JsonElement>();
    }

    public static IReadOnlyList<MinetrackPosition> Positions(string json)
    {
        using var document = JsonDocument.Parse(json);
        var result = new List<MinetrackPosition>();
        ReadPositions(document.RootElement, result, 0);
        return result;
    }

    static void ReadPositions(JsonElement element, List<MinetrackPosition> result, int depth)
    {
        // Caps recursion at depth 5: a root array is depth 0 and its items are depth 1. Anything
        // nested deeper is ignored silently.
        if (depth > 5) return;
        if (element.ValueKind == JsonValueKind.Array)
        {
            foreach (var item in element.EnumerateArray()) ReadPositions(item, result, depth + 1);
            return;
        }
        var machine = Integer(element, "machinery_id");
        var longitude = Number(element, "longitude");
        var latitude = Number(element, "latitude");
        // A position needs a whole machine id, both coordinates and a parseable datetime. Times
        // without an offset are taken as UTC, and every time is converted to UTC.
        if (machine is { } machineId && longitude is { } x && latitude is { } y
            && DateTimeOffset.TryParse(Text(element, "datetime"), System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.AssumeUniversal | System.Globalization.DateTimeStyles.AdjustToUniversal, out var time))
        {
            result.Add(new(machineId, x, y, Number(element, "altitude"), time, Number(element, "speed"),
                Integer(element, "material_id"), Text(element, "material_name"), Integer(element, "load_area_id"),
                Integer(element, "zone_id"), Integer(element, "operator_id"), Text(element, "color"),
                Text(element, "material_color"), Integer(element, "work_id"), Integer(element, "user_id")));
            // Once an element qualifies as a position, its wrapper keys are not searched.
            return;
        }
        // All four wrapper keys are searched, so an object with both "positions" and "data"
        // contributes from both.
        foreach (var name in new[] { "UpdateMachineryPosition", "positions", "data", "results" })
        {
            var nested = Property(element, name);
            if (nested.ValueKind is JsonValueKind.Array or JsonValueKind.Object)
                ReadPositions(nested, result, depth + 1);
        }
    }
}





public static class MinetrackProduction
{
    /// <summary>
    /// Ore is checked before waste, so "estéril marginal" counts as Ore. An unload point containing
    /// "ROM" also makes the material Ore.
    /// </summary>
    public static MinetrackMaterialState Material(string? material, string? unload = null) =>
        Contains(material, "mineral") || Contains(material, "marginal") || Contains(unload, "ROM") ? MinetrackMaterialState.Ore
        : Contains(material, "estéril") || Contains(material, "esteril") || Contains(material, "waste") ? MinetrackMaterialState.Waste
        : MinetrackMaterialState.Unknown;

    static bool Contains(string? text, string value) => text?.Contains(value, StringComparison.OrdinalIgnoreCase) == true;

    /// <summary>
    /// The first matching branch wins, in the order bulldozer, worker, tanker, loader, truck. For
    /// example, type 3 named "truck" gives Bulldozer.
    /// </summary>
    public static MinetrackSymbol Symbol(int typeId, string? typeName) =>
        Contains(typeName, "bulldozer") || typeId == 3 ? MinetrackSymbol.Bulldozer
        : Contains(typeName, "operario") || Contains(typeName, "worker") || typeId == 16 ? MinetrackSymbol.Worker
        : Contains(typeName, "cuba") || Contains(typeName, "cisterna") || Contains(typeName, "tanker") || typeId is 10 or 14 ? MinetrackSymbol.Tanker
        : Contains(typeName, "cargadora") || Contains(typeName, "excavadora") || Contains(typeName, "loader") || typeId is 2 or 5 or 6 or 8 or 9 or 17 ? MinetrackSymbol.Loader
        : Contains(typeName, "camión") || Contains(typeName, "camion") || Contains(typeName, "dumper") || Contains(typeName, "truck") || typeId is 1 or 4 or 18 ? MinetrackSymbol.Truck
        : MinetrackSymbol.Other;

    /// <summary>
    /// Picks the newest trip of the machine at or before the time plus one minute of grace, with no
    /// age limit; gives null if there is none.
    /// </summary>
    public static MinetrackTrip? LatestTrip(int machineId, DateTimeOffset time, IEnumerable<MinetrackTrip> trips) =>
        trips.Where(t => t.MachineId == machineId && t.Time != DateTimeOffset.MinValue && t.Time <= time.AddMinutes(1)).OrderByDescending(t => t.Time).FirstOrDefault();

    /// <summary>
    /// Only the newest trip within two hours is considered. If that trip is finished, the result is
    /// null rather than an older unfinished trip: with a finished trip at 10:00, an unfinished one
    /// at 9:30 and a time of 10:30, it gives null.
    /// </summary>
    public static MinetrackTrip? CurrentTrip(int machineId, DateTimeOffset time, IEnumerable<MinetrackTrip> trips) =>
        trips.Where(t => t.MachineId == machineId && t.Time != DateTimeOffset.MinValue && t.Time <= time.AddMinutes(1) && time - t.Time <= TimeSpan.FromHours(2)).OrderByDescending(t => t.Time).FirstOrDefault() is { IsFinished: false } trip ? trip : null;

    public static MinetrackMaterialState State(int machineId, MinetrackPosition position, string? materialName, IEnumerable<MinetrackTrip> trips)
    {
        var state = Material(materialName);
        if (state != MinetrackMaterialState.Unknown) return state;
        // Falls back to the newest trip where the machine was the hauler or the loader, within 30
        // minutes before the position or one minute after it.
        var trip = trips.Where(t => (t.MachineId == machineId || t.LoaderId == machineId) && t.Time <= position.Time.AddMinutes(1) && position.Time - t.Time <= TimeSpan.FromMinutes(30)).OrderByDescending(t => t.Time).FirstOrDefault();
        return trip is null ? MinetrackMaterialState.Unknown : Material(trip.Material, trip.Unload);
    }
}
