// Stand-in for the Minetrack fleet API (it can't be had here): starts MinetrackServer on this machine.
// Usage: mono Minetrack.exe <data.json> [http://127.0.0.1:5080/]
namespace Minetrack;

public static class Program
{
    public static int Main(string[] args)
    {
        if (args.Length < 1)
        {
            Console.Error.WriteLine("usage: Minetrack.exe <data.json> [http://127.0.0.1:5080/]");
            return 2;
        }
        using var server = new MinetrackServer(args[0], args.Length > 1 ? args[1] : "http://127.0.0.1:5080/");
        server.Start();
        Console.WriteLine("Minetrack stand-in listening on " + server.BaseAddress);
        var stop = new ManualResetEvent(false);
        Console.CancelKeyPress += (_, e) => { e.Cancel = true; stop.Set(); };
        stop.WaitOne();
        return 0;
    }
}
