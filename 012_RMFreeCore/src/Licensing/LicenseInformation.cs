/*
 * Holds the outcome of a licence check and the readers that produce it. LicenseIdentityReader
 * lists candidate licence files and reads a product code from one. LicenseResponseReader turns the
 * server's JSON reply into a field map, then reads text, yes/no and date fields from that map.
 * Malformed JSON, or any value the readers cannot read, surfaces as InvalidDataException.
 */
using System.Text;
using System.Text.Json;

namespace RMFreeCore.Licensing;

public enum LicenseVerification { NotChecked, Checking, Confirmed, Cached, Unavailable }

public enum LicenseIssue
{
    None, IdentityNotFound, IdentityUnreadable, IdentityInvalid, Cancelled, Timeout,
    CacheUnavailable, ConnectionFailed, ResponseInvalid, NoServerRecord, InconsistentAssignment
}

public enum LicenseStatus { Unknown, Active, Expired, Revoked, NotAssigned, NoLicense }

public enum PreviewLicenseDecision { Allowed, LicenseRequired, VerificationUnavailable }

/// <summary>What the last licence check found; also the JSON of the licence cache.</summary>
public sealed record LicenseInformation
{
    public LicenseVerification Verification { get; init; }
    public LicenseIssue Issue { get; init; }
    public LicenseStatus Status { get; init; }
    /// <summary>The server's answer was read now or earlier (cache).</summary>
    public bool IsVerified => Verification is LicenseVerification.Confirmed or LicenseVerification.Cached;
    public string ProductCode { get; init; } = "";
    public string LicenseFilePath { get; init; } = "";
    public string MachineName { get; init; } = Environment.MachineName;
    public string RegisteredMachineName { get; init; } = "";
    public string CustomerName { get; init; } = "";
    public string LicenseType { get; init; } = "";
    public bool? SharedLicenseRegistered { get; init; }
    public string LicenseKey { get; init; } = "";
    public bool? AssignedToEquipment { get; init; }
    public bool? Revoked { get; init; }
    public bool? InUse { get; init; }
    public bool? Expires { get; init; }
    public string RevocationReason { get; init; } = "";
    public DateTime? ActivationDate { get; init; }
    public DateTime? ExpirationDate { get; init; }
    public DateTime? MaintenanceEndDate { get; init; }
    public DateTimeOffset? LastVerifiedAt { get; init; }
}

public sealed class QuavaRexLicenseOptions
{
    public TimeSpan Timeout { get; set; } = TimeSpan.FromSeconds(20);
    /// <summary>JSON file that remembers the chosen licence file.</summary>
    public string? SettingsPath { get; set; }
    public string? LicenseFilePath { get; set; }
    /// <summary>Look for a licence file beside the program when none is configured.</summary>
    public bool AutoDiscover { get; set; } = true;
    /// <summary>JSON copy of the last confirmed answer.</summary>
    public string? CachePath { get; set; }
}

/// <summary>Reads the product code from a licence file: its first non-blank line.</summary>
public static class LicenseIdentityReader
{
    public sealed record Identity(string ProductCode, string FilePath);

    public static async Task<Identity> ReadAsync(string path, CancellationToken cancellation)
    {
        // Resolving to a full path first means the existence check and the returned Identity use
        // the same absolute path.
        FileInfo file = new(Path.GetFullPath(path));
        if (!file.Exists) throw new FileNotFoundException(null, file.FullName);
        // Files over 64 KiB are rejected before any text is read.
        if (file.Length > 65_536) throw new InvalidDataException();
        using StreamReader reader = new(file.FullName, Encoding.UTF8, true);
        string text = await reader.ReadToEndAsync(cancellation).ConfigureAwait(false);
        // Trimming after splitting on '\n' also drops a trailing '\r', so Windows line endings
        // work; an all-blank file gives "", which the next check rejects.
        string code = text.Split('\n').Select(l => l.Trim()).FirstOrDefault(l => l.Length > 0) ?? "";
        // The code must be 1 to 128 letters, digits, '-' or '_'; for example "ABC-12" passes and
        // "AB 12" fails on the space.
        if (code.Length is 0 or > 128 || !code.All(c => char.IsLetterOrDigit(c) || c is '-' or '_'))
            throw new InvalidDataException();
        return new Identity(code, file.FullName);
    }

