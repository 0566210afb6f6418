/*
 * Remembers each form's normal-state client size and position per key in one shared JSON file, and
 * restores them when the form opens. Sizes are stored in 96-DPI units, and positions are stored
 * with the working-area origin and DPI of the monitor they were taken on. On load, FitLocation
 * rescales that offset onto the target monitor and clamps it so the form stays inside it. Capture
 * keeps the latest normal bounds in memory during the form's life, and FormClosed merges them into
 * the file.
 */
using System.Windows.Forms;
using System.Text.Json;
using MelviLor;
using RMFreeCore.Common;
using System.Runtime.InteropServices;

namespace RMFreeForms;

static class OpeningWindowSizeMemory
{
    /// <summary>
    /// Serializes read-modify-write of the JSON file between forms within this process.
    /// </summary>
    static readonly object Gate = new();

    internal static Point FitLocation(
        Rectangle work,
        Size size,
        Point previous,
        Point previousOrigin,
        int previousDpi,
        int dpi)
    {
        // A previous DPI of zero or less means no scaling.
        double scale = previousDpi > 0 ? dpi / (double)previousDpi : 1;
        // Moves the old offset from its working-area origin onto the new area. For example,
        // previous (2100,50), origin (1920,0), DPI 96 to 144 and work area at (0,0) give (270,75).
        double x = work.Left + (previous.X - (double)previousOrigin.X) * scale;
        double y = work.Top + (previous.Y - (double)previousOrigin.Y) * scale;
        // Math.Max keeps the upper bound from falling below the left or top edge, so a form larger
        // than the area is pinned to that edge.
        return new Point(
            (int)Math.Round(Math.Clamp(x, work.Left, Math.Max(work.Left, work.Right - size.Width))),
            (int)Math.Round(Math.Clamp(y, work.Top, Math.Max(work.Top, work.Bottom - size.Height))));
    }

    [DllImport("user32.dll")]
    private static extern bool IsIconic(nint window);

    [DllImport("user32.dll")]
    private static extern bool IsZoomed(nint window);

    /// <summary>
    /// Width and Height are in 96-DPI units. The position fields are nullable, so entries without
    /// them still deserialize and are restored by size only.
    /// </summary>
    private sealed record WindowSize(
        double Width,
        double Height,
        int? Left = null,
        int? Top = null,
        string? Monitor = null,
        int? WorkLeft = null,
        int? WorkTop = null,
        int? Dpi = null);

    private static string FilePath => Path.Combine(RecMinPaths.AppDrawPath, "OpeningWindowSizes.json");

    /// <summary>
    /// Only positive finite sizes count; a null entry is invalid.
    /// </summary>
    private static bool Valid(WindowSize? size) =>
        size != null && double.IsFinite(size.Width) && double.IsFinite(size.Height) &&
        size.Width > 0 && size.Height > 0;

    private static Dictionary<string, WindowSize> Read()
    {
        try
        {
            // A missing file, unreadable file or malformed JSON yields an empty map, as does JSON
            // that deserializes to null.
            return JsonSerializer.Deserialize<Dictionary<string, WindowSize>>(File.ReadAllText(FilePath)) ?? new();
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or JsonException)
        {
            return new();
        }
    }

