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
