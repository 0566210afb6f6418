// Shared by every C# project: the few .NET APIs that net48 lacks and the Polyfill package does not give,
// written as C# 14 static extension members so that the call sites stay as they are.
namespace System;

static class RecMinCompat
{
    // 001 DalleTo
    extension(double)
    {
        public static bool IsFinite(double d) => !double.IsNaN(d) && !double.IsInfinity(d);
    }
}
