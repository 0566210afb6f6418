using System.Text.Json;
using RMFreeCore.Common;

namespace RMFreeCore.Configuration;

/// <summary>
/// Last known valid drill-hole X-section appearance defaults. Empty or invalid
/// properties are absent.
/// </summary>
public sealed record SondeoAppearanceDefaults
{
    public double? CollarRadius { get; init; }
    public int? CollarColorArgb { get; init; }
    public double? LithologyWidth { get; init; }
}

/// <summary>Persists the user's last valid drill-hole X-section defaults.</summary>
public sealed class SondeoAppearancePreferences
{
    /// <summary>
    /// Static, so all instances share one lock whatever their path.
    /// </summary>
    private static readonly object Gate = new();
    private readonly string _file;

    /// <summary>Uses the standard per-user draw directory unless a path is injected.</summary>
    public SondeoAppearancePreferences(string? path = null)
    {
        _file = path ?? Path.Combine(RecMinPaths.AppDrawPath, "SondeoAppearancePreferences.json");
    }

    /// <summary>
    /// Accepts only finite values greater than zero; null, NaN, infinity, 0 and negative values
    /// fail.
    /// </summary>
    private static bool Valid(double? value) =>
        value is double number && double.IsFinite(number) && number > 0;

    /// <summary>Reads a safe copy; invalid values are treated as empty.</summary>
    public SondeoAppearanceDefaults Read()
    {
        lock (Gate)
        {
            try
            {
                if (File.Exists(_file))
                    if (JsonSerializer.Deserialize<SondeoAppearanceDefaults>(File.ReadAllText(_file)) is { } data)
                        return data with
                        {
                            CollarRadius = Valid(data.CollarRadius) ? data.CollarRadius : null,
                            LithologyWidth = Valid(data.LithologyWidth) ? data.LithologyWidth : null
                        };
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or JsonException) { }
            return new SondeoAppearanceDefaults();
        }
    }

    /// <summary>Atomically records or replaces the positive collar radius.</summary>
    public void SaveCollarRadius(double value)
    {
        if (!Valid(value)) throw new ArgumentOutOfRangeException(nameof(value));
        Save(old => old with { CollarRadius = value });
    }

    /// <summary>Atomically records or replaces the collar color as 0xAARRGGBB.</summary>
    public void SaveCollarColor(int value) => Save(old => old with { CollarColorArgb = value });

    /// <summary>Atomically records or replaces the positive lithology full width in meters.</summary>
    public void SaveLithologyWidth(double value)
    {
        if (!Valid(value)) throw new ArgumentOutOfRangeException(nameof(value));
        Save(old => old with { LithologyWidth = value });
    }

    private void Save(Func<SondeoAppearanceDefaults, SondeoAppearanceDefaults> change)
    {
        lock (Gate)
        {
            var pending = _file + "." + Guid.NewGuid().ToString("N") + ".tmp";
            try
            {
                // Read-modify-write inside the lock, so concurrent saves of different fields do
                // not lose each other's changes. Read takes the same lock again, which is allowed
                // because Monitor is reentrant.
                var next = change(Read());
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_file))!);
                File.WriteAllText(pending, JsonSerializer.Serialize(next));
                // Overwrites the target in one move, so readers see either the old file or the new
                // one, never a half-written file.
                File.Move(pending, _file, true);
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { }
            finally
            {
                try { if (File.Exists(pending)) File.Delete(pending); }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
            }
        }
    }
}
