namespace RMFreeCore.Configuration;

/// <summary>Toolbar icon size; the value is the size in pixels.</summary>
public enum ToolbarIconSize { VerySmall = 16, Small = 20, Medium = 24, Large = 32, VeryLarge = 48 }

/// <summary>What happens to a raster after it is applied as a texture.</summary>
public enum RasterTextureSourceAction { Ask = 0, Hide = 1, Delete = 2 }
