/*
 * Checks this installation's license against a remote HTTPS service, keeps the latest result in
 * Current and raises InformationChanged whenever it changes. RefreshAsync starts a background
 * CheckAsync unless one is already running. That check finds the identity file, reads its product
 * code, queries up to two endpoints through VerifyAsync and merges the answers in Combine. A
 * verified result is written to a JSON cache, and a failed check falls back to that cache when the
 * product code matches. The gate lock guards current and running, and events are raised outside
 * it.
 */
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.Json;

namespace RMFreeCore.Licensing;

public sealed class QuavaRexLicenseService
{
    private sealed record LicenseSettings(string? LicenseFilePath);
    /// <summary>
    /// Redirects are turned off so that QueryTextAsync can follow them itself and check each
    /// target. The infinite client timeout leaves the time limit to the per-check token built from
    /// options.Timeout.
    /// </summary>
    private static readonly HttpClient SharedClient = new(new HttpClientHandler
    {
        AllowAutoRedirect = false
    }) { Timeout = Timeout.InfiniteTimeSpan };

    private readonly HttpClient client;
    private readonly QuavaRexLicenseOptions options;
    private readonly TimeProvider clock;
    private readonly object gate = new();
    private LicenseInformation current = new();
    /// <summary>
    /// Holds the in-flight check so that concurrent refreshes share one task. It stays set after
    /// completion and is replaced only by the next refresh.
    /// </summary>
    private Task<LicenseInformation>? running;

    public LicenseInformation Current
    {
        get { lock (gate) return current; }
    }

    public event EventHandler? InformationChanged;

    public QuavaRexLicenseService(
        HttpClient? client = null,
        QuavaRexLicenseOptions? options = null,
        TimeProvider? clock = null)
    {
        this.client = client ?? SharedClient;
        this.options = options ?? new QuavaRexLicenseOptions();
        this.clock = clock ?? TimeProvider.System;
        // The timeout must be positive and at most two minutes. Any other value throws before the
        // service can be used.
        if (this.options.Timeout <= TimeSpan.Zero ||
            this.options.Timeout > TimeSpan.FromMinutes(2))
            throw new ArgumentOutOfRangeException(nameof(options));
    }

    public Task<LicenseInformation> RefreshAsync(
        CancellationToken cancellation = default)
    {
        Task<LicenseInformation>? active;
        Task<LicenseInformation> task;
        lock (gate)
        {
            active = running;
            // A check that is still running is returned to every caller instead of starting a
            // second one. The later caller's cancellation token is not applied to it.
            if (active is { IsCompleted: false }) return active;
            // Current switches to Checking before the task starts so that listeners see the
            // pending state. The event is raised only after the lock is released.
            current = current with
            {
                Verification = LicenseVerification.Checking,
                Issue = LicenseIssue.None
            };
            // Task.Run keeps the synchronous start of CheckAsync off the caller's thread.
            task = running = Task.Run(() => CheckAsync(cancellation));
        }
        InformationChanged?.Invoke(this, EventArgs.Empty);
        return task;
    }

    public async Task<LicenseInformation> UseLicenseFileAsync(
        string path, CancellationToken cancellation = default)
    {
        // The new file is read first, so an unreadable or invalid file throws here before the
        // settings or options change.
        LicenseIdentityReader.Identity identity =
            await LicenseIdentityReader.ReadAsync(path, cancellation)
                .ConfigureAwait(false);
        Task<LicenseInformation>? active;
        lock (gate) active = running;
        // Waiting for a running check makes the RefreshAsync below start a fresh check with the
        // new path instead of returning the old task.
        if (active is not null)
            await active.WaitAsync(cancellation).ConfigureAwait(false);
        // The path is saved through WriteJson so that ReadConfiguredPath finds it on later runs.
        // It is then set in options so that the coming check uses it.
        if (options.SettingsPath is not null)
            WriteJson(options.SettingsPath, new LicenseSettings(identity.FilePath));
        options.LicenseFilePath = identity.FilePath;
        return await RefreshAsync(cancellation).ConfigureAwait(false);
    }

