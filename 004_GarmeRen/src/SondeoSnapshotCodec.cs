/*
 * Converts a drillhole group and its holes to and from JSON through SondeoExportSnapshot. Both
 * directions build their options with Options, which serializes public fields, accepts NaN and
 * infinity as named literals, and routes object-typed values through AssayValueConverter. That
 * converter stores each value as a kind name plus invariant-culture text so Read can rebuild the
 * same runtime type.
 */
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace GarmeRen;

/// <summary>Serializes drillhole exports without depending on any file-format backend.</summary>
public static class SondeoSnapshotCodec
{
    internal static JsonSerializerOptions Options()
    {
        // Without named floating-point literals, writing any NaN or infinite double would throw.
        var o = new JsonSerializerOptions
        {
            IncludeFields = true,
            NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals
        };
        o.Converters.Add(new AssayValueConverter());
        return o;
    }

    /// <summary>Writes the export snapshot as JSON.</summary>
    public static string Write(SondeoGroup group, IEnumerable<Sondeo> holes) =>
        JsonSerializer.Serialize(new SondeoExportSnapshot { Group = group, Holes = holes.ToList() }, Options());

    /// <summary>Reads a drillhole export snapshot from JSON.</summary>
    public static SondeoExportSnapshot Read(string text) =>
        JsonSerializer.Deserialize<SondeoExportSnapshot>(text, Options()) ?? throw new JsonException("Invalid drillhole snapshot.");

    private sealed class AssayValueConverter : JsonConverter<object?>
    {
        public override object? Read(ref Utf8JsonReader reader, Type type, JsonSerializerOptions options)
        {
            using var document = JsonDocument.ParseValue(ref reader);
            var root = document.RootElement;
            var kind = root.GetProperty("kind").GetString();
            var text = root.GetProperty("value").GetString() ?? "";
            // DBNull is matched by name first, since its text carries nothing to convert.
            if (kind == nameof(DBNull)) return DBNull.Value;
            if (!Enum.TryParse(kind, out TypeCode typeCode))
                throw new JsonException("Invalid sample value type.");
            // Covers Boolean, Char, every integer type, Single, Double, Decimal and String; kind
            // Double with value 1.5 gives the double 1.5.
            if (typeCode is >= TypeCode.Boolean and <= TypeCode.Decimal or TypeCode.String)
                return Convert.ChangeType(text, typeCode, CultureInfo.InvariantCulture);
            if (typeCode == TypeCode.DateTime)
                return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            throw new JsonException("Unsupported sample value type.");
        }

        public override void Write(Utf8JsonWriter writer, object? value, JsonSerializerOptions options)
        {
            var typeCode = value is null ? TypeCode.Object : Type.GetTypeCode(value.GetType());
            writer.WriteStartObject();
            // Values without a simple type code, null included, are labelled String, so Read
            // returns them as text.
            writer.WriteString("kind", value is DBNull ? nameof(DBNull) : typeCode == TypeCode.Object ? nameof(String) : typeCode.ToString());
            // DateTime uses the round-trip O format, which the RoundtripKind parse in Read
            // restores along with its Kind.
            writer.WriteString("value", value is DateTime date ? date.ToString("O", CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture));
            writer.WriteEndObject();
        }
    }
}
