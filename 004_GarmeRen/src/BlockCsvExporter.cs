/*
 * Exports one block group as a CSV data file plus a sibling descriptor CSV, reading the group's
 * blocks twice. The first pass counts blocks, finds the widest Values array and detects mixed
 * block sizes, because the column set depends on all three. The second pass streams one row per
 * block into a uniquely named temporary file. A descriptor file then records the origin, the block
 * size and a type/unit/example row per column. CommitPair moves both temporaries over the final
 * paths, restoring any previous files if a move fails.
 */
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;

namespace GarmeRen;

/// <summary>Written and total blocks.</summary>
public readonly record struct BlockCsvProgress(long Written, long Total);
/// <summary>Committed final paths.</summary>
public readonly record struct BlockCsvResult(string DataPath, string MetadataPath, long BlockCount);
/// <summary>Streaming CSV and descriptor exporter with bounded memory.</summary>
public static class BlockCsvExporter
{
    /// <summary>Returns the named sibling path.</summary>
    public static string MetadataPath(string dataPath) =>
        Path.Combine(Path.GetDirectoryName(Path.GetFullPath(dataPath))!,
            Path.GetFileNameWithoutExtension(dataPath) + "_metadatos" + Path.GetExtension(dataPath));
    /// <summary>Exports a group and atomically replaces both outputs on success.</summary>
    public static BlockCsvResult Export(BlockManager manager, int groupIndex, string dataPath,
        CancellationToken cancellation = default, IProgress<BlockCsvProgress>? progress = null,
        IReadOnlyList<string>? sourceFields = null, Func<BlockEntity, string, object?>? sourceValue = null,
        IReadOnlyDictionary<string, BlockFieldType>? sourceTypes = null)
    {
        cancellation.ThrowIfCancellationRequested();
        // Deleted groups are rejected like out-of-range indices.
        if (groupIndex < 0 || groupIndex >= manager.Groups.Count || manager.Groups[groupIndex].Deleted) throw new ArgumentException("InvalidGroup");
        // Normalising here makes the returned path, the metadata path and both temporary names
        // absolute and in the same directory.
        dataPath = Path.GetFullPath(dataPath);
        var metadataPath = MetadataPath(dataPath);
        var group = manager.Groups[groupIndex];
        // Reserve the orientation column only when a block has one.
        var hasOrientation = manager.GetBlocksOfGroup(groupIndex).Any(BlockSolid.IsOriented);
        // Registered fields come first, ordered by their storage index rather than by declaration.
        var dynamicFields = group.Fields.OrderBy(f => f.Index).Select(f => (f.Name, f.Index)).ToList();
        var observed = 0;
        long total = 0;
        BlockEntity? first = null;
        var differentSizes = false;
        // This first pass must finish before the header is written, since it decides which columns
        // exist.
        foreach (var block in manager.GetBlocksOfGroup(groupIndex))
        {
            cancellation.ThrowIfCancellationRequested();
            first ??= block;
            total++;
            // The widest Values array sets how many storage slots may need a column: lengths 3 and
            // 5 give 5, covering indices 0 to 4.
            observed = Math.Max(observed, block.Values?.Length ?? 0);
            // Every block is compared with the first one, so a single differing axis adds the
            // three size columns.
            differentSizes |= block.SizeX != first.Value.SizeX || block.SizeY != first.Value.SizeY || block.SizeZ != first.Value.SizeZ;
        }
        // Registered fields win; storage indices without metadata receive safe names.
        var registered = dynamicFields.Select(f => f.Index).ToHashSet();
        // Gaps get generated names, e.g. registered {0, 2} with observed 4 adds field_2 for index
        // 1 and field_4 for index 3.
        for (var i = 0; i < observed; i++) if (!registered.Contains(i)) dynamicFields.Add(($"field_{i + 1}", i));
        var sources = (sourceFields ?? Array.Empty<string>()).ToHashSet(StringComparer.OrdinalIgnoreCase);
        // Fields with a calculation method keep their stored nulls instead of falling back to the
        // caller's source values.
        var formulaFields = group.Fields.Where(f => !string.IsNullOrWhiteSpace(f.CalculationMethod))
                                        .Select(f => f.Name).ToHashSet(StringComparer.OrdinalIgnoreCase);
        // Index -1 marks a column with no storage slot, so its values can only come from
        // sourceValue or the colour fallback.
        foreach (var name in sourceFields ?? [])
            if (!dynamicFields.Any(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))) dynamicFields.Add((name, -1));
        // Export the runtime-only color field.
        if (!string.IsNullOrWhiteSpace(group.ColorFieldName) &&
            !dynamicFields.Any(f => string.Equals(f.Name, group.ColorFieldName, StringComparison.OrdinalIgnoreCase)))
            dynamicFields.Add((group.ColorFieldName, -1));
        var columns = new List<string> { "id", "id_x", "id_y", "id_z", "pos_x", "pos_y", "pos_z" };
        if (differentSizes) columns.AddRange(new[] { "size_x", "size_y", "size_z" });
        if (hasOrientation) columns.Add("block_pose");
        // Fixed names are reserved first, so a dynamic field called pos_x becomes pos_x_2, and a
        // further clash pos_x_3.
        var used = columns.ToHashSet(StringComparer.OrdinalIgnoreCase);
        foreach (var (name, index) in dynamicFields)
        {
            // A blank name with index -1 yields field_0.
            var baseName = string.IsNullOrWhiteSpace(name) ? $"field_{index + 1}" : name;
            var candidate = baseName; var suffix = 2;
            while (!used.Add(candidate)) candidate = baseName + "_" + suffix++;
            columns.Add(candidate);
        }
        // A fresh token per call keeps concurrent exports from colliding, and Writer's CreateNew
        // would fail on an existing file.
        var token = "." + Guid.NewGuid().ToString("N");
        var dataTemporary = dataPath + token + ".tmp"; var metadataTemporary = metadataPath + token + ".tmp";
        // Holds the first non-null value seen in each column, later written as that column's
        // example.
        var examples = new object?[columns.Count];
        // The finally block removes whatever temporary is still present; after a successful commit
        // both have been moved away, so nothing is deleted.
        try
        {
            using (var writer = Writer(dataTemporary))
            {
                WriteRow(writer, columns);
                long written = 0;
                var stopwatch = Stopwatch.StartNew();
                foreach (var block in manager.GetBlocksOfGroup(groupIndex))
                {
                    cancellation.ThrowIfCancellationRequested();
                    // The id column is a 1-based running counter in enumeration order, not a
                    // stored block identifier.
                    writer.Write((++written).ToString(CultureInfo.InvariantCulture));
                    if (examples[0] is null) examples[0] = written;
                    var column = 1;
                    // The local function advances the shared column counter, keeping examples
                    // aligned with the header even when a value is null.
                    void Write(object? value) { if (value is not null and not DBNull && examples[column] is null) examples[column] = value; column++; writer.Write(','); writer.Write(Escape(value)); }
                    foreach (var value in new object[] { block.Idx, block.Idy, block.Idz, block.Center.X, block.Center.Y, block.Center.Z })
                        Write(value);
                    if (differentSizes) { Write(block.SizeX); Write(block.SizeY); Write(block.SizeZ); }
                    if (hasOrientation) Write(JsonSerializer.Serialize(block.Pose ?? new BlockPose(), new JsonSerializerOptions { IncludeFields = true }));
                    foreach (var (name, index) in dynamicFields)
                    {
                        // A negative or out-of-range index, or a null Values array, means no
                        // stored value.
                        var hasStoredValue = block.Values is not null && index >= 0 && index < block.Values.Length;
                        var hasSource = sourceValue is not null && sources.Contains(name);
                        // A stored null in a non-formula field yields to the source value when the
                        // caller supplies one.
                        if (hasStoredValue && hasSource && block.Values![index] is null && !formulaFields.Contains(name))
                            hasStoredValue = false;
                        var value = hasStoredValue ? block.Values![index] : hasSource ? sourceValue!(block, name) : null;
                        // The colour value is used only when neither storage nor a source supplies
                        // the column, and only for the group's colour field name.
                        if (value is null && !hasStoredValue && !hasSource && block.HasColorValue && string.Equals(name, group.ColorFieldName, StringComparison.OrdinalIgnoreCase))
                            value = block.ColorTextValue ?? (object)block.ColorNumericValue;
                        Write(value);
                    }
                    writer.WriteLine();
                    // Progress is reported at most about every 100 ms, with a final report after
                    // the loop so the last count is always sent.
                    if (stopwatch.ElapsedMilliseconds >= 100) { progress?.Report(new BlockCsvProgress(written, total)); stopwatch.Restart(); }
                }
                progress?.Report(new BlockCsvProgress(written, total));
            }
            using (var writer = Writer(metadataTemporary))
            {
                writer.WriteLine("origin_x,origin_y,origin_z,size_x,size_y,size_z");
                // Only the first block's size is written; an empty group falls back to the manager
                // defaults.
                WriteRow(writer, new object[] { group.OriginX, group.OriginY, group.OriginZ, first?.SizeX ?? manager.DefaultSizeX, first?.SizeY ?? manager.DefaultSizeY, first?.SizeZ ?? manager.DefaultSizeZ });
                writer.WriteLine("field,type,unit,description,example,source_name");
                // Counts the fixed leading columns, e.g. 7 + 3 + 1 = 11 with mixed sizes and
                // orientation.
                var metadataRows = 7 + (differentSizes ? 3 : 0) + (hasOrientation ? 1 : 0);
                for (var i = 0; i < columns.Count; i++)
                {
                    cancellation.ThrowIfCancellationRequested();
                    var sourceName = columns[i]; BlockFieldDef? field = null;
                    BlockFieldType type;
                    if (i < metadataRows)
                    {
                        // Fixed columns have intrinsic semantic types.
                        type = hasOrientation && i == metadataRows - 1 ? BlockFieldType.String : i < 4 ? BlockFieldType.Integer : BlockFieldType.Double;
                    }
                    else
                    {
                        // Dynamic columns were appended in dynamicFields order, so the offset maps
                        // back to the unrenamed source name.
                        sourceName = dynamicFields[i - metadataRows].Name;
                        field = group.Fields.FirstOrDefault(f => string.Equals(f.Name, sourceName, StringComparison.OrdinalIgnoreCase));
                        // Without a registered definition the type is inferred from the column's
                        // example value.
                        type = field?.DataType ?? ValueType(examples[i]);
                        // Deferred fields receive the semantic type selected by the caller.
                        if (string.IsNullOrWhiteSpace(field?.CalculationMethod) && sourceTypes != null && sourceTypes.TryGetValue(sourceName, out var selected))
                            type = selected;
                    }
                    WriteRow(writer, new object[] { columns[i], type.ToString(), field?.Unit ?? "", field?.Description ?? "", examples[i]!, sourceName });
                }
            }
            // A cancellation arriving after both temporaries are written still leaves the existing
            // outputs untouched.
            cancellation.ThrowIfCancellationRequested();
            CommitPair(dataTemporary, dataPath, metadataTemporary, metadataPath, token);
            return new BlockCsvResult(dataPath, metadataPath, total);
        }
        finally { if (File.Exists(dataTemporary)) File.Delete(dataTemporary); if (File.Exists(metadataTemporary)) File.Delete(metadataTemporary); }
    }
