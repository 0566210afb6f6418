using System.Diagnostics;
using System.Text.Json;
using RMFreeCore.Common;
using RMFreeCore.Models;

namespace RMFreeForms;

/// <summary>Persists block-form selection in the shared RecMin application folder.</summary>
public sealed class BlockSelectionPreferences
{
    /// <summary>
    /// Static so every instance shares one lock, serialising read-modify-write cycles on the file
    /// within the process.
    /// </summary>
    private static readonly object Gate = new();
    private readonly string path;
    public BlockSelectionPreferences(string? path = null)
    {
        this.path = path ?? Path.Combine(RecMinPaths.AppDrawPath, "BlockSelectionPreferences.json");
    }
    private BlockSelectionOptions Read()
    {
        try
        {
            var options = File.Exists(path)
                ? JsonSerializer.Deserialize<BlockSelectionOptions>(File.ReadAllText(path))
                : null;
            if (options != null)
            {
                // Restores empty lists when the JSON holds explicit nulls, so callers can use
                // Tables and ModelFields without null checks.
                options.Tables ??= [];
                options.ModelFields ??= [];
            }
            return options ?? new();
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or JsonException)
        {
            return new();
        }
    }
    public DepositInfo? ResolveDeposit(IEnumerable<DepositInfo> deposits, RecMinDepositReference? projectDeposit = null)
    {
        var all = deposits.ToList();
        // A deposit given by the project takes priority over the remembered one and skips reading
        // the file.
        var projectMatch = projectDeposit?.Resolve(all);
        if (projectMatch != null)
        {
            return projectMatch;
        }
        lock (Gate)
        {
            return Read().LastDeposit?.Resolve(all);
        }
    }
    public int FindTableIndex(DepositInfo deposit, List<DbBlkInfo> tables)
    {
        lock (Gate)
        {
            var selected = Read().Tables.FirstOrDefault(item => item?.Deposit?.Matches(deposit) == true)?.Table;
            var index = selected == null ? -1 : tables.FindIndex(selected.Matches);
            // Falls back to the first table when nothing was remembered or the remembered table is
            // gone; returns -1 only for an empty list.
            return index >= 0 ? index : tables.Count > 0 ? 0 : -1;
        }
    }
    public void RememberDeposit(DepositInfo deposit) => Save(deposit, null);
    public void RememberTable(DepositInfo deposit, DbBlkInfo table) => Save(deposit, table);
    private static bool MatchesFields(
        BlockModelFieldSelection item,
        DepositInfo deposit,
        DbBlkInfo table)
    {
        // Field choices are keyed by host, port and database too, so the same table on another
        // service keeps separate settings.
        return item.Deposit.Matches(deposit)
               && item.Table.Matches(table)
               && item.Host == table.Conexion.Host
               && item.Port == table.Conexion.Port
               && item.Database == table.GeodataDb;
    }
    public BlockModelFieldSelection? FindModelFields(DepositInfo deposit, DbBlkInfo table)
    {
        lock (Gate)
        {
            return Read().ModelFields.FirstOrDefault(
                item => MatchesFields(item, deposit, table));
        }
    }
    public void RememberModelFields(
        DepositInfo deposit,
        DbBlkInfo table,
        BlockInfo metadata,
        string density)
    {
        lock (Gate)
        {
            var options = Read();
            // Replaces any earlier entry for this key, keeping at most one per deposit, table and
            // service.
            options.ModelFields.RemoveAll(
                item => MatchesFields(item, deposit, table));
            options.ModelFields.Add(new(
                RecMinDepositReference.From(deposit),
                BlockTableReference.From(table),
                table.Conexion.Host,
                table.Conexion.Port,
                table.GeodataDb,
                metadata.FieldWeight,
                metadata.FieldLithology,
                density));
            Write(options);
        }
    }
    private void Save(DepositInfo deposit, DbBlkInfo? table)
    {
        lock (Gate)
        {
            // The file is read again under the lock so that changes saved by other instances are
            // kept.
            var options = Read();
            options.LastDeposit = RecMinDepositReference.From(deposit);
            if (table != null)
            {
                // Keeps one remembered table per deposit; the newest choice is appended.
                options.Tables.RemoveAll(item => item?.Deposit?.Matches(deposit) == true);
                options.Tables.Add(new(RecMinDepositReference.From(deposit), BlockTableReference.From(table)));
            }
            Write(options);
        }
    }
    private void Write(BlockSelectionOptions options)
    {
        var temp = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path))!);
            File.WriteAllText(temp, JsonSerializer.Serialize(options));
            // Writing to a unique temp file and then moving it over the target means readers never
            // see a half-written file.
            File.Move(temp, path, true);
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            Trace.TraceWarning("Could not save block selection: " + ex.Message);
        }
        finally
        {
            // Removes the temp file when the move did not happen; a failure here is ignored so
            // cleanup cannot mask the outcome.
            try
            {
                if (File.Exists(temp))
                {
                    File.Delete(temp);
                }
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { }
        }
    }
}
