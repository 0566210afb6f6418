/*
 * Creates a fresh HttpClient rooted at ApiConstants.ServiceUrl and adds a Bearer authorization
 * header only for a non-blank token. The caller owns the returned client and must dispose it.
 */
using System.Net.Http.Headers;

namespace OreControl.Services
{
    public static class ApiClient
    {
        public static HttpClient GetClient(string token = null)
        {
            var client = new HttpClient { BaseAddress = new Uri(ApiConstants.ServiceUrl) };
            if (!string.IsNullOrWhiteSpace(token))
            {
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token);
            }
            return client;
        }
    }
}
