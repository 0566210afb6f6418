// net48 lacks RuntimeHelpers.GetSubArray, which the compiler calls for array ranges (a[..b]); it cannot
// come from an extension member, so 007 declares it on its own internal RuntimeHelpers.
namespace System.Runtime.CompilerServices;

internal static class RuntimeHelpers
{
    public static T[] GetSubArray<T>(T[] array, Range range)
    {
        var (offset, length) = range.GetOffsetAndLength(array.Length);
        var result = new T[length];
        Array.Copy(array, offset, result, 0, length);
        return result;
    }
}
