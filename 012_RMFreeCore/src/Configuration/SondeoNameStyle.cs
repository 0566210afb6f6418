/*
 * Holds the shared label style as a private copy, and hands out clones so callers cannot change
 * it.
 */
namespace RMFreeCore.Configuration;

/// <summary>Almacén estático del estilo de rótulo compartido por las vistas.</summary>
public static class SondeoNameStyle
{
    private static InterfaceSettings current = new();

    public static InterfaceSettings Current => current.Clone();

    public static void Apply(InterfaceSettings settings)
    {
        var value = settings.Clone();
        // Font size is clamped to the range 6–48, for example 100 becomes 48, and NaN or infinity
        // becomes 8.
        value.SondeoNameFontSize = double.IsFinite(value.SondeoNameFontSize)
            ? Math.Clamp(value.SondeoNameFontSize, 6, 48)
            : 8;
        value.SondeoNameFontFamily = string.IsNullOrWhiteSpace(value.SondeoNameFontFamily)
            ? "Arial"
            : value.SondeoNameFontFamily.Trim();
        current = value;
    }
}
