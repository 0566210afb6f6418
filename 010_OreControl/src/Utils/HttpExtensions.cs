/*
 * JSON helpers for HttpClient. GetAsync fetches a body and deserializes it, ignoring the case of
 * property names. PostAsync sends the object as camelCase JSON and throws an Exception carrying
 * the response body on any non-success status. Otherwise it deserializes the reply.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.Json;
using System.Threading.Tasks;

namespace OreControl.Utils;

public static class HttpExtensions
{
    private static readonly JsonSerializerOptions JsonOptions = new() { PropertyNameCaseInsensitive = true };

    public static async Task<T?> GetAsync<T>(this HttpClient client, string url)
    {
        var json = await client.GetStringAsync(url);
        return JsonSerializer.Deserialize<T>(json, JsonOptions);
    }

    public static async Task<T?> PostAsync<T, U>(this HttpClient client, string url, U obj)
    {
        var options = new JsonSerializerOptions { PropertyNameCaseInsensitive = true, PropertyNamingPolicy = JsonNamingPolicy.CamelCase };
        var content = new StringContent(JsonSerializer.Serialize(obj, options));
        content.Headers.ContentType = new MediaTypeHeaderValue("application/json");
        var response = await client.PostAsync(url, content);
        var body = await response.Content.ReadAsStringAsync();
        if (!response.IsSuccessStatusCode) throw new Exception(body);
        // For string results the raw body is returned with its surrounding quotes trimmed and no
        // JSON unescaping, so "abc" becomes abc.
        if (typeof(T) == typeof(string)) return (T)(object)body.Trim('"');
        return JsonSerializer.Deserialize<T>(body, options);
    }
}
