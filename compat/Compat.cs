// Shared by every C# project: the few .NET APIs that net48 lacks and the Polyfill package does not give,
// written as C# 14 static extension members so that the call sites stay as they are.
namespace System;

static class RecMinCompat
{
    // 011 QuavaRex.Pseudoflow
    extension(Array)
    {
        public static int MaxLength => 0x7FFFFFC7;

        public static void Fill<T>(T[] array, T value)
        {
            for (int i = 0; i < array.Length; i++) array[i] = value;
        }
    }
}

// 004 GarmeRen (double.IsFinite also 001 DalleTo)
static class GarmeRenCompat
{
    extension(double)
    {
        public static bool IsFinite(double d) => !double.IsNaN(d) && !double.IsInfinity(d);
    }
    extension(float)
    {
        public static bool IsFinite(float f) => !float.IsNaN(f) && !float.IsInfinity(f);
    }
    extension(Math)
    {
        public static (double Sin, double Cos) SinCos(double x) => (Math.Sin(x), Math.Cos(x));
    }
    extension(Array)
    {
        public static void Clear(Array array) => Array.Clear(array, 0, array.Length);
    }
    extension(System.Numerics.BitOperations)
    {
        public static int PopCount(uint value)
        {
            int count = 0;
            for (; value != 0; value &= value - 1) count++;
            return count;
        }
    }
}

// 012 RMFreeCore (double/float.IsFinite: see 004 above)
static class RMFreeCoreCompat
{
    extension(Environment)
    {
        public static long TickCount64 => Diagnostics.Stopwatch.GetTimestamp() / (Diagnostics.Stopwatch.Frequency / 1000);
    }
    extension(IO.Path)
    {
        public static bool IsPathFullyQualified(string path) =>
            path.Length >= 3 && path[1] == ':' && (path[2] == '\\' || path[2] == '/') ||
            path.StartsWith(@"\\", StringComparison.Ordinal) || path.StartsWith("/", StringComparison.Ordinal);

        public static string GetFullPath(string path, string basePath) =>
            IO.Path.GetFullPath(IO.Path.IsPathRooted(path) ? path : IO.Path.Combine(basePath, path));
    }
    extension(string)
    {
        public static string Create(IFormatProvider? provider, FormattableString text) => text.ToString(provider);
    }
    extension(string text)
    {
        public string Replace(string oldValue, string? newValue, StringComparison comparison)
        {
            Text.StringBuilder result = new();
            int start = 0, found;
            while ((found = text.IndexOf(oldValue, start, comparison)) >= 0)
            {
                result.Append(text, start, found - start).Append(newValue);
                start = found + oldValue.Length;
            }
            return result.Append(text, start, text.Length - start).ToString();
        }
    }
    extension(Threading.ThreadPool)
    {
        public static int ThreadCount => Diagnostics.Process.GetCurrentProcess().Threads.Count;
        public static long PendingWorkItemCount => -1; // unknown on net48
        public static long CompletedWorkItemCount => -1; // unknown on net48
    }
}

/// <summary>012: net48 providers return no DateOnly values; the type lets `typeof(DateOnly)` tests compile.</summary>
readonly struct DateOnly;
