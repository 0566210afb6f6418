namespace RMFreeCore.Common;

/// <summary>
/// Application-global context.
/// </summary>
public static class AppContextGlobal
{
    /// <summary>Current user name.</summary>
    public static string Usuario { get; set; } = "";
}