    private async Task<LicenseInformation> CheckAsync(CancellationToken cancellation)
    {
        LicenseInformation result = new() { Verification = LicenseVerification.Unavailable };
        // Tells the catch blocks whether a failure came from finding or reading the identity file
        // or from the later server and cache steps. The same exception type therefore maps to
        // different issues.
        bool readingIdentity = true;
        // FileNotFoundException and DirectoryNotFoundException are both IOException subclasses, so
        // their clause has to come before the general IOException clause.
        try
        {
            // A path from the settings file is used only when none is set yet. ReadConfiguredPath
            // returns null on any read problem.
            options.LicenseFilePath ??= ReadConfiguredPath(options.SettingsPath);
            IEnumerable<string> paths = LicenseIdentityReader.Candidates(
                    options.LicenseFilePath, options.AutoDiscover)
                .Distinct(StringComparer.OrdinalIgnoreCase);
            // An explicit path is used even when the file does not exist, and then ReadAsync fails
            // and the issue becomes IdentityNotFound. Candidates are probed in order only when no
            // path is set, and the first existing file wins.
            string? path = !string.IsNullOrWhiteSpace(options.LicenseFilePath)
                ? options.LicenseFilePath
                : paths.FirstOrDefault(File.Exists);
            if (path is null)
            {
                result = result with { Issue = LicenseIssue.IdentityNotFound };
            }
            else
            {
                result = result with { LicenseFilePath = Path.GetFullPath(path) };
                LicenseIdentityReader.Identity identity =
                    await LicenseIdentityReader.ReadAsync(path, cancellation)
                        .ConfigureAwait(false);
                result = result with
                {
                    ProductCode = identity.ProductCode,
                    LicenseFilePath = identity.FilePath
                };
                // From this point on, errors are counted as server, response or cache problems.
                readingIdentity = false;
                using CancellationTokenSource timeout =
                    CancellationTokenSource.CreateLinkedTokenSource(cancellation);
                // The timeout covers all server queries of this check together, not each request.
                // The token is linked, so the caller's cancellation still applies.
                timeout.CancelAfter(options.Timeout);
                // The product code is escaped so that characters such as & or spaces cannot change
                // the query string.
                string query = "?CP=" + Uri.EscapeDataString(identity.ProductCode);
                result = await VerifyAsync(result, query, timeout.Token)
                    .ConfigureAwait(false);
                if (result.IsVerified) TryWriteCache(result);
            }
        }
        catch (OperationCanceledException)
        {
            // Both the caller's token and the linked timeout raise OperationCanceledException, and
            // checking the caller's token tells them apart. For example, a request cut off by
            // CancelAfter while the caller's token is untouched becomes Timeout.
            result = result with
            {
                Issue = cancellation.IsCancellationRequested
                    ? LicenseIssue.Cancelled
                    : LicenseIssue.Timeout
            };
        }
        catch (Exception exception) when (
            exception is FileNotFoundException or DirectoryNotFoundException)
            { result = result with { Issue = readingIdentity ? LicenseIssue.IdentityNotFound : LicenseIssue.CacheUnavailable }; }
        catch (Exception exception) when (
            exception is UnauthorizedAccessException or System.Security.SecurityException)
            { result = result with { Issue = readingIdentity ? LicenseIssue.IdentityUnreadable : LicenseIssue.CacheUnavailable }; }
        catch (HttpRequestException)
            { result = result with { Issue = LicenseIssue.ConnectionFailed }; }
        catch (Exception exception) when (
            exception is InvalidDataException or ArgumentException)
            { result = result with { Issue = readingIdentity ? LicenseIssue.IdentityInvalid : LicenseIssue.ResponseInvalid }; }
        catch (IOException)
            { result = result with { Issue = readingIdentity ? LicenseIssue.IdentityUnreadable : LicenseIssue.CacheUnavailable }; }
        // Falling back to the cache needs a product code, so failures before the identity was read
        // return the unverified result unchanged. ReadCached returns the failure itself when no
        // usable cache exists.
        if (!result.IsVerified && result.ProductCode.Length > 0)
            result = ReadCached(result);
        // Every check replaces current, whether it succeeded or not.
        lock (gate) current = result;
        InformationChanged?.Invoke(this, EventArgs.Empty);
        return result;
    }

