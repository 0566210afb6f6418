// Stand-in for the Minetrack fleet API (it can't be had here): a small HTTP server on this machine. It
// checks the login against the users of a JSON data file, hands out bearer tokens, and serves the
// records of that file for the endpoints that 012's MinetrackClient and 010's ApiService call, each
// list filtered by work, by the query string and by the filters of a POSTed body. A WebSocket request
// (any path, e.g. /ws/) is the position feed: it takes the token and the subscription the client sends
// and answers with the positions of the subscribed work. HTTP and WebSocket are done by hand on a
// TcpListener: Mono's HttpListener has no WebSocket and breaks once a code-page provider is registered.
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace Minetrack;

public sealed class MinetrackServer : IDisposable
{
    /// <summary>Path after api/v1/work/{id}/ and the list of the data file that answers it.</summary>
    private static readonly Dictionary<string, string> Lists = new(StringComparer.OrdinalIgnoreCase)
    {
        ["machinery"] = "machinery", ["machineries"] = "machinery", ["logistics/unload_points"] = "unload_points",
        ["materials"] = "materials", ["operators"] = "operators", ["machinery_status"] = "machinery_status",
        ["search/open_shift_positions"] = "positions", ["query/trips"] = "trips", ["query/shift_info"] = "shift_info",
        ["query/load_point_areas"] = "load_point_areas", ["query/zone_areas"] = "zone_areas",
        ["query/zone_characterization"] = "zone_characterization",
        ["query/zone_characterization_config"] = "zone_characterization_config",
    };
    private readonly JsonObject data;
    private readonly TcpListener listener;
    private readonly Dictionary<string, JsonObject> tokens = new();
    private readonly object gate = new();
    public Uri BaseAddress { get; }

    /// <param name="dataPath">JSON object of lists: users (email, password, works), works (id, name) and
    /// the lists above, whose records carry a work_id.</param>
    /// <param name="address">Listening address, e.g. http://127.0.0.1:5080/.</param>
    public MinetrackServer(string dataPath, string address)
    {
        data = JsonNode.Parse(File.ReadAllText(dataPath))!.AsObject();
        BaseAddress = new Uri(address.EndsWith("/") ? address : address + "/");
        listener = new TcpListener(IPAddress.Parse(BaseAddress.Host), BaseAddress.Port);
    }

    public void Start()
    {
        listener.Start();
        Task.Run(async () =>
        {
            while (true)
            {
                TcpClient client;
                try { client = await listener.AcceptTcpClientAsync(); }
                catch (Exception) { return; }
                _ = Task.Run(() => Serve(client));
            }
        });
    }

