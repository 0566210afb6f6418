/*
 * Gives each distinct rock name a stable opaque ARGB colour not already used. Names are trimmed,
 * deduplicated and sorted ignoring case, then hashed and placed by probing a fixed 64-colour
 * basis; when that fails, generated colours are searched, skipping reserved and assigned ones.
 */
namespace GarmeRen;

public static class LithologyColorPalette
{
    public const int BaseSize = 64;
    /// <summary>
    /// Hues step by the golden-ratio fraction; saturation alternates every 16 entries and lightness
    /// cycles through three levels every 8.
    /// </summary>
    private static readonly int[] Basis = Enumerable.Range(0, BaseSize).Select(i =>
        Hsl((i * 0.618033988749895) % 1.0, 0.65 + 0.1 * (i / 16 % 2), 0.38 + 0.1 * (i / 8 % 3))).ToArray();

    public static IReadOnlyDictionary<string, int> Assign(IEnumerable<string> names,
        CancellationToken cancellation = default, IEnumerable<int>? reservedColors = null)
    {
        var result = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        var used = new HashSet<int>((reservedColors ?? Array.Empty<int>()).Select(c => c | unchecked((int)0xff000000)));
        foreach (var name in names.Where(n => !string.IsNullOrWhiteSpace(n)).Select(n => n.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(n => n, StringComparer.OrdinalIgnoreCase))
        {
            cancellation.ThrowIfCancellationRequested();
            uint hash = 2166136261;
            // FNV-1a over the upper-case UTF-16 chars, so letter case does not change the hash.
            foreach (char c in name.ToUpperInvariant()) hash = (hash ^ c) * 16777619;
            int color = 0;
            if (used.Count < BaseSize)
                for (int attempt = 0; attempt < BaseSize; attempt++)
                {
                    // Stride 37 is odd, so 64 attempts visit every basis slot once; uint
                    // wrap-around keeps this because 2^32 is a multiple of 64.
                    int candidate = Basis[(int)((hash + (uint)attempt * 37) % BaseSize)];
                    if (used.Add(candidate)) { color = candidate; break; }
                }
            if (color == 0)
            {
                if (used.Count >= 0x00FFFFFF - 1) throw new ArgumentException("TooManyLithologies");
                for (uint attempt = 0; ; attempt++)
                {
                    if ((attempt & 1023) == 0) cancellation.ThrowIfCancellationRequested();
                    uint seed = hash + attempt * 2654435761;
                    // The first 4096 attempts try HSL colours, later ones raw 24-bit RGB; opaque
                    // black and white are never given.
                    int candidate = attempt < 4096
                        ? Hsl((seed * 0.618033988749895) % 1.0, 0.55 + 0.1 * (seed % 4), 0.32 + 0.09 * (seed / 4 % 5))
                        : unchecked((int)0xff000000 | (int)(seed & 0xffffff));
                    if (candidate != unchecked((int)0xff000000) && candidate != unchecked((int)0xffffffff) && used.Add(candidate)) { color = candidate; break; }
                }
            }
            result.Add(name, color);
        }
        return result;
    }
    /// <summary>
    /// Converts h in [0,1), s and l to opaque ARGB; e.g. h 0, s 1, l 0.5 gives chroma 1, m 0 and
    /// 0xFFFF0000.
    /// </summary>
    private static int Hsl(double h, double s, double l)
    {
        double chroma = (1.0 - Math.Abs(2.0 * l - 1.0)) * s;
        double segment = h * 6.0;
        double x = chroma * (1.0 - Math.Abs(segment % 2.0 - 1.0));
        double m = l - chroma / 2.0;
        (double r, double g, double b) = segment switch
        {
            < 1 => (chroma, x, 0d),
            < 2 => (x, chroma, 0d),
            < 3 => (0d, chroma, x),
            < 4 => (0d, x, chroma),
            < 5 => (x, 0d, chroma),
            _ => (chroma, 0d, x),
        };
        int Byte(double v) => Math.Clamp((int)Math.Round((v + m) * 255.0), 0, 255);
        return unchecked((int)0xff000000 | (Byte(r) << 16) | (Byte(g) << 8) | Byte(b));
    }
}