    private async Task<LicenseInformation> VerifyAsync(
        LicenseInformation identity, string query, CancellationToken cancellation)
    {
        // The equipment record decides the path. A shared license key leads to the shared-license
        // endpoint, otherwise a license key leads to the license endpoint, and with neither key
        // there is no second query.
        Dictionary<string, string>? equipment =
            await QueryAsync("equipment_activation.php" + query, cancellation)
                .ConfigureAwait(false);
        if (equipment is null) return Combine(identity, null, null);
        string? sharedLicenseKey =
            LicenseResponseReader.Text(equipment, "clave_licencia_compartida");
        if (sharedLicenseKey.Length > 0)
        {
            Dictionary<string, string>? shared =
                await QueryAsync("shared_license.php" + query +
                    "&KP=" + Uri.EscapeDataString(sharedLicenseKey), cancellation)
                    .ConfigureAwait(false);
            // sharedRegistered only reflects whether the shared endpoint returned a record. False
            // sends Combine through the normal checks with that missing record as the license.
            return Combine(identity, equipment, shared, shared is not null);
        }
        string? licenseKey = LicenseResponseReader.Text(equipment, "clave_licencia");
        Dictionary<string, string>? licence = null;
        if (licenseKey.Length > 0)
            licence = await QueryAsync("licencias.php" + query +
                "&KP=" + Uri.EscapeDataString(licenseKey), cancellation)
                .ConfigureAwait(false);
        return Combine(identity, equipment, licence);
    }

    private LicenseInformation Combine(
        LicenseInformation identity,
        Dictionary<string, string>? equipment,
        Dictionary<string, string>? licence,
        bool? sharedRegistered = null)
    {
        // A missing equipment record is reported as NoServerRecord.
        if (equipment is null) return identity with { Issue = LicenseIssue.NoServerRecord };
        bool? active = LicenseResponseReader.Boolean(equipment, "licencia_activa");
        bool? revoked = LicenseResponseReader.Boolean(equipment, "anulado");
        // Both flags are required. A response where either is missing or unparsable is thrown as
        // invalid data and ends up in CheckAsync as ResponseInvalid.
        if (!active.HasValue || !revoked.HasValue) throw new InvalidDataException();
        // The server's product code must match the one read from the identity file, ignoring case.
        if (!string.Equals(
            LicenseResponseReader.Text(equipment, "clave_producto"),
            identity.ProductCode,
            StringComparison.OrdinalIgnoreCase))
            return identity with { Issue = LicenseIssue.InconsistentAssignment };

        string license = LicenseResponseReader.Text(equipment, "clave_licencia");
        string verifiedLicense = LicenseResponseReader.Text(licence, "clave_licencia");
        LicenseInformation result = identity with
        {
            RegisteredMachineName = LicenseResponseReader.Text(equipment, "nombre_equipo"),
            CustomerName = LicenseResponseReader.Text(equipment, "nombre_cliente"),
            LicenseType = LicenseResponseReader.Text(equipment, "modelo_licencia"),
            SharedLicenseRegistered = sharedRegistered,
            LicenseKey = license,
            AssignedToEquipment = active,
            Revoked = revoked,
            RevocationReason = LicenseResponseReader.Text(equipment, "causa_anulacion"),
            ActivationDate = LicenseResponseReader.Date(equipment, "fecha_activacion"),
            InUse = LicenseResponseReader.Boolean(licence, "en_uso"),
            Expires = LicenseResponseReader.Boolean(licence, "caduca"),
            ExpirationDate = LicenseResponseReader.Date(licence, "fecha_caduca"),
            MaintenanceEndDate = LicenseResponseReader.Date(licence, "fecha_fin_mantenimiento")
        };
        // Customer name and license type fall back to the license record only when the equipment
        // record left them empty.
        if (result.CustomerName.Length == 0)
            result = result with
            {
                CustomerName = LicenseResponseReader.Text(licence, "nombre_cliente")
            };
        if (result.LicenseType.Length == 0)
            result = result with
            {
                LicenseType = LicenseResponseReader.Text(licence, "modelo_licencia")
            };
        // A registered, unrevoked shared license is confirmed at once, without the assignment
        // checks below.
        if (sharedRegistered == true && revoked == false)
            return result with
            {
                Status = Evaluate(result),
                Verification = LicenseVerification.Confirmed,
                LastVerifiedAt = clock.GetUtcNow()
            };
        // The license is not assigned here, yet the license record says it is in use and has a
        // key, which makes the assignment contradictory.
        if (!revoked.Value && active.Value == false &&
            result.InUse == true && verifiedLicense.Length > 0)
            return result with { Issue = LicenseIssue.InconsistentAssignment };
        if (active.Value && !revoked.Value)
        {
            if (licence is null) return result with { Issue = LicenseIssue.NoServerRecord };
            // An active assignment needs a non-empty equipment key equal to the license record's
            // key, and the license must not be reported as unused. InUse null passes this test but
            // fails the next one.
            if (license.Length == 0 ||
                !string.Equals(license, verifiedLicense, StringComparison.OrdinalIgnoreCase) ||
                result.InUse == false)
                return result with { Issue = LicenseIssue.InconsistentAssignment };
            // For example, Expires true with no expiration date leaves ExpirationDate null, so the
            // response is rejected as invalid instead of being treated as never expiring.
            if (result.InUse is null || result.Expires is null ||
                (result.Expires.Value && result.ExpirationDate is null))
                throw new InvalidDataException();
        }
        // Unassigned and revoked licenses also reach this point and are confirmed, and Evaluate
        // turns them into NotAssigned, NoLicense or Revoked.
        result = result with
        {
            Status = Evaluate(result),
            Verification = LicenseVerification.Confirmed,
            LastVerifiedAt = clock.GetUtcNow()
        };
        return result;
    }

