/*
 * Wraps a MinetrackClient session into typed queries for one work. ConnectAsync logs in, picks the
 * work and creates the private ReportClient. After that, each Get method builds a work-scoped
 * path, sends it through ReportClient and deserializes the JSON into model lists. One
 * CancellationTokenSource is shared by the connection and every query, so Dispose cancels whatever
 * is still running before disposing the transport. Some methods post-process results: sorting by
 * name, turning null into an empty list, filtering trips by time, or trimming timezone offsets
 * from date strings.
 */
using System.Text.Json;
using RMFreeCore.Integrations.Minetrack;
using OreControl.Models;

namespace OreControl.Services
{
    public class ApiService : IDisposable
    {
        /// <summary>
        /// Its token is handed to the connection and to ReportClient, so cancelling it in Dispose
        /// stops every pending query of this service.
        /// </summary>
        private readonly CancellationTokenSource lifetime = new();
        private MinetrackClient transport;
        /// <summary>
        /// Null until ConnectAsync succeeds, so each Get method needs a completed ConnectAsync
        /// first.
        /// </summary>
        private ReportClient client;
        /// <summary>
        /// Above zero, ConnectAsync picks the work with this id; zero or less means the first work
        /// the server returns.
        /// </summary>
        public int SelectedWorkId { get; set; }

        public void Dispose()
        {
            lifetime.Cancel();
            // Cancellation comes first; the transport exists only if ConnectAsync created one.
            transport?.Dispose();
        }

        public async Task<AppConnection> ConnectAsync(AppUser user)
        {
            // Each call builds a new transport from the given email and password against
            // ServiceUrl.
            transport = new MinetrackClient(new MinetrackCredentials(user.Email, user.Password), serviceUri: new Uri(ApiConstants.ServiceUrl));
            var works = await transport.ConnectAsync(lifetime.Token);
            // La sesión puede renovarse sola; usa siempre los datos locales vigentes.
            transport.CredentialProvider = () => ApiIdentity.Current is { } saved ? new MinetrackCredentials(saved.Email, saved.Password) : new MinetrackCredentials(user.Email, user.Password);
            // Example: with works 3 and 8, SelectedWorkId 8 gives work 8; SelectedWorkId 5 gives
            // null, as does an empty list.
            var work = SelectedWorkId > 0 ? works.FirstOrDefault(w => w.Id == SelectedWorkId) : works.FirstOrDefault();
            if (work is null)
                throw new InvalidOperationException(OreControlUi.T("WorkUnavailable"));
            client = new ReportClient(transport, lifetime.Token);
            // Token is left empty and UserProfile carries the email; callers pass WorkId back into
            // the Get methods.
            return new AppConnection
            {
                WorkId = work.Id,
                UserProfile = user.Email,
                Token = ""
            };
        }

        public async Task<IReadOnlyList<Machinery>> GetMachineriesAsync(string token, int workId)
        {
            var endpoint = $"/api/v1/work/{workId}/machineries";
            // A null JSON result becomes an empty list instead of null.
            return await client.GetAsync<List<Machinery>>(endpoint) ?? new List<Machinery>();
        }

        public async Task<List<load_areas>> GetLoadAreasAsync(string token, int workId)
        {
            var endpoint = $"/api/v1/work/{workId}/query/load_point_areas";
            // Sorted by Name with the default string comparer.
            return (await client.GetAsync<List<load_areas>>(endpoint)).OrderBy(x => x.Name).ToList();
        }

        public async Task<List<Zones>> GetZonesAsync(string token, int workId)
        {
            var endpoint = $"/api/v1/work/{workId}/query/zone_areas";
            return (await client.GetAsync<List<Zones>>(endpoint)).OrderBy(x => x.name).ToList();
        }

        public async Task<List<ShiftTrip>> GetTripsLast24hAsync(string token, int workId)
        {
            var endpoint = $"/api/v1/work/{workId}/query/trips";
            // The endpoint has no time parameters, so every trip is fetched and the 24-hour window
            // is applied here.
            var trips = await client.GetAsync<List<ShiftTrip>>(endpoint);
            // The cutoff is 24 hours before the current UTC time.
            var cutoff = DateTime.UtcNow.AddHours(-24);
            var filteredData = new List<ShiftTrip>();

            foreach (var obj in trips)
            {
                if (string.IsNullOrWhiteSpace(obj.date_start))
                    continue;

                var str = obj.date_start;

                // Drops a trailing six-character offset such as +02:00 or -03:00, so the remaining
                // clock time is parsed as written, without converting it.
                if (str.Length > 6 && (str[str.Length - 6] == '+' || str[str.Length - 6] == '-'))
                    str = str.Substring(0, str.Length - 6);

                // Trips with a blank or unparsable date_start are left out rather than failing the
                // whole list.
                if (!DateTime.TryParse(str, out var objDate))
                    continue;

                // Example: with the cutoff at 10:00, a trip starting at 09:59 is dropped and one
                // starting at 10:00 is kept.
                if (objDate >= cutoff)
                    filteredData.Add(obj);
            }

            return filteredData;
        }

