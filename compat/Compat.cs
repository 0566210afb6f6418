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
#if WINFORMS
    // 002 QuavaRex.Labels (projects that define WINFORMS): the cue text is kept with the box; net48 draws none.
    static readonly Runtime.CompilerServices.ConditionalWeakTable<Windows.Forms.TextBox, string> placeholders = new();
    extension(Windows.Forms.TextBox box)
    {
        public string PlaceholderText
        {
            get => placeholders.TryGetValue(box, out var text) ? text : "";
            set { placeholders.Remove(box); placeholders.Add(box, value); }
        }
    }
#endif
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

// 007 GalvaRo
static class GalvaRoCompat
{
    extension(Math)
    {
        /// <summary>The next double towards +infinity.</summary>
        public static double BitIncrement(double x)
        {
            if (double.IsNaN(x) || double.IsPositiveInfinity(x)) return x;
            if (x == 0) return double.Epsilon;
            long bits = BitConverter.DoubleToInt64Bits(x);
            return BitConverter.Int64BitsToDouble(x > 0 ? bits + 1 : bits - 1);
        }
    }
    extension(System.Runtime.ExceptionServices.ExceptionDispatchInfo)
    {
        public static void Throw(Exception source) => System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(source).Throw();
    }
    extension(System.IO.TextReader reader)
    {
        public int Read(char[] buffer) => reader.Read(buffer, 0, buffer.Length);
    }
}

// 007 GalvaRo: a min-priority queue (binary heap); ties leave in no set order.
class PriorityQueue<TElement, TPriority>
{
    private readonly List<(TElement Element, TPriority Priority)> _heap = [];
    private readonly IComparer<TPriority> _comparer = Comparer<TPriority>.Default;
    public int Count => _heap.Count;
    public void Enqueue(TElement element, TPriority priority)
    {
        _heap.Add((element, priority));
        for (int i = _heap.Count - 1; i > 0;)
        {
            int parent = (i - 1) / 2;
            if (_comparer.Compare(_heap[i].Priority, _heap[parent].Priority) >= 0) break;
            (_heap[i], _heap[parent]) = (_heap[parent], _heap[i]);
            i = parent;
        }
    }
    public TElement Dequeue() => TryDequeue(out var element, out _) ? element : throw new InvalidOperationException("EmptyQueue");
    public bool TryDequeue(out TElement element, out TPriority priority)
    {
        if (_heap.Count == 0) { element = default!; priority = default!; return false; }
        (element, priority) = _heap[0];
        _heap[0] = _heap[_heap.Count - 1];
        _heap.RemoveAt(_heap.Count - 1);
        for (int i = 0; ;)
        {
            int left = 2 * i + 1, right = left + 1, least = i;
            if (left < _heap.Count && _comparer.Compare(_heap[left].Priority, _heap[least].Priority) < 0) least = left;
            if (right < _heap.Count && _comparer.Compare(_heap[right].Priority, _heap[least].Priority) < 0) least = right;
            if (least == i) break;
            (_heap[i], _heap[least]) = (_heap[least], _heap[i]);
            i = least;
        }
        return true;
    }
}

// 014 QuavaRex
static class QuavaRexCompat
{
    extension(ReadOnlySpan<char> span)
    {
        public int IndexOfAnyInRange(char lowInclusive, char highInclusive)
        {
            for (int i = 0; i < span.Length; i++)
                if (span[i] >= lowInclusive && span[i] <= highInclusive) return i;
            return -1;
        }
    }
    extension(string text)
    {
        /// <summary>The Unicode scalar values of the text; a lone surrogate reads as U+FFFD.</summary>
        public IEnumerable<Rune> EnumerateRunes()
        {
            for (int i = 0; i < text.Length; i++)
            {
                if (char.IsHighSurrogate(text[i]) && i + 1 < text.Length && char.IsLowSurrogate(text[i + 1]))
                    yield return new Rune(char.ConvertToUtf32(text[i], text[++i]));
                else
                    yield return new Rune(char.IsSurrogate(text[i]) ? 0xFFFD : text[i]);
            }
        }
    }
}

/// <summary>014: a Unicode scalar value, as far as EnumerateRunes' callers use it.</summary>
readonly struct Rune(int value)
{
    public int Value => value;
    public int Utf8SequenceLength => value < 0x80 ? 1 : value < 0x800 ? 2 : value < 0x10000 ? 3 : 4;
    public override string ToString() => char.ConvertFromUtf32(value);
}