    /// <summary>One request a connection, answered with Connection: close.</summary>
    private void Serve(TcpClient client)
    {
        using (client)
        using (var stream = client.GetStream())
        {
            try
            {
                var head = new StringBuilder();
                while (!head.ToString().EndsWith("\r\n\r\n")) head.Append((char)ReadExactly(stream, 1)[0]);
                var lines = head.ToString().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                var start = lines[0].Split(' ');
                var headers = lines.Skip(1).Select(line => line.Split(new[] { ':' }, 2)).Where(pair => pair.Length == 2)
                    .GroupBy(pair => pair[0].Trim(), StringComparer.OrdinalIgnoreCase)
                    .ToDictionary(g => g.Key, g => g.First()[1].Trim(), StringComparer.OrdinalIgnoreCase);
                string Header(string name) => headers.TryGetValue(name, out var value) ? value : "";
                if (Header("Upgrade").Equals("websocket", StringComparison.OrdinalIgnoreCase))
                {
                    Feed(stream, Header("Sec-WebSocket-Key"));
                    return;
                }
                if (Header("Expect").Equals("100-continue", StringComparison.OrdinalIgnoreCase)) Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
                string text = Encoding.UTF8.GetString(ReadExactly(stream, int.TryParse(Header("Content-Length"), out int length) ? length : 0));
                string target = start[1];
                int mark = target.IndexOf('?');
                string path = Uri.UnescapeDataString(mark < 0 ? target : target.Substring(0, mark)).Trim('/');
                var query = (mark < 0 ? "" : target.Substring(mark + 1)).Split('&').Where(pair => pair != "")
                    .Select(pair => pair.Split(new[] { '=' }, 2))
                    .Select(pair => (Name: Unescape(pair[0]), Values: new[] { pair.Length > 1 ? Unescape(pair[1]) : "" })).ToList();
                int status;
                JsonNode? body;
                try { lock (gate) (status, body) = Route(start[0] == "POST", path, query, Header("Authorization"), text); }
                catch (Exception ex) when (ex is JsonException or FormatException or InvalidOperationException)
                { (status, body) = (400, Error(ex.Message)); }
                Console.WriteLine($"{start[0]} {target} -> {status}");
                var bytes = Encoding.UTF8.GetBytes(body?.ToJsonString() ?? "null");
                Write(stream, $"HTTP/1.1 {status} {(HttpStatusCode)status}\r\nContent-Type: application/json; charset=utf-8\r\n"
                    + $"Content-Length: {bytes.Length}\r\nConnection: close\r\n\r\n");
                stream.Write(bytes, 0, bytes.Length);
            }
            catch (IOException) { }
        }
    }

    private static string Unescape(string text) => Uri.UnescapeDataString(text.Replace('+', ' '));
    private static void Write(Stream stream, string text) { var bytes = Encoding.ASCII.GetBytes(text); stream.Write(bytes, 0, bytes.Length); }

    private (int, JsonNode?) Route(bool post, string path, List<(string Name, string[] Values)> filters, string authorization, string text)
    {
        if (path == "api/auth/token" && post)
        {
            var login = JsonNode.Parse(text) as JsonObject;
            string email = Str(login?["email"]), password = Str(login?["password"]);
            var user = Rows("users").FirstOrDefault(u => password != ""
                && string.Equals(Str(u["email"]), email, StringComparison.OrdinalIgnoreCase) && Str(u["password"]) == password);
            if (user is null) return (401, Error("invalid email or password"));
            string token = Guid.NewGuid().ToString("N");
            tokens[token] = user;
            return (200, new JsonObject { ["token"] = token });
        }
        if (!authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)
            || !tokens.TryGetValue(authorization.Substring(7).Trim(), out var owner))
            return (401, Error("missing or unknown token"));
        if (path == "api/auth/works")
            return (200, ToArray(Rows("works").Where(w => Allowed(owner, Int(w["id"])))));

        var parts = path.Split('/');
        if (parts.Length < 5 || parts[0] != "api" || parts[1] != "v1" || parts[2] != "work" || !int.TryParse(parts[3], out int work))
            return (404, Error("unknown endpoint"));
        if (!Allowed(owner, work) || !Rows("works").Any(w => Int(w["id"]) == work))
            return (403, Error("work not available to this user"));
        string endpoint = string.Join("/", parts.Skip(4));
        if (endpoint == "characterizations/import" && post) return (200, Import(work, text));
        if (!Lists.TryGetValue(endpoint, out var list)) return (404, Error("unknown endpoint"));

