/*
 * Takes one reading of this process's working set, private bytes and managed heap, plus the
 * machine's available and total physical memory. Windows fills the machine figures through
 * GlobalMemoryStatusEx; elsewhere they come from /proc/meminfo, and they stay null when neither
 * source gives them.
 */
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace RMFreeCore.Diagnostics;

public enum MemoryRecordPhase { Reference, After, Cancelled, Settled, BeforeNextOperation, Manual }

/// <summary>One reading of this process's memory and of the machine's physical memory.</summary>
public readonly record struct ProcessMemorySample(
    DateTimeOffset Time,
    long WorkingSet,
    long PrivateBytes,
    long ManagedBytes,
    long? SystemAvailablePhysicalBytes,
    long? SystemTotalPhysicalBytes)
{
    public static ProcessMemorySample Read()
    {
        using Process process = Process.GetCurrentProcess();
        (long? available, long? total) = SystemMemory();
        // GetTotalMemory(false) forces no collection, so the managed figure can include garbage
        // that has not been collected yet.
        return new(DateTimeOffset.Now, process.WorkingSet64, process.PrivateMemorySize64,
            GC.GetTotalMemory(false), available, total);
    }

    private static (long?, long?) SystemMemory()
    {
        if (Environment.OSVersion.Platform == PlatformID.Win32NT)
        {
            // The native call requires Length to be set to the structure's size first. A false
            // return leaves both figures null.
            MemoryStatus status = new() { Length = (uint)Marshal.SizeOf<MemoryStatus>() };
            return GlobalMemoryStatusEx(ref status) ? ((long)status.AvailablePhysical, (long)status.TotalPhysical) : (null, null);
        }
        if (!File.Exists("/proc/meminfo")) return (null, null);
        // Linux: "MemTotal:  16318156 kB" and "MemAvailable: ..." lines.
        Dictionary<string, long> values = new();
        foreach (string line in File.ReadLines("/proc/meminfo"))
        {
            // "MemTotal:  16318156 kB" splits into "MemTotal", "16318156" and "kB", which stores
            // 16318156 * 1024 = 16709791744 bytes.
            string[] parts = line.Split([':', ' '], StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length >= 2 && long.TryParse(parts[1], out long kb)) values[parts[0]] = kb * 1024;
        }
        return (values.TryGetValue("MemAvailable", out long a) ? a : null, values.TryGetValue("MemTotal", out long t) ? t : null);
    }

    /// <summary>
    /// Sequential layout keeps the fields in the native structure's order, with Length first.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    private struct MemoryStatus
    {
        public uint Length, MemoryLoad;
        public ulong TotalPhysical, AvailablePhysical, TotalPageFile, AvailablePageFile, TotalVirtual, AvailableVirtual, AvailableExtendedVirtual;
    }

    [DllImport("kernel32.dll", SetLastError = true)]
    private static extern bool GlobalMemoryStatusEx(ref MemoryStatus buffer);
}
