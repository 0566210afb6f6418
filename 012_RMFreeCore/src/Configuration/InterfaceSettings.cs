/*
 * Holds the user-interface preferences as plain mutable properties with built-in defaults. Clone
 * builds a separate instance, and CopyFrom overwrites this instance's values in place. Both copy
 * all sixteen properties, so any new property must be added to both methods.
 */
using System.Drawing;

namespace RMFreeCore.Configuration;

/// <summary>User interface settings.</summary>
public sealed class InterfaceSettings
{
    /// <summary>
    /// The auto-recovery values are only stored here; nothing in this class checks their ranges, so
    /// zero or negative counts pass through unchanged.
    /// </summary>
    public bool AutoRecoveryEnabled { get; set; } = true;
    public int AutoRecoveryMinutes { get; set; } = 5;
    public int AutoRecoveryVersions { get; set; } = 3;
    public int AutoRecoveryTransientSeconds { get; set; } = 60;

    public string SondeoNameFontFamily { get; set; } = "Arial";
    public double SondeoNameFontSize { get; set; } = 8;
    public bool SondeoNameBold { get; set; }
    public bool SondeoNameItalic { get; set; }
    public ToolbarIconSize ToolbarSize { get; set; } = ToolbarIconSize.VerySmall;
    public bool DarkMode { get; set; }
    /// <summary>
    /// Background colours are kept as packed ARGB integers. The three-argument Color.FromArgb sets
    /// alpha to 255, so both default backgrounds are opaque.
    /// </summary>
    public int View2DBackgroundArgb { get; set; } = Color.FromArgb(230, 235, 240).ToArgb();
    public int View3DBackgroundArgb { get; set; } = Color.FromArgb(230, 235, 240).ToArgb();
    public bool ShowActiveInTree { get; set; }
    public RasterTextureSourceAction RasterTextureAction { get; set; }
        = RasterTextureSourceAction.Hide;
    public double DefaultNonGeoreferencedPixelSize { get; set; } = 1;
    /// <summary>
    /// Culture is stored as a name string and is not checked here against the cultures the system
    /// knows.
    /// </summary>
    public string CultureName { get; set; } = "es-ES";

    /// <summary>
    /// Every property is a value type, an enum or an immutable string, so this member-wise copy
    /// shares no mutable state with the original.
    /// </summary>
    public InterfaceSettings Clone() => new()
    {
        AutoRecoveryEnabled = AutoRecoveryEnabled,
        AutoRecoveryMinutes = AutoRecoveryMinutes,
        AutoRecoveryVersions = AutoRecoveryVersions,
        AutoRecoveryTransientSeconds = AutoRecoveryTransientSeconds,
        SondeoNameFontFamily = SondeoNameFontFamily,
        SondeoNameFontSize = SondeoNameFontSize,
        SondeoNameBold = SondeoNameBold,
        SondeoNameItalic = SondeoNameItalic,
        ToolbarSize = ToolbarSize,
        DarkMode = DarkMode,
        View2DBackgroundArgb = View2DBackgroundArgb,
        View3DBackgroundArgb = View3DBackgroundArgb,
        ShowActiveInTree = ShowActiveInTree,
        RasterTextureAction = RasterTextureAction,
        DefaultNonGeoreferencedPixelSize = DefaultNonGeoreferencedPixelSize,
        CultureName = CultureName
    };

    /// <summary>Copia los valores en el mismo objeto para los enlaces en vivo.</summary>
    public void CopyFrom(InterfaceSettings source)
    {
        // A null source leaves every current value untouched instead of throwing.
        if (source == null) return;
        // The order differs from Clone, but the same sixteen properties are assigned.
        SondeoNameFontFamily = source.SondeoNameFontFamily;
        AutoRecoveryEnabled = source.AutoRecoveryEnabled;
        AutoRecoveryMinutes = source.AutoRecoveryMinutes;
        AutoRecoveryVersions = source.AutoRecoveryVersions;
        AutoRecoveryTransientSeconds = source.AutoRecoveryTransientSeconds;
        SondeoNameFontSize = source.SondeoNameFontSize;
        SondeoNameBold = source.SondeoNameBold;
        SondeoNameItalic = source.SondeoNameItalic;
        ToolbarSize = source.ToolbarSize;
        DarkMode = source.DarkMode;
        View2DBackgroundArgb = source.View2DBackgroundArgb;
        View3DBackgroundArgb = source.View3DBackgroundArgb;
        ShowActiveInTree = source.ShowActiveInTree;
        RasterTextureAction = source.RasterTextureAction;
        DefaultNonGeoreferencedPixelSize = source.DefaultNonGeoreferencedPixelSize;
        CultureName = source.CultureName;
    }
}