    private LicenseStatus Evaluate(LicenseInformation info)
    {
        // Order matters: revocation wins over expiration, which wins over assignment.
        if (info.Revoked == true) return LicenseStatus.Revoked;
        // An Unspecified date is compared with local now, and any other kind is converted to UTC
        // first. For example, Expires true with an Unspecified expiration one day before local now
        // gives Expired even when AssignedToEquipment is true.
        if (info.Expires == true && info.ExpirationDate is DateTime expiration &&
            (expiration.Kind == DateTimeKind.Unspecified
                ? expiration < clock.GetLocalNow().DateTime
                : expiration.ToUniversalTime() < clock.GetUtcNow().UtcDateTime))
            return LicenseStatus.Expired;
        if (info.AssignedToEquipment == true) return LicenseStatus.Active;
        if (info.AssignedToEquipment == false)
            return string.Equals(info.LicenseType, "Compartida",
                StringComparison.OrdinalIgnoreCase)
                ? LicenseStatus.NotAssigned
                : LicenseStatus.NoLicense;
        // This is reached when assignment is unknown (null).
        return LicenseStatus.Unknown;
    }

    private async Task<Dictionary<string, string>?> QueryAsync(
        string relative, CancellationToken cancellation) =>
        LicenseResponseReader.Read(await QueryTextAsync(relative, cancellation)
            .ConfigureAwait(false));

