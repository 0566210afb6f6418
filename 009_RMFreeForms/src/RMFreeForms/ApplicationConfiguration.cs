namespace RMFreeForms;

/// <summary>
/// The startup settings that .NET 6+ generates as ApplicationConfiguration, written for net48:
/// visual styles and GDI+ text rendering by default (the DPI mode is set in app.config there).
/// </summary>
internal static class ApplicationConfiguration
{
    public static void Initialize()
    {
        Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);
    }
}
