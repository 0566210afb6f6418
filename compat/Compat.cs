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
