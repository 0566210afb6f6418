namespace RMFreeCore.Common;

/// <summary>
/// Centralised storage-path helpers for RecMin X.
/// </summary>
public static class RecMinPaths
{
    /// <summary>Catalog/resource directory.</summary>
    public static string AppDataPath => RecMinUserStorage.Default.CatalogDirectory;

    /// <summary>Configuration directory.</summary>
    public static string AppDrawPath => RecMinUserStorage.Default.ConfigurationDirectory;

    /// <summary>Application installation directory.</summary>
    public static string AppInstallPath => AppContext.BaseDirectory;
}
