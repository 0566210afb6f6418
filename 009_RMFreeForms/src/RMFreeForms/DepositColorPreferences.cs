/*
 * Keeps per-deposit color choices as one JSON list in a file, reading the whole list on each
 * lookup and rewriting it on each save. Get and Save share one static lock, so lookups and
 * read-modify-write updates in a process do not interleave. Save finds the entry whose deposit
 * matches, or starts an empty one, applies a record update and writes through a temporary file.
 * SelectAvailable separately picks a combo item by case-insensitive text.
 */
using System.Text.Json;
using RMFreeCore.Common;
using RMFreeCore.Models;

namespace RMFreeForms;

/// <summary>Remembered block and drillhole color choices, refreshed for the current import options.</summary>
public sealed class DepositColorPreferences
{
    /// <summary>
    /// Static, so instances with different paths still share this one lock.
    /// </summary>
    private static readonly object Gate = new();
    private readonly string path;

    public DepositColorPreferences(string? path = null)
    {
        this.path = path ?? Path.Combine(RecMinPaths.AppDrawPath, "ImportColorPreferences.json");
    }

    private List<DepositColorOptions> Read()
    {
        try
        {
            // A missing, unreadable or malformed file gives an empty list instead of an error.
            return !File.Exists(path)
                ? new()
                : JsonSerializer.Deserialize<List<DepositColorOptions>>(File.ReadAllText(path)) ?? new();
        }
        catch (Exception exception) when (exception is IOException or UnauthorizedAccessException or JsonException)
        {
            return new();
        }
    }

    public DepositColorOptions? Get(DepositInfo deposit)
    {
        lock (Gate) return Read().FirstOrDefault(item => item?.Deposit?.Matches(deposit) == true);
    }

    public void RememberBlocks(DepositInfo deposit, string field, string legend) =>
        Save(deposit, previous => previous with { Blocks = new(field, legend) });

    public void RememberDrillholes(DepositInfo deposit, DepositColorChoice right, DepositColorChoice left) =>
        Save(deposit, previous => previous with { Right = right, Left = left });

    private void Save(DepositInfo deposit, Func<DepositColorOptions, DepositColorOptions> update)
    {
        lock (Gate)
        {
            var all = Read();
            var index = all.FindIndex(item => item?.Deposit?.Matches(deposit) == true);
            // A new entry starts with all three choices null, so remembering blocks first leaves
            // Right and Left null.
            var next = update(index < 0 ? new(RecMinDepositReference.From(deposit), null, null, null) : all[index]);
            if (index < 0)
            {
                all.Add(next);
            }
            else all[index] = next;
            // Writing to a side file and then moving it over the original leaves the previous file
            // whole if the write fails.
            var temporary = path + ".tmp";
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path))!);
                File.WriteAllText(temporary, JsonSerializer.Serialize(all));
                File.Move(temporary, path, true);
            }
            catch (Exception exception) when (exception is IOException or UnauthorizedAccessException)
            {
                /* remembering a color is useful but must not interrupt an import */
            }
        }
    }

    public static void SelectAvailable(ComboBox combo, string value, Func<object, string?>? name = null)
    {
        // If nothing matches, -1 clears the selection rather than keeping a stale one; value
        // "grade" would select item "Grade".
        var selected = -1;
        for (int index = 0; index < combo.Items.Count; ++index)
        {
            var item = name?.Invoke(combo.Items[index]) ?? combo.Items[index]?.ToString();
            if (string.Equals(item, value, StringComparison.OrdinalIgnoreCase))
            {
                selected = index;
                break;
            }
        }
        combo.SelectedIndex = selected;
    }
}