        public async Task<List<ShiftTrip>> GetShiftTripsAsync(string token, int workId, int shiftId)
        {
            // Only the trips of one shift, filtered by the server through the shift_id query
            // parameter.
            var endpoint = $"/api/v1/work/{workId}/query/trips?shift_id={shiftId}";
            return await client.GetAsync<List<ShiftTrip>>(endpoint);
        }

        public async Task<List<Shift_info>> GetShiftInfoFilteredAsync(string token, int workId, DateTime fechaIni, DateTime fechaFin)
        {
            var filters = new SearchFilters();
            // The range covers whole days, from midnight of fechaIni through 23:59:59 of fechaFin;
            // passing the same day twice asks for that one full day.
            filters.AddFilter("from_date", fechaIni.ToString("yyyy-MM-dd") + " 00:00:00");
            filters.AddFilter("to_date", fechaFin.ToString("yyyy-MM-dd") + " 23:59:59");
            var endpoint = $"/api/v1/work/{workId}/query/shift_info";
            // ReportClient serializes the filters with camelCase names, so the posted body carries
            // filters, name and value keys.
            var shifts = await client.PostAsync<List<Shift_info>, SearchFilters>(endpoint, filters);
            foreach (var item in shifts)
            {
                // Same offset trimming as in GetTripsLast24hAsync, applied in place to date_end
                // and then date_start; values of six characters or fewer stay as they are.
                if (!string.IsNullOrEmpty(item.date_end) && item.date_end.Length > 6 &&
                    (item.date_end[item.date_end.Length - 6] == '+' || item.date_end[item.date_end.Length - 6] == '-'))
                {
                    item.date_end = item.date_end.Substring(0, item.date_end.Length - 6);
                }

                if (!string.IsNullOrEmpty(item.date_start) && item.date_start.Length > 6 &&
                    (item.date_start[item.date_start.Length - 6] == '+' || item.date_start[item.date_start.Length - 6] == '-'))
                {
                    item.date_start = item.date_start.Substring(0, item.date_start.Length - 6);
                }
            }
            return shifts;
        }

        public async Task<List<ShiftTrip>> GetTripsAsync(string token, int workId, DateTime from, DateTime to)
        {
            // Both bounds are formatted to the second with no offset and placed straight into the
            // query string.
            var fromStr = from.ToString("yyyy-MM-ddTHH:mm:ss");
            var toStr = to.ToString("yyyy-MM-ddTHH:mm:ss");

            var endpoint = $"/api/v1/work/{workId}/query/trips?from_date={fromStr}&to_date={toStr}";
            return await client.GetAsync<List<ShiftTrip>>(endpoint);
        }

        public async Task<List<ZoneCharacterization>> GetZoneCharacterizationAsync(string token, int workId)
        {
            var endpoint = $"/api/v1/work/{workId}/query/zone_characterization";
            // A null JSON result becomes an empty list.
            return await client.GetAsync<List<ZoneCharacterization>>(endpoint) ?? new List<ZoneCharacterization>();
        }

        public async Task<List<ZoneCharacterizationConfig>> GetZoneCharacterizationConfigAsync(string token, int workId)
        {
            var endpoint = $"/api/v1/work/{workId}/query/zone_characterization_config";
            // A null JSON result becomes an empty list.
            return await client.GetAsync<List<ZoneCharacterizationConfig>>(endpoint) ?? new List<ZoneCharacterizationConfig>();
        }

        /// <summary>
        /// Bridges the path-based calls above to transport.QueryAsync, reusing the cancellation
        /// token captured at connect time.
        /// </summary>
        private sealed class ReportClient
        {
            /// <summary>
            /// Shared by reads and writes: names match case-insensitively when reading and are
            /// written in camelCase, so Id and id both bind.
            /// </summary>
            private static readonly JsonSerializerOptions options = new()
            {
                PropertyNameCaseInsensitive = true,
                PropertyNamingPolicy = JsonNamingPolicy.CamelCase
            };
            private readonly MinetrackClient transport;
            private readonly CancellationToken cancellation;

            public ReportClient(MinetrackClient transport, CancellationToken cancellation)
            {
                this.transport = transport;
                this.cancellation = cancellation;
            }

            public async Task<T> GetAsync<T>(string url)
            {
                // The leading slash is trimmed so the path goes to the transport in relative form;
                // a null body marks a plain query.
                using var json = await transport.QueryAsync(url.TrimStart('/'), null, cancellation);
                // The result objects are built from the document before the using declaration
                // disposes it at the end of the method.
                return JsonSerializer.Deserialize<T>(json.RootElement, options);
            }

            public async Task<T> PostAsync<T, U>(string url, U filters)
            {
                // The filters object is converted to a JsonElement and passed as the query body.
                using var json = await transport.QueryAsync(url.TrimStart('/'), JsonSerializer.SerializeToElement(filters, options), cancellation);
                return JsonSerializer.Deserialize<T>(json.RootElement, options);
            }
        }
    }
}