    /// <summary>
    /// Yields the configured path first, without checking it exists. Then, with autoDiscover, it
    /// yields every *.lic file in the program folder, sorted by name ignoring case. Being lazy, it
    /// lists the folder only if the caller reads past the configured entry.
    /// </summary>
    public static IEnumerable<string> Candidates(string? configured, bool autoDiscover)
    {
        if (!string.IsNullOrWhiteSpace(configured)) yield return configured!;
        if (!autoDiscover || !Directory.Exists(AppContext.BaseDirectory)) yield break;
        foreach (string file in Directory.EnumerateFiles(AppContext.BaseDirectory, "*.lic").OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
            yield return file;
    }
}

/// <summary>Reads the licence server's answers: one JSON object (or an array holding it) of text fields.</summary>
public static class LicenseResponseReader
{
    /// <summary>The record's fields, or null when the server has no record.</summary>
    public static Dictionary<string, string>? Read(string text)
    {
        // A blank reply means no record, not an error.
        if (string.IsNullOrWhiteSpace(text)) return null;
        try
        {
            using JsonDocument document = JsonDocument.Parse(text);
            JsonElement root = document.RootElement;
            // An array reply stands for its first element; an empty array means no record.
            if (root.ValueKind == JsonValueKind.Array)
            {
                if (root.GetArrayLength() == 0) return null;
                root = root[0];
            }
            if (root.ValueKind == JsonValueKind.Null) return null;
            if (root.ValueKind != JsonValueKind.Object) throw new InvalidDataException();
            // Field names match ignoring case, and a repeated name keeps its last value.
            Dictionary<string, string> fields = new(StringComparer.OrdinalIgnoreCase);
            // Strings come unquoted and JSON null becomes "". Numbers, booleans and nested values
            // keep their raw JSON text, so true reads as "true" and 5 as "5".
            foreach (JsonProperty property in root.EnumerateObject())
                fields[property.Name] = property.Value.ValueKind switch
                {
                    JsonValueKind.String => property.Value.GetString()!,
                    JsonValueKind.Null => "",
                    _ => property.Value.GetRawText()
                };
            // An empty object {} counts as no record.
            return fields.Count == 0 ? null : fields;
        }
        catch (JsonException exception) { throw new InvalidDataException(exception.Message, exception); }
    }

    public static string Text(Dictionary<string, string>? fields, string name) =>
        fields is not null && fields.TryGetValue(name, out string? value) ? value.Trim() : "";

    /// <summary>
    /// Accepts English and Spanish yes/no words, ignoring case. Empty means unknown (null); any
    /// other text, such as "maybe", is malformed.
    /// </summary>
    public static bool? Boolean(Dictionary<string, string>? fields, string name) =>
        Text(fields, name).ToLowerInvariant() switch
        {
            "1" or "true" or "si" or "sí" or "yes" or "s" => true,
            "0" or "false" or "no" or "n" => false,
            "" => null,
            _ => throw new InvalidDataException()
        };

    public static DateTime? Date(Dictionary<string, string>? fields, string name)
    {
        string text = Text(fields, name);
        // An empty value or a zero date such as "0000-00-00 00:00:00" means no date.
        if (text.Length == 0 || text.StartsWith("0000-00-00", StringComparison.Ordinal)) return null;
        return DateTime.TryParse(text, System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, out DateTime date) ? date : throw new InvalidDataException();
    }

    public static string Decode(byte[] content, string? charset)
    {
        Encoding encoding;
        // Uses the reply's charset with surrounding quotes removed. It falls back to UTF-8 when no
        // charset is given or the name is unknown.
        try { encoding = string.IsNullOrWhiteSpace(charset) ? Encoding.UTF8 : Encoding.GetEncoding(charset!.Trim('"')); }
        catch (ArgumentException) { encoding = Encoding.UTF8; }
        return encoding.GetString(content).TrimStart('\uFEFF');
    }
}