    internal static void Attach(Form form, string key)
    {
        // Holds the latest normal-state bounds; it is the only thing written at close.
        WindowSize? lastNormal = null;

        void Capture()
        {
            if (form.WindowState != FormWindowState.Normal) return;
            // WindowState can still read Normal during minimize or maximize transitions, so the
            // native state is checked as well (user32, so on Windows only: Mono has no such entry).
            if (form.IsHandleCreated && Environment.OSVersion.Platform == PlatformID.Win32NT && (IsIconic(form.Handle) || IsZoomed(form.Handle))) return;
            if (form.ClientSize.Width <= 0 || form.ClientSize.Height <= 0) return;
            var screen = Screen.FromControl(form);
            // Client size is divided by the DPI. For example, 1500 pixels at 144 DPI is stored as
            // 1000.
            lastNormal = new WindowSize(
                form.ClientSize.Width * 96d / form.Dpi(),
                form.ClientSize.Height * 96d / form.Dpi(),
                form.Left,
                form.Top,
                screen.DeviceName,
                screen.WorkingArea.Left,
                screen.WorkingArea.Top,
                form.Dpi());
        }

        void ApplySavedSize()
        {
            WindowSize? saved;
            lock (Gate) saved = Read().GetValueOrDefault(key);
            // A position is restored only when the saved size is valid and both Left and Top
            // exist.
            bool trackedPosition = Valid(saved) && saved?.Left is not null && saved.Top is not null;
            // The screen is chosen by saved device name first, then by the screen holding the
            // saved point. Without a saved position, the form's current screen is used.
            Screen targetScreen = trackedPosition
                ? Screen.AllScreens.FirstOrDefault(s => s.DeviceName == saved!.Monitor) ??
                  Screen.FromPoint(new Point(saved!.Left!.Value, saved.Top!.Value))
                : Screen.FromControl(form);
            Rectangle area = targetScreen.WorkingArea;
            // The largest allowed size is the working area less 24 pixels, with 1 as the floor.
            var maxClient = new Size(Math.Max(1, area.Width - 24), Math.Max(1, area.Height - 24));
            form.MinimumSize = new Size(Math.Min(RecMinDpiLayout.Pixels(form, 1000), maxClient.Width), Math.Min(RecMinDpiLayout.Pixels(form, 680), maxClient.Height));
            if (Valid(saved))
            {
                // Converts back from 96-DPI units. For example, 1000 at 144 DPI becomes 1500,
                // capped at maxClient.
                form.ClientSize = new Size(
                    (int)Math.Round(Math.Min(maxClient.Width, saved!.Width * form.Dpi() / 96)),
                    (int)Math.Round(Math.Min(maxClient.Height, saved.Height * form.Dpi() / 96)));
            }
            // Clamps the outer size between the minimum and maxClient.
            form.Size = new Size(
                Math.Clamp(form.Width, form.MinimumSize.Width, maxClient.Width),
                Math.Clamp(form.Height, form.MinimumSize.Height, maxClient.Height));

            if (trackedPosition)
            {
                form.StartPosition = FormStartPosition.Manual;
                // Without a stored origin and DPI, the current area and DPI are used, so the scale
                // is 1 and the offset is relative to the current area.
                bool hasOrigin = saved!.WorkLeft is not null && saved.WorkTop is not null && saved.Dpi is > 0;
                Point origin = hasOrigin
                    ? new Point(saved.WorkLeft!.Value, saved.WorkTop!.Value)
                    : area.Location;
                form.Location = FitLocation(
                    area,
                    form.Size,
                    new Point(saved!.Left!.Value, saved.Top!.Value),
                    origin,
                    hasOrigin ? saved.Dpi!.Value : form.Dpi(),
                    form.Dpi());
            }

            // Records the applied bounds, so a valid entry can be written at close even if the
            // user never resizes.
            Capture();
        }
        // Applied now and again at Load and Shown. Each call rereads the file and uses the form's
        // DPI at that moment.
        ApplySavedSize();
        form.Load += (_, _) => ApplySavedSize();
        form.Shown += (_, _) =>
        {
            ApplySavedSize();
            Capture();
        };
        // Changes while the form is hidden are ignored.
        form.Resize += (_, _) =>
        {
            if (form.Visible) Capture();
        };
        form.LocationChanged += (_, _) =>
        {
            if (form.Visible) Capture();
        };

        form.FormClosed += (_, _) =>
        {
            Capture();
            // Nothing is written unless a valid size was captured.
            if (!Valid(lastNormal)) return;
            lock (Gate)
            {
                string temp = FilePath + "." + Guid.NewGuid().ToString("N") + ".tmp";
                try
                {
                    // Rereads under the lock, so entries other forms saved for other keys are kept
                    // and only this key is replaced.
                    Dictionary<string, WindowSize> saved = Read();
                    saved[key] = lastNormal!;
                    Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
                    File.WriteAllText(temp, JsonSerializer.Serialize(saved));
                    // Writes to a uniquely named temp file and moves it over the target. I/O and
                    // permission failures are swallowed, and the finally block removes any
                    // leftover temp file.
                    File.Move(temp, FilePath, true);
                }
                catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { }
                finally
                {
                    try { if (File.Exists(temp)) File.Delete(temp); }
                    catch (IOException) { }
                    catch (UnauthorizedAccessException) { }
                }
            }
        };
    }
}
