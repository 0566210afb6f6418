/*
 * Drives the licence service through a replaced HttpClient handler, Answers, which looks up a
 * fixed JSON body by the last path segment of each request. Check writes a temporary licence file
 * holding a product code, turns off discovery, calls RefreshAsync once and returns the result. The
 * tests then pass that result to the preview and block-report policies.
 */
using System.Net;
using System.Net.Http;
using RMFreeCore.Licensing;

namespace RecMin.Tests;

public class LicenceTests
{
    /// <summary>Answers the licence queries from a table of page -> JSON, or fails like an unreachable server.</summary>
    sealed class Answers(Dictionary<string, string>? pages) : HttpMessageHandler
    {
        /// <summary>
        /// Without a table, every request fails with HttpRequestException. With a table, pages that
        /// are not listed still answer 200 with an empty JSON array.
        /// </summary>
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            if (pages is null) throw new HttpRequestException("unreachable");
            // Only the final URI segment is used as the key, so the base path and any query are
            // ignored.
            string page = request.RequestUri!.Segments.Last();
            return Task.FromResult(new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(pages.TryGetValue(page, out var json) ? json : "[]") });
        }
    }

    static async Task<LicenseInformation> Check(Dictionary<string, string>? pages)
    {
        // The licence file holds only the product code and a newline, and the service reports it
        // back as ProductCode.
        string file = Path.GetTempFileName();
        File.WriteAllText(file, "PRODUCT-123\n");
        var service = new QuavaRexLicenseService(new HttpClient(new Answers(pages)),
            new QuavaRexLicenseOptions { LicenseFilePath = file, AutoDiscover = false, Timeout = TimeSpan.FromSeconds(10) });
        return await service.RefreshAsync();
    }

    /// <summary>
    /// Page name of the equipment activation query, shared by the tests below.
    /// </summary>
    const string Equipment = "equipment_activation.php";

    [Fact]
    public async Task UnreachableServerLeavesTheLicenceUnverified()
    {
        LicenseInformation info = await Check(null);
        // Even when the connection fails, the product code read from the file is still reported.
        Assert.Equal(LicenseIssue.ConnectionFailed, info.Issue);
        Assert.Equal("PRODUCT-123", info.ProductCode);
        // An unreachable server gives VerificationUnavailable rather than LicenseRequired.
        Assert.Equal(PreviewLicenseDecision.VerificationUnavailable, PreviewLicensePolicy.Evaluate(info));
        // Adding a customer name through a with copy is not enough to allow block-report
        // integration without verification.
        Assert.False(BlockReportIntegrationPolicy.IsAllowed(info with { CustomerName = "Jané Doe" }));
    }

    [Fact]
    public async Task ExpiredLicenceIsRefused()
    {
        // The activation page ties the product to licence KEY-1, and licencias.php marks that
        // licence as expiring with an expiry date in the past.
        LicenseInformation info = await Check(new()
        {
            [Equipment] = """{"clave_producto":"PRODUCT-123","licencia_activa":"1","anulado":"0","clave_licencia":"KEY-1","nombre_cliente":"Jane Doe"}""",
            ["licencias.php"] = """{"clave_licencia":"KEY-1","en_uso":"1","caduca":"1","fecha_caduca":"2001-01-31"}"""
        });
        // The server confirmed the licence, but its status is still Expired.
        Assert.Equal(LicenseVerification.Confirmed, info.Verification);
        Assert.Equal(LicenseStatus.Expired, info.Status);
        Assert.Equal(PreviewLicenseDecision.LicenseRequired, PreviewLicensePolicy.Evaluate(info));
        Assert.False(BlockReportIntegrationPolicy.IsAllowed(info));
    }

    [Fact]
    public async Task RevokedLicenceIsRefused()
    {
        LicenseInformation info = await Check(new()
        {
            [Equipment] = """{"clave_producto":"PRODUCT-123","licencia_activa":"1","anulado":"1","causa_anulacion":"baja","clave_licencia":"KEY-1"}""",
            ["licencias.php"] = """{"clave_licencia":"KEY-1","en_uso":"1","caduca":"0"}"""
        });
        Assert.Equal(LicenseStatus.Revoked, info.Status);
        Assert.Equal("baja", info.RevocationReason);
        Assert.Equal(PreviewLicenseDecision.LicenseRequired, PreviewLicensePolicy.Evaluate(info));
    }
}
