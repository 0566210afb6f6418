using System.Globalization;
using System.Net;
using System.Net.Http.Headers;
using System.Net.WebSockets;
using System.Text;
using System.Text.Json;

namespace RMFreeCore.Integrations.Minetrack;

/// <summary>
/// Authenticates against a remote tracking service with email and password and stores the returned
/// bearer token. That token is used on every REST call, and also as the first websocket message.
/// REST requests retry once on a 401 after re-authenticating, and a semaphore lets only one token
/// request run at a time. Fleet is shared state, filled by catalog loads, polled positions and
/// websocket frames, while Trips is replaced on each production refresh. ListenAsync runs websocket
/// updates and position polling together until one of them ends or the caller cancels.
/// </summary>
public sealed class MinetrackClient : IDisposable
{
    private readonly HttpClient http;
    private readonly bool ownsHttp;
    private readonly MinetrackCredentials credentials;
    /// <summary>
    /// A single permit, so concurrent 401 retries take turns fetching tokens instead of
    /// overlapping.
    /// </summary>
    private readonly SemaphoreSlim authentication = new(1, 1);
    private string token = "";
    /// <summary>
    /// Volatile because it is written from the socket loop and may be read from other threads
    /// through ConnectionState.
    /// </summary>
    private volatile MinetrackConnectionState connectionState;
    public MinetrackFleet Fleet { get; } = new();
    public IReadOnlyList<MinetrackTrip> Trips { get; private set; } = Array.Empty<MinetrackTrip>();
    public Func<MinetrackCredentials>? CredentialProvider { get; set; }
    public MinetrackConnectionState ConnectionState => connectionState;
    public async Task RefreshProductionAsync(int workId, CancellationToken cancellation)
    {
        DateTimeOffset now = DateTimeOffset.UtcNow;
        // The query covers the last two hours in UTC, written without an offset. At 12:00 UTC,
        // from is 10:00:00 and to is 12:00:00 of that day.
        string from = now.AddHours(-2).ToString("yyyy-MM-ddTHH:mm:ss",
            CultureInfo.InvariantCulture);
        string to = now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
        using JsonDocument document = await RequestAsync(
            $"api/v1/work/{workId}/query/trips?from_date={from}&to_date={to}",
            null, cancellation).ConfigureAwait(false);
        // Trips is replaced wholesale. A missing machinery_id becomes 0, an unparseable start
        // becomes DateTimeOffset.MinValue, and a trip counts as finished once date_end has a
        // value.
        Trips = MinetrackJson.Rows(document.RootElement).Select(row =>
            new MinetrackTrip(
                MinetrackJson.Integer(row, "machinery_id") ?? 0,
                MinetrackJson.Integer(row, "paired_up_machine_id"),
                DateTimeOffset.TryParse(
                        MinetrackJson.Text(row, "date_start"), CultureInfo.InvariantCulture,
                        DateTimeStyles.AssumeUniversal, out DateTimeOffset start)
                    ? start : DateTimeOffset.MinValue,
                MinetrackJson.Text(row, "material"),
                MinetrackJson.Text(row, "unload_point_name")) {
                Quantity = MinetrackJson.FiniteNumber(row, "quantity"),
                QuantityUnit = MinetrackJson.Text(row, "quantity_unit").Trim(),
                OperatorId = MinetrackJson.Integer(row, "operator_id"),
                OperatorName = MinetrackJson.Text(row, "operator_name"),
                IsFinished = MinetrackJson.HasValue(row, "date_end"),
            }).ToArray();
    }

    public Uri ServiceUri { get; }
    public Uri SocketUri { get; }

    public MinetrackClient(MinetrackCredentials credentials, HttpClient? http = null,
        Uri? serviceUri = null, Uri? socketUri = null)
    {
        this.credentials = credentials;
        this.http = http ?? new HttpClient { Timeout = TimeSpan.FromSeconds(25) };
        ownsHttp = http is null;
        // Relative paths are resolved against this base with new Uri(base, path), so a custom base
        // needs a trailing slash or its last path segment is replaced.
        ServiceUri = serviceUri ?? new Uri("https://minetrack.civilnova.com/");
        SocketUri = socketUri ?? new Uri("wss://minetrack.civilnova.com/ws/");
    }

    public async Task<IReadOnlyList<MinetrackWork>> ConnectAsync(CancellationToken cancellation)
    {
        await AuthenticateAsync(cancellation).ConfigureAwait(false);
        using JsonDocument document = await RequestAsync("api/auth/works", null, cancellation)
            .ConfigureAwait(false);
        // Works without an id, or with an id of zero or below, are dropped from the result.
        return MinetrackJson.Rows(document.RootElement)
            .Select(row => new MinetrackWork(
                MinetrackJson.Integer(row, "id") ?? 0,
                MinetrackJson.Text(row, "name")))
            .Where(work => work.Id > 0).ToArray();
    }