    private async Task<string> QueryTextAsync(
        string relative, CancellationToken cancellation)
    {
        // Every query is relative to one fixed HTTPS base path.
        Uri address = new("https://quavarex.example/php_ccf/" + relative);
        // Up to five requests are sent: at most four redirects are followed, and a fifth redirect
        // ends the loop.
        for (int redirects = 0; redirects <= 4; redirects++)
        {
            using HttpRequestMessage request = new(HttpMethod.Get, address);
            using HttpResponseMessage response = await client.SendAsync(
                request, HttpCompletionOption.ResponseHeadersRead, cancellation)
                .ConfigureAwait(false);
            if (response.StatusCode is HttpStatusCode.MovedPermanently or
                HttpStatusCode.Found or HttpStatusCode.SeeOther or
                HttpStatusCode.TemporaryRedirect or (HttpStatusCode)308)
            {
                Uri location = response.Headers.Location
                    ?? throw new HttpRequestException();
                Uri next = new(address, location);
                // A relative Location is resolved against the current address. The target must
                // stay on HTTPS and on one of the two accepted host names, otherwise the query
                // fails as ConnectionFailed.
                if (next.Scheme != Uri.UriSchemeHttps ||
                    (next.Host != "quavarex.example" && next.Host != "www.quavarex.example"))
                    throw new HttpRequestException();
                address = next;
                continue;
            }
            // A non-success status throws HttpRequestException, which CheckAsync maps to
            // ConnectionFailed.
            response.EnsureSuccessStatusCode();
            // A declared length over 128 KiB is rejected before reading. The loop below enforces
            // the same cap when the header is missing or understates the body.
            if (response.Content.Headers.ContentLength > 131_072)
                throw new InvalidDataException();
            using Stream raw = await response.Content.ReadAsStreamAsync(cancellation)
                .ConfigureAwait(false);
            using MemoryStream content = new();
            byte[] buffer = new byte[4096];
            int read;
            while ((read = await raw.ReadAsync(buffer, cancellation).ConfigureAwait(false)) > 0)
            {
                // Example: after 32 full chunks the buffer holds 131072 bytes, so a 33rd chunk of
                // 4096 would reach 135168 and throws.
                if (content.Length + read > 131_072) throw new InvalidDataException();
                content.Write(buffer, 0, read);
            }
            // The charset from Content-Type, if there is one, is passed on for decoding.
            return LicenseResponseReader.Decode(
                content.ToArray(), response.Content.Headers.ContentType?.CharSet);
        }
        // This is reached after a fifth redirect in a row.
        throw new HttpRequestException();
    }

    private static string? ReadConfiguredPath(string? path)
    {
        if (path is null) return null;
        try
        {
            FileInfo file = new(path);
            // A missing settings file, or one over 64 KiB, counts as no configured path.
            if (!file.Exists || file.Length > 65_536) return null;
            return JsonSerializer.Deserialize<LicenseSettings>(
                    File.ReadAllText(path))?.LicenseFilePath;
        }
        catch (Exception exception) when (
            exception is IOException or UnauthorizedAccessException or
            JsonException or ArgumentException)
        {
            // Any read or parse problem also yields null, which leaves discovery to the candidate
            // list.
            return null;
        }
    }

    private LicenseInformation ReadCached(LicenseInformation failure)
    {
        if (options.CachePath is null) return failure;
        try
        {
            FileInfo file = new(options.CachePath);
            if (!file.Exists || file.Length > 131_072) return failure;
            LicenseInformation? cached = JsonSerializer.Deserialize<LicenseInformation>(
                File.ReadAllText(options.CachePath));
            // A cache entry is used only if it was verified, has a verification time and a defined
            // status value, and belongs to the same product code.
            if (cached is null || !cached.IsVerified || cached.LastVerifiedAt is null ||
                !Enum.IsDefined(cached.Status) ||
                !string.Equals(
                    cached.ProductCode, failure.ProductCode, StringComparison.OrdinalIgnoreCase))
                return failure;
            // Status is recomputed against the current clock, so a license that expired after
            // caching shows as Expired. Machine name, file path and issue come from the failed
            // check, and Verification becomes Cached.
            return cached with
            {
                MachineName = failure.MachineName,
                LicenseFilePath = failure.LicenseFilePath,
                Status = Evaluate(cached),
                Verification = LicenseVerification.Cached,
                Issue = failure.Issue
            };
        }
        catch (Exception exception) when (
            exception is IOException or UnauthorizedAccessException or
            JsonException or ArgumentException)
        {
            return failure;
        }
    }

    private void TryWriteCache(LicenseInformation info)
    {
        if (options.CachePath is null) return;
        // Cache write errors are swallowed so that a verified result is still published.
        try { WriteJson(options.CachePath, info); }
        catch (Exception exception) when (
            exception is IOException or UnauthorizedAccessException or ArgumentException)
        { }
    }
    private static void WriteJson<T>(string path, T value)
    {
        // Creates the target's directory first.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path))!);
        // The temporary file sits next to the target under a unique name for each write and
        // replaces the target only after being written in full. A failed write therefore leaves
        // the old file in place.
        string temporary = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            File.WriteAllText(temporary, JsonSerializer.Serialize(value));
            File.Move(temporary, path, true);
        }
        finally
        {
            // If the write or the move failed, the leftover temporary file is removed. After a
            // successful move it no longer exists.
            if (File.Exists(temporary)) File.Delete(temporary);
        }
    }
}
