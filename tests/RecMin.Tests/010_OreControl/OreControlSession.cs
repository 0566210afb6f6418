using System.Diagnostics;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Windows.Forms;
using OreControl.Models;
using OreControl.Services;

namespace RecMin.Tests;

/// <summary>
/// What the host program (015) sets up for 010: the API address pointed at the Minetrack stand-in
/// (started as its README says, in a process of its own) serving minetrack-dashboard.json, an identity store, and a user folder of its own. Message boxes
/// that the forms raise are closed and their captions kept. The forms' awaits resume on the test's
/// thread: Mono's WinForms context posts to one control, made by the first thread that made a form.
/// </summary>
[CollectionDefinition("OreControl", DisableParallelization = true)]
public class OreControlCollection : ICollectionFixture<MinetrackStandIn> { }

/// <summary>
/// The Minetrack stand-in, started as its README says, in a process of its own (an encoding provider
/// that another test registers breaks Mono's HttpListener in this one), for as long as the collection runs.
/// </summary>
public sealed class MinetrackStandIn : IDisposable
{
    private readonly Process process;

    public MinetrackStandIn()
    {
        Environment.SetEnvironmentVariable("RECMINX_TEST_DATA_ROOT",
            Path.Combine(Path.GetTempPath(), "recmin-orecontrol-" + Guid.NewGuid().ToString("N")));
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        string exe = Path.Combine(AppContext.BaseDirectory, "Minetrack.exe");
        string arguments = $"\"{Path.Combine(AppContext.BaseDirectory, "010_OreControl", "minetrack-dashboard.json")}\" http://127.0.0.1:{port}/";
        bool mono = Type.GetType("Mono.Runtime") is not null;
        process = Process.Start(new ProcessStartInfo(mono ? "mono" : exe, mono ? $"\"{exe}\" {arguments}" : arguments) { UseShellExecute = false })!;
        for (var end = DateTime.Now.AddSeconds(30); ; Thread.Sleep(50))
        {
            try { using var client = new TcpClient("127.0.0.1", port); break; }
            catch (SocketException) when (DateTime.Now < end) { }
        }
        ApiConstants.ServiceUrl = $"http://127.0.0.1:{port}";
    }

    public void Dispose()
    {
        process.Kill();
        process.Dispose();
    }
}

internal static class OreControlSession
{

    public static AppUser? Saved;
    public static readonly List<string> Boxes = new();
    private static System.Windows.Forms.Timer? closer;

    public static void Start()
    {
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
        var marshal = new Control();
        marshal.CreateControl();
        typeof(WindowsFormsSynchronizationContext).GetField("invoke_control", BindingFlags.Static | BindingFlags.NonPublic)?.SetValue(null, marshal);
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
