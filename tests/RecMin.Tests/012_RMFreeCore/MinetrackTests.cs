/*
 * Runs MinetrackClient against a local MinetrackServer that serves users, works, catalogues and
 * events from a JSON file. Each server is placed on a free loopback port, found by starting and
 * stopping a TcpListener on port 0. The first test steps through login, catalogue, positions and
 * trips in that order, each call depending on the previous one. The second test points the
 * websocket feed at a separate server that closes each subscription, then watches the client's
 * connection state.
 */
using System.Net;
using System.Net.Sockets;
using Minetrack;
using RMFreeCore.Integrations.Minetrack;

namespace RecMin.Tests;

/// <summary>Runs after the parallel tests: under their load the in-process HTTP stand-in answered too late.</summary>
[CollectionDefinition(nameof(MinetrackTests), DisableParallelization = true)]
public sealed class MinetrackCollection;

/// <summary>
/// Joins the collection defined above so this class runs apart from the parallel tests.
/// </summary>
[Collection(nameof(MinetrackTests))]
public class MinetrackTests
{
    [Fact]
    public async Task ClientLogsInAndReadsCatalogPositionsAndTrips()
    {
        // Event times are one minute in the past, formatted without an offset, so the position is
        // recent when Fleet.Current is asked below.
        string now = DateTime.UtcNow.AddMinutes(-1).ToString("yyyy-MM-ddTHH:mm:ss");
        string data = Path.GetTempFileName();
        // The $$ raw string keeps single braces as JSON, while {{now}} is interpolated.
        File.WriteAllText(data, $$"""
            {"users":[{"email":"ana@mina.test","password":"clave","works":[7]}],
             "works":[{"id":7,"name":"Mina Norte"},{"id":8,"name":"Mina Sur"}],
             "machinery":[{"work_id":7,"id":1,"name":"Camión 1"},{"work_id":8,"id":9,"name":"Otra"}],
             "unload_points":[{"work_id":7,"id":3,"name":"ROM"}],
             "materials":[{"work_id":7,"id":5,"name":"Mineral"}],
             "operators":[],"machinery_status":[],
             "positions":[{"work_id":7,"machinery_id":1,"longitude":-6.1,"latitude":37.2,"datetime":"{{now}}","material_name":"Mineral"}],
             "trips":[{"work_id":7,"machinery_id":1,"date_start":"{{now}}","material":"Mineral","unload_point_name":"ROM","quantity":30}]}
            """);
        // Port 0 lets the system pick a free port, which is read back and then released for the
        // server to bind.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        using var server = new MinetrackServer(data, $"http://127.0.0.1:{port}/");
        server.Start();

        using var refused = new MinetrackClient(new MinetrackCredentials("ana@mina.test", "mal"), serviceUri: server.BaseAddress);
        // A wrong password makes ConnectAsync throw.
        await Assert.ThrowsAnyAsync<Exception>(() => refused.ConnectAsync(CancellationToken.None));

        using var client = new MinetrackClient(new MinetrackCredentials("ana@mina.test", "clave"), serviceUri: server.BaseAddress);
        // The user is linked only to work 7, so just "Mina Norte" is returned although the file
        // also lists work 8.
        var work = Assert.Single(await client.ConnectAsync(CancellationToken.None));
        Assert.Equal((7, "Mina Norte"), (work.Id, work.Name));
        MinetrackCatalog catalog = await client.LoadCatalogAsync(7, CancellationToken.None);
        // Machinery belonging to work 8 is left out, so the catalogue for work 7 holds a single
        // machine.
        Assert.Equal("Camión 1", Assert.Single(catalog.Machines).Value.Name);
        // Materials are keyed by their id, 5 here.
        Assert.Equal("Mineral", catalog.Materials[5]);

        await client.RefreshPositionsAsync(7, CancellationToken.None);
        var position = Assert.Single(client.Fleet.Current(DateTimeOffset.UtcNow));
        // The material name "Mineral" maps to the Ore state.
        Assert.Equal(MinetrackMaterialState.Ore, MinetrackProduction.Material(position.MaterialName));

        await client.RefreshProductionAsync(7, CancellationToken.None);
        var trip = Assert.Single(client.Trips);
        // The trip carries its machine, unload point name and quantity as given in the file.
        Assert.Equal((1, "ROM", 30.0), (trip.MachineId, trip.Unload, trip.Quantity));
    }

    [Fact]
    public async Task FeedWaitsBeforeReconnectingWhenTheServerClosesItsSubscription()
    {
        string data = Path.GetTempFileName();
        File.WriteAllText(data, """
            {"users":[{"email":"ana@mina.test","password":"clave","works":[7]}],
             "works":[{"id":7,"name":"Mina Norte"}],"positions":[]}
            """);
        // Finds a free port the same way as the first test; the helper is called once per server.
        int Port()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }
        using var server = new MinetrackServer(data, $"http://127.0.0.1:{Port()}/");
        server.Start();
        // The feed of another server doesn't know the client's token and closes each subscription.
        int feedPort = Port();
        using var feed = new MinetrackServer(data, $"http://127.0.0.1:{feedPort}/");
        feed.Start();
        // The REST calls go to the first server, while socketUri sends the feed to the second
        // server's /ws/ path.
        using var client = new MinetrackClient(new MinetrackCredentials("ana@mina.test", "clave"),
            serviceUri: server.BaseAddress, socketUri: new Uri($"ws://127.0.0.1:{feedPort}/ws/"));
        await client.ConnectAsync(CancellationToken.None);

        using var stop = new CancellationTokenSource();
        // ListenAsync is not awaited, so it keeps running while the loop below polls.
        Task listening = client.ListenAsync(7, stop.Token);
        var end = DateTime.Now.AddSeconds(20);
        // Polls every 5 ms for up to 20 seconds, stopping early on Error or if listening ends.
        while (client.ConnectionState != MinetrackConnectionState.Error && DateTime.Now < end && !listening.IsCompleted)
            await Task.Delay(5);
        Assert.Equal(MinetrackConnectionState.Error, client.ConnectionState);
        // The reconnect waits a second, so the feed is not asked again at once.
        await Task.Delay(300);
        // After 300 ms the state is still Error, so no reconnect has happened in that time.
        Assert.Equal(MinetrackConnectionState.Error, client.ConnectionState);
        stop.Cancel();
        // Cancelling the token ends the listen task with an OperationCanceledException.
        await Assert.ThrowsAnyAsync<OperationCanceledException>(() => listening);
    }
}