/// <summary>
/// long, ulong and uint map to Double, and null or any unlisted type maps to String.
/// </summary>
static BlockFieldType ValueType(object? value) => value is sbyte or byte or short or ushort or int ? BlockFieldType.Integer : value is float ? BlockFieldType.Single : value is double or decimal or long or ulong or uint ? BlockFieldType.Double : value is bool ? BlockFieldType.Boolean : value is DateTime or DateTimeOffset ? BlockFieldType.Date : BlockFieldType.String;
    /// <summary>
    /// Output is UTF-8 without a byte-order mark, with 64 KiB buffers on both the stream and the
    /// writer.
    /// </summary>
    static StreamWriter Writer(string path) => new(new FileStream(path, FileMode.CreateNew, FileAccess.Write, FileShare.None, 65536), new UTF8Encoding(false), 65536);
    static void WriteRow(StreamWriter writer, IEnumerable<object?> values) => writer.WriteLine(string.Join(',', values.Select(Escape)));
    static string Escape(object? value)
    {
        // Invariant culture keeps '.' as the decimal separator; "R" gives floats their round-trip
        // text and "O" gives dates ISO 8601 form.
        var text = value is null or DBNull ? "" : value switch { double d => d.ToString("R", CultureInfo.InvariantCulture), float f => f.ToString("R", CultureInfo.InvariantCulture), DateTime d => d.ToString("O", CultureInfo.InvariantCulture), DateTimeOffset d => d.ToString("O", CultureInfo.InvariantCulture), IFormattable f => f.ToString(null, CultureInfo.InvariantCulture) ?? "", _ => value.ToString() ?? "" };
        // Text containing a comma, quote or line break is quoted with inner quotes doubled: a"b,c
        // becomes "a""b,c".
        return text.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0 ? text : "\"" + text.Replace("\"", "\"\"") + "\"";
    }
    static void CommitPair(string dataTemporary, string dataPath, string metaTemporary, string metaPath, string token)
    {
        // Backups reuse the export token, so they cannot clash with another export's files.
        var dataBackup = dataPath + token + ".bak"; var metaBackup = metaPath + token + ".bak";
        var oldData = false; var oldMeta = false; var newData = false; var newMeta = false;
        try
        {
            // Old files are moved aside before the new ones move in, so neither final name is
            // occupied when the move runs.
            if (File.Exists(dataPath)) { File.Move(dataPath, dataBackup); oldData = true; }
            if (File.Exists(metaPath)) { File.Move(metaPath, metaBackup); oldMeta = true; }
            File.Move(dataTemporary, dataPath); newData = true;
            File.Move(metaTemporary, metaPath); newMeta = true;
        }
        catch
        {
            // Each output is restored from its backup if one existed, otherwise a newly placed
            // file is deleted. If the metadata move fails, the old data file is restored over the
            // new one.
            if (oldData) File.Move(dataBackup, dataPath, true); else if (newData) File.Delete(dataPath);
            if (oldMeta) File.Move(metaBackup, metaPath, true); else if (newMeta) File.Delete(metaPath);
            throw;
        }
        // Backups are deleted only after both new files are in place.
        if (oldData) File.Delete(dataBackup);
        if (oldMeta) File.Delete(metaBackup);
    }
}