        // Body filters come as {filters:[{name|field, value|values}]}.
        if (post && !string.IsNullOrWhiteSpace(text) && JsonNode.Parse(text)?["filters"] is JsonArray bodyFilters)
            filters.AddRange(bodyFilters.OfType<JsonObject>().Select(f => (
                Name: Str(f["name"] ?? f["field"]),
                Values: ((f["value"] ?? f["values"]) as JsonArray)?.Select(Str).ToArray() ?? new[] { Str(f["value"] ?? f["values"]) })));
        string timeField = list == "positions" ? "datetime" : "date_start";
        var rows = Rows(list).Where(r => r["work_id"] is null || Int(r["work_id"]) == work);
        foreach (var (name, values) in filters) rows = Filter(rows, name, values, timeField);
        return (200, ToArray(rows));
    }

    private void Feed(Stream stream, string key)
    {
        using var sha1 = SHA1.Create();
        string accept = Convert.ToBase64String(sha1.ComputeHash(Encoding.ASCII.GetBytes(key + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
        Write(stream, "HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + "\r\n\r\n");
        string? token = ReadFrame(stream), subscription = ReadFrame(stream);
        string? positions = null;
        lock (gate)
        {
            int work = subscription is null ? 0 : Int(JsonNode.Parse(subscription)?["WorkId"]);
            if (token is not null && tokens.TryGetValue(token, out var owner) && Allowed(owner, work))
                positions = ToArray(Rows("positions").Where(r => r["work_id"] is null || Int(r["work_id"]) == work)).ToJsonString();
        }
        Console.WriteLine($"WS -> {(positions is null ? "refused" : "subscribed")}");
        if (positions is null) { WriteFrame(stream, 8, ""); return; }
        WriteFrame(stream, 1, positions);
        while (ReadFrame(stream) is not null) { }
    }

    /// <summary>Text of the next client frame (masked, whole); null at a close frame, which is answered.</summary>
    private static string? ReadFrame(Stream stream)
    {
        var head = ReadExactly(stream, 2);
        long length = head[1] & 0x7F;
        if (length == 126) length = ReadExactly(stream, 2).Aggregate(0L, (n, b) => n << 8 | b);
        else if (length == 127) length = ReadExactly(stream, 8).Aggregate(0L, (n, b) => n << 8 | b);
        var mask = (head[1] & 0x80) != 0 ? ReadExactly(stream, 4) : new byte[4];
        var payload = ReadExactly(stream, (int)length);
        for (int i = 0; i < payload.Length; i++) payload[i] ^= mask[i % 4];
        if ((head[0] & 0x0F) == 8) { WriteFrame(stream, 8, ""); return null; }
        return Encoding.UTF8.GetString(payload);
    }

    private static void WriteFrame(Stream stream, int opcode, string text)
    {
        var payload = Encoding.UTF8.GetBytes(text);
        var frame = new List<byte> { (byte)(0x80 | opcode) };
        if (payload.Length < 126) frame.Add((byte)payload.Length);
        else if (payload.Length <= ushort.MaxValue) frame.AddRange(new byte[] { 126, (byte)(payload.Length >> 8), (byte)payload.Length });
        else { frame.Add(127); frame.AddRange(Enumerable.Range(0, 8).Select(i => (byte)((long)payload.Length >> (56 - 8 * i)))); }
        frame.AddRange(payload);
        stream.Write(frame.ToArray(), 0, frame.Count);
    }

    private static byte[] ReadExactly(Stream stream, int count)
    {
        var buffer = new byte[count];
        for (int read = 0, n; read < count; read += n)
            if ((n = stream.Read(buffer, read, count - read)) == 0) throw new IOException("connection closed");
        return buffer;
    }

    /// <summary>from_date/to_date bound the record's time (no offset = UTC), seconds keeps the records of
    /// the last seconds, any other name keeps records whose field of that name equals one of the values
    /// (a record without the field is kept).</summary>
    private static IEnumerable<JsonObject> Filter(IEnumerable<JsonObject> rows, string name, string[] values, string timeField)
    {
        string value = values.FirstOrDefault() ?? "";
        switch (name.ToLowerInvariant())
        {
            case "from_date":
                var from = Time(value) ?? throw new FormatException("from_date: " + value);
                return rows.Where(r => Time(Str(r[timeField])) >= from);
            case "to_date":
                var to = Time(value) ?? throw new FormatException("to_date: " + value);
                return rows.Where(r => Time(Str(r[timeField])) <= to);
            case "seconds":
                var since = DateTimeOffset.UtcNow.AddSeconds(-double.Parse(value, CultureInfo.InvariantCulture));
                return rows.Where(r => Time(Str(r[timeField])) >= since);
            default:
                return rows.Where(r => !r.ContainsKey(name) || values.Any(v => string.Equals(Str(r[name]), v, StringComparison.OrdinalIgnoreCase)));
        }
    }

    /// <summary>Reads a CSV whose first column names a zone of the work and the others its field values;
    /// each known zone gets a characterization named "import".</summary>
    private JsonNode Import(int work, string csv)
    {
        var lines = Csv(csv);
        if (lines.Count == 0) throw new FormatException("empty CSV");
        if (data["zone_characterization"] is not JsonArray target) data["zone_characterization"] = target = new JsonArray();
        var rejected = new JsonArray();
        int imported = 0;
        foreach (var line in lines.Skip(1))
        {
            var zone = Rows("zone_areas").FirstOrDefault(z => (z["work_id"] is null || Int(z["work_id"]) == work)
                && string.Equals(Str(z["name"]), line[0].Trim(), StringComparison.OrdinalIgnoreCase));
            if (zone is null) { rejected.Add(line[0]); continue; }
            var fields = new JsonArray();
            for (int i = 1; i < Math.Min(lines[0].Count, line.Count); i++)
                fields.Add(double.TryParse(line[i], NumberStyles.Float, CultureInfo.InvariantCulture, out double number)
                    ? new JsonObject { ["field_name"] = lines[0][i], ["numeric_value"] = number }
                    : new JsonObject { ["field_name"] = lines[0][i], ["text_value"] = line[i] });
            target.Add(new JsonObject
            {
                ["work_id"] = work, ["zone_id"] = Int(zone["id"]), ["zone_name"] = Str(zone["name"]),
                ["characterization_name"] = "import", ["characterization"] = fields,
            });
            imported++;
        }
        return new JsonObject { ["imported"] = imported, ["rejected"] = rejected };
    }

    /// <summary>Comma-separated lines; a quoted field may hold commas, line breaks and doubled quotes.</summary>
    private static List<List<string>> Csv(string text)
    {
        var lines = new List<List<string>>();
        var line = new List<string>();
        var field = new StringBuilder();
        bool quoted = false;
        for (int i = 0; i < text.Length; i++)
        {
            char c = text[i];
            if (quoted)
            {
                if (c != '"') field.Append(c);
                else if (i + 1 < text.Length && text[i + 1] == '"') { field.Append('"'); i++; }
                else quoted = false;
            }
            else if (c == '"') quoted = true;
            else if (c == ',') { line.Add(field.ToString()); field.Clear(); }
            else if (c == '\n' || c == '\r')
            {
                if (c == '\r' && i + 1 < text.Length && text[i + 1] == '\n') i++;
                line.Add(field.ToString()); field.Clear();
                if (line.Any(f => f != "")) lines.Add(line);
                line = new List<string>();
            }
            else field.Append(c);
        }
        line.Add(field.ToString());
        if (line.Any(f => f != "")) lines.Add(line);
        return lines;
    }

    private IEnumerable<JsonObject> Rows(string list) => (data[list] as JsonArray)?.OfType<JsonObject>() ?? Enumerable.Empty<JsonObject>();
    private static bool Allowed(JsonObject user, int work) => user["works"] is not JsonArray works || works.Any(w => Int(w) == work);
    private static JsonArray ToArray(IEnumerable<JsonObject> rows) => new(rows.Select(r => r.DeepClone()).ToArray());
    private static JsonObject Error(string message) => new() { ["error"] = message };
    private static string Str(JsonNode? node) =>
        node is null ? "" : node is JsonValue v && v.TryGetValue(out string? s) ? s : node.ToJsonString();
    private static int Int(JsonNode? node) => int.TryParse(Str(node), out int value) ? value : 0;
    private static DateTimeOffset? Time(string text) => DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture,
        DateTimeStyles.AssumeUniversal, out var time) ? time : null;

    public void Dispose() => listener.Stop();
}