    private async Task AuthenticateAsync(CancellationToken cancellation)
    {
        await authentication.WaitAsync(cancellation).ConfigureAwait(false);
        try
        {
        using var request = new HttpRequestMessage(HttpMethod.Post,
            new Uri(ServiceUri, "api/auth/token"));
        // A set CredentialProvider is asked on every authentication, so changed credentials are
        // used on the next 401 retry.
        MinetrackCredentials active = CredentialProvider?.Invoke() ?? credentials;
        request.Content = JsonContent(new { email = active.Email, password = active.Password });
        using var response = await http.SendAsync(request, cancellation).ConfigureAwait(false);
        response.EnsureSuccessStatusCode();
        using JsonDocument document = JsonDocument.Parse(
            await response.Content.ReadAsStringAsync(cancellation).ConfigureAwait(false));
        // The service may answer with a bare JSON string or with an object holding token or
        // access_token. Either form is accepted.
        token = document.RootElement.ValueKind == JsonValueKind.String
            ? document.RootElement.GetString() ?? ""
            : MinetrackJson.Text(document.RootElement, "token", "access_token");
        if (string.IsNullOrWhiteSpace(token))
            throw new InvalidDataException("Minetrack: empty authentication token.");
        }
        finally { authentication.Release(); }
    }

    private static StringContent JsonContent(object body) =>
        new(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json");
    public Task<JsonDocument> QueryAsync(string path, object? filters,
        CancellationToken cancellation) => RequestAsync(path, filters, cancellation);

    internal async Task<string> ImportCharacterizationsAsync(int workId, string csv,
        Action authorize, CancellationToken cancellation)
    {
        if (workId <= 0) throw new ArgumentOutOfRangeException(nameof(workId));
        // The request is rebuilt on each pass because an HttpRequestMessage cannot be sent twice.
        // A 401 on the first pass re-authenticates once, and a 401 on the second pass throws
        // through EnsureSuccessStatusCode.
        for (int attempt = 0; attempt < 2; attempt++)
        {
            authorize();
            using var request = new HttpRequestMessage(HttpMethod.Post,
                new Uri(ServiceUri, $"api/v1/work/{workId}/characterizations/import"));
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
            request.Content = new ByteArrayContent(Encoding.UTF8.GetBytes(csv));
            request.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
            using var response = await http.SendAsync(request, cancellation).ConfigureAwait(false);
            if (response.StatusCode == HttpStatusCode.Unauthorized && attempt == 0)
            {
                // The license is re-checked before fetching a new token, so a revoked license
                // stops the retry.
                authorize();
                await AuthenticateAsync(cancellation).ConfigureAwait(false);
                continue;
            }
            response.EnsureSuccessStatusCode();
            return await response.Content.ReadAsStringAsync(cancellation).ConfigureAwait(false);
        }
        throw new InvalidOperationException("Minetrack: authentication retry exhausted.");
    }

    private async Task<JsonDocument> RequestAsync(string path, object? body,
        CancellationToken cancellation)
    {
        for (int attempt = 0; attempt < 2; attempt++)
        {
            // A null body means GET; any body is serialized as JSON and POSTed. Callers own and
            // must dispose the returned JsonDocument.
            using var request = new HttpRequestMessage(body is null ? HttpMethod.Get : HttpMethod.Post,
                new Uri(ServiceUri, path));
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
            if (body is not null) request.Content = JsonContent(body);
            using var response = await http.SendAsync(request, cancellation).ConfigureAwait(false);
            if (response.StatusCode == HttpStatusCode.Unauthorized && attempt == 0)
            {
                await AuthenticateAsync(cancellation).ConfigureAwait(false);
                continue;
            }
            response.EnsureSuccessStatusCode();
            return JsonDocument.Parse(await response.Content.ReadAsStringAsync(cancellation)
                .ConfigureAwait(false));
        }
        throw new InvalidOperationException("Minetrack: authentication retry exhausted.");
    }

    public async Task<MinetrackCatalog> LoadCatalogAsync(int workId, CancellationToken cancellation)
    {
        (string Path, Dictionary<int, string> Target)[] sources = {
            ($"api/v1/work/{workId}/machinery?is_fixed=false&is_online=false", Fleet.Names),
            ($"api/v1/work/{workId}/logistics/unload_points", Fleet.UnloadPoints),
            ($"api/v1/work/{workId}/materials", Fleet.Materials),
            ($"api/v1/work/{workId}/operators", Fleet.Operators),
            ($"api/v1/work/{workId}/machinery_status", Fleet.MachineryStatuses),
        };
        // The five sources are fetched one after another and merged into Fleet. Only names, unload
        // points and materials appear in the returned catalog, sorted by id, while operators and
        // statuses stay in Fleet.
        foreach (var source in sources)
        {
            using JsonDocument document = await RequestAsync(source.Path, null, cancellation)
                .ConfigureAwait(false);
            MinetrackJson.ApplyNames(source.Target, document.RootElement);
        }
        return new MinetrackCatalog(
            Fleet.Names.OrderBy(item => item.Key).ToArray(),
            Fleet.UnloadPoints.OrderBy(item => item.Key).ToArray(),
            Fleet.Materials.OrderBy(item => item.Key).ToArray());
    }

    public async Task RefreshPositionsAsync(int workId, CancellationToken cancellation)
    {
        // The body makes RequestAsync POST, asking only for positions reported within the last 120
        // seconds.
        var filters = new
        {
            filters = new[] { new { field = "seconds", values = new[] { "120" } } },
        };
        using JsonDocument document = await RequestAsync(
            $"api/v1/work/{workId}/search/open_shift_positions",
            filters,
            cancellation).ConfigureAwait(false);
        Fleet.Apply(MinetrackJson.Positions(document.RootElement.GetRawText()), workId);
    }

    public async Task ListenAsync(int workId, CancellationToken cancellation)
    {
        using CancellationTokenSource lifetime =
            CancellationTokenSource.CreateLinkedTokenSource(cancellation);
        Task socket = ListenSocketAsync(workId, lifetime.Token);
        Task poll = PollPositionsAsync(workId, lifetime.Token);
        // Whichever task ends first, including by fault, cancels the other. Poll has no catch, so
        // a failed HTTP poll ends the whole listen.
        await Task.WhenAny(socket, poll).ConfigureAwait(false);
        lifetime.Cancel();
        // If the caller cancelled, any resulting exception surfaces as OperationCanceledException.
        // Otherwise the first task's exception propagates.
        try { await Task.WhenAll(socket, poll).ConfigureAwait(false); }
        catch (Exception) when (cancellation.IsCancellationRequested)
        { throw new OperationCanceledException(cancellation); }
    }

    private async Task PollPositionsAsync(int workId, CancellationToken cancellation)
    {
        while (!cancellation.IsCancellationRequested)
        {
            await RefreshPositionsAsync(workId, cancellation).ConfigureAwait(false);
            // The 10 second wait starts after each refresh completes, so the real interval is the
            // refresh time plus 10 seconds.
            await Task.Delay(TimeSpan.FromSeconds(10), cancellation).ConfigureAwait(false);
        }
    }

    private async Task ListenSocketAsync(int workId, CancellationToken cancellation)
    {
        int backoff = 1000;
        while (!cancellation.IsCancellationRequested)
        {
            try
            {
                connectionState = MinetrackConnectionState.Connecting;
                using var socket = new ClientWebSocket();
                // Aborting the socket on cancellation makes a pending connect or receive end at
                // once.
                using var registration = cancellation.Register(socket.Abort);
                await socket.ConnectAsync(SocketUri, cancellation).ConfigureAwait(false);
                // The service expects the token as the first text message and the subscription as
                // the second; only after both is the state Live.
                await socket.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes(token)),
                    WebSocketMessageType.Text, true, cancellation).ConfigureAwait(false);
                string subscription = JsonSerializer.Serialize(new {
                    FetchType = "HOUSEKEEPING", WorkId = workId
                });
                await socket.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes(subscription)),
                    WebSocketMessageType.Text, true, cancellation).ConfigureAwait(false);
                connectionState = MinetrackConnectionState.Live;
                while (!cancellation.IsCancellationRequested)
                {
                    string? frame = await ReceiveTextAsync(socket, cancellation).ConfigureAwait(false);
                    // A close frame is treated as a failure, so the reconnect waits for the backoff.
                    if (frame is null)
                        throw new WebSocketException(WebSocketError.ConnectionClosedPrematurely);
                    Fleet.Apply(MinetrackJson.Positions(frame), workId);
                    // The backoff resets only once the server has sent positions for the
                    // subscription.
                    backoff = 1000;
                }
            }
            catch (OperationCanceledException) when (cancellation.IsCancellationRequested)
            { throw; }
            catch (Exception)
            {
                connectionState = MinetrackConnectionState.Error;
                await Task.Delay(backoff, cancellation).ConfigureAwait(false);
                // Waits double after each failure and are capped at 30 seconds: 1, 2, 4, 8, 16,
                // then 30 seconds.
                backoff = Math.Min(30000, backoff * 2);
            }
        }
    }

    public static async Task<string?> ReceiveTextAsync(WebSocket socket,
        CancellationToken cancellation)
    {
        // Fragments are read 8 KB at a time and collected until EndOfMessage.
        byte[] buffer = new byte[8192];
        using var message = new MemoryStream();
        WebSocketReceiveResult result;
        do
        {
            result = await socket.ReceiveAsync(new ArraySegment<byte>(buffer), cancellation)
                .ConfigureAwait(false);
            if (result.MessageType == WebSocketMessageType.Close) return null;
            // The limit is checked before writing, so a message of exactly 1,048,576 bytes passes
            // and one byte more throws.
            if (message.Length + result.Count > 1_048_576)
                throw new IOException("Minetrack: position message exceeds size limit.");
            message.Write(buffer, 0, result.Count);
        }
        while (!result.EndOfMessage);
        // Only the last fragment's type is checked. A binary message yields "{}" instead of its
        // bytes.
        return result.MessageType == WebSocketMessageType.Text
            ? Encoding.UTF8.GetString(message.ToArray())
            : "{}";
    }

    public void Dispose()
    {
        // Fleet and Trips are left as they are, and the HttpClient is disposed only when this
        // instance created it.
        if (ownsHttp) http.Dispose();
        authentication.Dispose();
    }
}
