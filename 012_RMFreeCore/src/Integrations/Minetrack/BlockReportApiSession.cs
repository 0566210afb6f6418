/*
 * Gates every outbound block-report call behind a license check that is re-read on each call. The
 * session owns one MinetrackClient, which shares the session's HttpClient. ConnectMinetrackAsync
 * must succeed before SendMinetrackAsync, because sending is allowed only for work ids returned by
 * the last connect. SendZalrirelAsync posts JSON straight to one of two endpoints and needs no
 * prior connect.
 */
using System.Net;
using System.Net.Http.Headers;
using System.Text;
using RMFreeCore.Licensing;

namespace RMFreeCore.Integrations.Minetrack;

public sealed class BlockReportApiSession : IDisposable
{
    private readonly Func<LicenseInformation> license;
    private readonly HttpClient http;
    private readonly bool ownsHttp;
    /// <summary>
    /// These are the work ids from the most recent successful connect. Sending to any other id is
    /// rejected.
    /// </summary>
    private HashSet<int> works = new();
    private MinetrackClient? minetrack;

    /// <summary>
    /// The license delegate is called on every check, so a license that changes mid-session takes
    /// effect at the next call.
    /// </summary>
    public bool IsAllowed => BlockReportIntegrationPolicy.IsAllowed(license());

    public BlockReportApiSession(Func<LicenseInformation> license, HttpClient? http = null)
    {
        this.license = license;
        this.http = http ?? new HttpClient { Timeout = TimeSpan.FromSeconds(120) };
        // Only a client created here is disposed by the session. The same instance is passed into
        // MinetrackClient, which therefore never disposes it.
        ownsHttp = http is null;
    }

    private void Authorize()
    {
        if (!IsAllowed)
            throw new UnauthorizedAccessException("ReportCompanyDenied");
    }

    public async Task<IReadOnlyList<MinetrackWork>> ConnectMinetrackAsync(
        MinetrackCredentials credentials, CancellationToken cancellation = default)
    {
        Authorize();
        // The old ids and client are dropped first, so if the new connect throws, works stays
        // empty and sending is refused.
        works.Clear();
        minetrack?.Dispose();
        minetrack = new MinetrackClient(credentials, http);
        var result = await minetrack.ConnectAsync(cancellation).ConfigureAwait(false);
        // The license is checked again after the network wait, so ids are not recorded if
        // permission was lost while connecting.
        Authorize();
        works = result.Select(work => work.Id).ToHashSet();
        return result;
    }

    public async Task<string> SendMinetrackAsync(int workId, string csv,
        CancellationToken cancellation = default)
    {
        Authorize();
        if (minetrack is null || !works.Contains(workId))
            throw new InvalidOperationException("ReportWorkRequired");
        if (string.IsNullOrWhiteSpace(csv))
            throw new ArgumentException("ReportEmptyPayload");
        // Authorize is passed as a callback so the client re-checks the license before each
        // attempt and before re-authenticating.
        return await minetrack.ImportCharacterizationsAsync(workId, csv, Authorize, cancellation)
            .ConfigureAwait(false);
    }

    public async Task<string> SendZalrirelAsync(ZalrirelBlockReportTarget target, string token,
        string json, CancellationToken cancellation = default)
    {
        Authorize();
        // Enum.IsDefined rejects integer values cast to the enum, so only named targets reach the
        // endpoint choice.
        if (!Enum.IsDefined(target)) throw new ArgumentOutOfRangeException(nameof(target));
        if (string.IsNullOrWhiteSpace(token)) throw new ArgumentException("ReportTokenRequired");
        if (string.IsNullOrWhiteSpace(json)) throw new ArgumentException("ReportEmptyPayload");
        // Production selects the first endpoint; every other defined target selects the second.
        string endpoint = target == ZalrirelBlockReportTarget.Production
            ? "https://apicopper.example/v1/raw"
            : "https://apicopper.example/v1/raw-cgdm";
        using var request = new HttpRequestMessage(HttpMethod.Post, endpoint);
        request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token.Trim());
        request.Content = new StringContent(json, Encoding.UTF8, "application/json");
        using var response = await http.SendAsync(request, cancellation).ConfigureAwait(false);
        // A non-success status throws HttpRequestException, and the response body is not returned.
        response.EnsureSuccessStatusCode();
        return await response.Content.ReadAsStringAsync(cancellation).ConfigureAwait(false);
    }

    public void Dispose()
    {
        works.Clear();
        minetrack?.Dispose();
        if (ownsHttp) http.Dispose();
    }
}
