using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Windows.Forms;
using Minetrack;
using OreControl.Models;
using OreControl.Services;

namespace RecMin.Tests;

/// <summary>
/// What the host program (015) sets up for 010: the API address pointed at the Minetrack stand-in
/// serving minetrack-dashboard.json, an identity store, and a user folder of its own. Message boxes
/// that the forms raise are closed and their captions kept.
/// </summary>
internal static class OreControlSession
{
    private static MinetrackServer? server;
    public static AppUser? Saved;
    public static readonly List<string> Boxes = new();
    private static System.Windows.Forms.Timer? closer;

    public static void Start()
    {
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
        if (server is null)
        {
            Environment.SetEnvironmentVariable("RECMINX_TEST_DATA_ROOT",
                Path.Combine(Path.GetTempPath(), "recmin-orecontrol-" + Guid.NewGuid().ToString("N")));
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            server = new MinetrackServer(Path.Combine(AppContext.BaseDirectory, "010_OreControl", "minetrack-dashboard.json"),
                $"http://127.0.0.1:{port}/");
            server.Start();
            ApiConstants.ServiceUrl = $"http://127.0.0.1:{port}";
        }
        ApiIdentity.Read = () => Saved;
        ApiIdentity.Save = user => Saved = user;
        Saved = null;
        Boxes.Clear();
        closer?.Dispose();
        closer = new System.Windows.Forms.Timer { Interval = 100 };
        closer.Tick += (_, _) =>
        {
            foreach (var box in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.GetType().FullName!.Contains("MessageBox")).ToArray())
            {
                Boxes.Add(box.Text);
                box.Close();
            }
        };
        closer.Start();
    }

    /// <summary>Runs the message loop until the condition holds.</summary>
    public static void Pump(Func<bool> until, int seconds = 30)
    {
        var end = DateTime.Now.AddSeconds(seconds);
        while (!until())
        {
            if (DateTime.Now > end) throw new TimeoutException();
            Application.DoEvents();
            Thread.Sleep(10);
        }
    }

    public static T Field<T>(object owner, string name) =>
        (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(owner)!;
}
