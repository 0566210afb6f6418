/*
 * Builds a plan for a regular block grid and turns mining boxes into output blocks. Create checks
 * that all blocks share one cell size, gives each block an integer grid key measured from an
 * origin, merges the optional database rows, and refreshes each block's grade. Materialize then
 * visits every cell of each box and each grouped block, emitting each key once. It creates
 * synthetic blocks for cells not in Available, writes the box number into an optional destination
 * field, and records assignments. ApplySavedRows runs afterwards and copies written row values
 * back into Output by key.
 */
using System.Globalization;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using GarmeRen;

namespace RMFreeCore.Data.Blocks;

public sealed class BlockMiningNodePlan
{
    public BlockGroup Metadata { get; init; } = new();
    public List<BlockEntity> Available { get; init; } = [];
    /// <summary>
    /// Keys of the input blocks that were marked Active.
    /// </summary>
    public HashSet<BlockDatabaseKey> OriginalActive { get; init; } = [];
    /// <summary>
    /// Field names of the source group, compared ordinally; Materialize uses them to decide which
    /// values go into InsertValues.
    /// </summary>
    public HashSet<string> OriginalFields { get; init; } = [];
    public BlockMiningSnapshot? Database { get; init; }
    /// <summary>
    /// Number of database rows that had no matching input block and so became new blocks.
    /// </summary>
    public int RecoveredDatabaseBlocks { get; init; }
    public double SizeX { get; init; }
    public double SizeY { get; init; }
    public double SizeZ { get; init; }
    /// <summary>
    /// World position of the center of the cell with key (0,0,0).
    /// </summary>
    public double OriginX { get; init; }
    public double OriginY { get; init; }
    public double OriginZ { get; init; }
    /// <summary>
    /// Output, Assignments and Synthetic start empty and are filled only by Materialize.
    /// </summary>
    public List<BlockEntity> Output { get; } = [];
    public List<BlockMiningAssignment> Assignments { get; } = [];
    public HashSet<BlockDatabaseKey> Synthetic { get; } = [];

    /// <summary>
    /// Divides the point's offset from the origin by the cell size on each axis. Each result must
    /// be finite, lie between -2147483646 and 2147483645, and be within 0.00001 of a whole number,
    /// or the call throws. Example: origin 5 and size 10 give X 35 → 3, while X 30 → 2.5 throws.
    /// </summary>
    public BlockDatabaseKey Key(Point3D point)
    {
        var values = new[] { (point.X - OriginX) / SizeX, (point.Y - OriginY) / SizeY, (point.Z - OriginZ) / SizeZ };
        if (values.Any(v => !double.IsFinite(v) || v < -2147483646d || v > 2147483645d || Math.Abs(v - Math.Round(v)) > .00001))
            throw new ArgumentException("MiningGridRequired");
        return new((int)Math.Round(values[0]), (int)Math.Round(values[1]), (int)Math.Round(values[2]));
    }

    /// <summary>
    /// Inverse of Key. Example: key X 3, origin 5 and size 10 give X 35.
    /// </summary>
    public Point3D Center(BlockDatabaseKey k) => new(OriginX + k.X * SizeX, OriginY + k.Y * SizeY, OriginZ + k.Z * SizeZ);

    /// <summary>
    /// String, char, byte array and Guid map to String, and decimal maps to Double. Any type not
    /// listed, enums included, falls through to Integer.
    /// </summary>
    public static BlockFieldType FieldType(Type t) => t == typeof(string) || t == typeof(char) || t == typeof(byte[]) || t == typeof(Guid)
        ? BlockFieldType.String : t == typeof(bool) ? BlockFieldType.Boolean : t == typeof(DateTime) ? BlockFieldType.Date :
        t == typeof(float) ? BlockFieldType.Single : t == typeof(double) || t == typeof(decimal) ? BlockFieldType.Double : BlockFieldType.Integer;

    public static BlockMiningNodePlan Create(BlockGroup source, IReadOnlyList<BlockEntity> blocks, BlockMiningSnapshot? database = null)
    {
        if (blocks.Count == 0) throw new ArgumentException("EmptySource");
        var source0 = blocks[0];
        // Fields are cloned so that adding database columns below leaves the source group's list
        // untouched.
        var meta = BlockTableDefinition.Copy(source);
        meta.Fields = source.Fields.Select(f => f.Clone()).ToList();
        var context = source.DataSourceContext as BlockDataSourceContext;
        meta.DataSourceContext = context is null ? null : BlockTableDefinition.Copy(context);
        // When the context has a database source, the stored grid is used. Its sizes must match
        // the first block within a relative 1e-6, and it must have no rotation. Otherwise the
        // first block's center becomes the origin, so that block gets key (0,0,0).
        bool recovered = BlockDatabaseUpdater.HasSource(context);
        if (recovered)
        {
            var info = context!.BlockInformation ?? throw new ArgumentException("MiningGridRequired");
            if (Math.Abs(info.SizeX - source0.SizeX) > source0.SizeX * .000001 ||
                Math.Abs(info.SizeY - source0.SizeY) > source0.SizeY * .000001 ||
                Math.Abs(info.SizeZ - source0.SizeZ) > source0.SizeZ * .000001 ||
                info.RotationX != 0 || info.RotationY != 0 || info.RotationZ != 0)
                throw new ArgumentException("MiningGridRequired");
            meta.OriginX = info.OrigenX; meta.OriginY = info.OrigenY; meta.OriginZ = info.OrigenZ;
        }
        else
        {
            // Metadata stores the origin as float, but the plan uses the unrounded double center,
            // so keys are computed at full precision.
            meta.OriginX = (float)source0.Center.X; meta.OriginY = (float)source0.Center.Y; meta.OriginZ = (float)source0.Center.Z;
        }
        // Database columns not already present by exact name are appended, each with an index one
        // past the current maximum.
        if (database != null)
            foreach (var column in database.Fields)
                if (!meta.Fields.Any(f => f.Name == column.Name))
                    meta.Fields.Add(new() { Index = meta.Fields.Count == 0 ? 0 : meta.Fields.Max(f => f.Index) + 1, Name = column.Name, DataType = FieldType(column.DataType) });
        var plan = new BlockMiningNodePlan
        {
            Metadata = meta,
            Database = database,
            SizeX = source0.SizeX,
            SizeY = source0.SizeY,
            SizeZ = source0.SizeZ,
            OriginX = recovered ? meta.OriginX : source0.Center.X,
            OriginY = recovered ? meta.OriginY : source0.Center.Y,
            OriginZ = recovered ? meta.OriginZ : source0.Center.Z,
            OriginalFields = source.Fields.Select(f => f.Name).ToHashSet(StringComparer.Ordinal)
        };
        var keyed = new Dictionary<BlockDatabaseKey, BlockEntity>();
        // Every value array is sized to the highest field index plus one, so that any field index
        // can be written.
        int length = meta.Fields.Max(f => f.Index) + 1;
        foreach (var original in blocks)
        {
            var block = original;
            // Sizes must equal the first block's exactly, with no tolerance here.
            if (block.SizeX != source0.SizeX || block.SizeY != source0.SizeY || block.SizeZ != source0.SizeZ) throw new ArgumentException("MiningGridRequired");
            BlockDatabaseKey k = plan.Key(block.Center);
            // For a recovered grid, the key computed from the center must agree with the ids the
            // block already carries.
            if (recovered && k != new BlockDatabaseKey(original.Idx, original.Idy, original.Idz)) throw new ArgumentException("MiningGridRequired");
            block.Idx = k.X; block.Idy = k.Y; block.Idz = k.Z;
            // The array is cloned so the caller's value arrays are not modified; a shorter array
            // is then grown to the required length.
            block.Values = original.Values is null ? new object[length] : (object[])original.Values.Clone();
            if (block.Values.Length < length)
            {
                object[] v = block.Values;
                Array.Resize(ref v, length);
                block.Values = v;
            }
            // Two blocks whose centers map to the same cell abort the whole plan.
            if (!keyed.TryAdd(k, block)) throw new ArgumentException("DuplicateBlocks");
            if (original.Active) plan.OriginalActive.Add(k);
        }
        int recoveredBlocks = 0;
        if (database != null)
            foreach (var row in database.Rows)
            {
                // A row with no matching block creates an active block at the cell's center, with
                // the source color, and is counted as recovered.
                if (!keyed.TryGetValue(row.Key, out var block))
                {
                    block = new()
                    {
                        Center = plan.Center(row.Key),
                        Idx = row.Key.X,
                        Idy = row.Key.Y,
                        Idz = row.Key.Z,
                        SizeX = source0.SizeX,
                        SizeY = source0.SizeY,
                        SizeZ = source0.SizeZ,
                        Active = true,
                        ColorArgb = source.ColorArgb,
                        Values = new object[length]
                    };
                    recoveredBlocks++;
                }
                // Only fields whose names appear in the row are overwritten; the other values are
                // kept.
                foreach (var f in meta.Fields)
                    if (row.Value.TryGetValue(f.Name, out object? v)) ((object[])block.Values!)[f.Index] = v;
                keyed[row.Key] = block;
            }
        // Available follows the dictionary's enumeration order, not the input order.
        foreach (var b in keyed.Values)
        {
            var value = b;
            RefreshGrade(ref value, meta);
            plan.Available.Add(value);
        }
        // A new instance is returned because RecoveredDatabaseBlocks is init-only and is known
        // only after the rows are merged.
        return new()
        {
            Metadata = plan.Metadata,
            Database = database,
            SizeX = plan.SizeX,
            SizeY = plan.SizeY,
            SizeZ = plan.SizeZ,
            OriginX = plan.OriginX,
            OriginY = plan.OriginY,
            OriginZ = plan.OriginZ,
            Available = plan.Available,
            OriginalActive = plan.OriginalActive,
            OriginalFields = plan.OriginalFields,
            RecoveredDatabaseBlocks = recoveredBlocks
        };
    }

    /// <summary>
    /// Runs only when the color field exists, fits in Values, and holds a non-null, non-DBNull
    /// value. The value is then converted to double with the invariant culture, which throws for
    /// non-numeric text. Otherwise the block is left unchanged.
    /// </summary>
    private static void RefreshGrade(ref BlockEntity b, BlockGroup meta)
    {
        int i = meta.GetFieldIndex(meta.ColorFieldName);
        if (i >= 0 && b.Values != null && i < b.Values.Length && b.Values[i] is not null and not DBNull)
        {
            b.HasColorValue = true;
            b.ColorTextValue = null;
            b.ColorNumericValue = Convert.ToDouble(b.Values[i], CultureInfo.InvariantCulture);
        }
    }

    public void Materialize(IReadOnlyList<BlockMiningGeometry> boxes, IReadOnlyList<BlockEntity> grouped, double density, string? destination,
        CancellationToken token = default)
    {
        // Estimates the cell count from the rounded extents. Example: a 100×50×20 box with cell
        // size 10 gives 10×5×2 = 100 cells. A total above 5 million is rejected.
        double cells = boxes.Sum(b => Math.Round((b.Maximum.X - b.Minimum.X) / SizeX) * Math.Round((b.Maximum.Y - b.Minimum.Y) / SizeY) * Math.Round((b.Maximum.Z - b.Minimum.Z) / SizeZ));
        if (!double.IsFinite(cells) || cells > 5e6) throw new ArgumentException("MiningTooManyBlocks");
        var fields = Metadata.Fields;
        // Single throws if the color field is missing or appears twice.
        var grade = fields.Single(f => f.Name == Metadata.ColorFieldName);
        // The weight field is the first one flagged IsPeso, otherwise the one named Peso in any
        // case; if neither exists, the call throws.
        var weight = fields.FirstOrDefault(f => f.IsPeso) ?? fields.FirstOrDefault(f => f.Name.Equals("Peso", StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("NoWeight");
        BlockFieldDef? target = null;
        if (destination != null)
        {
            destination = destination.Trim();
            target = fields.FirstOrDefault(f => f.Name == destination);
            // The destination is rejected if it is blank after trimming, longer than 63 UTF-8
            // bytes, or contains control characters. It is also rejected if it is an id name, or
            // names the grade, weight, IsLito or IsLey field.
            if (string.IsNullOrWhiteSpace(destination) || System.Text.Encoding.UTF8.GetByteCount(destination) > 63 || destination.Any(char.IsControl)
                || new[] { "id", "id1", "idx", "idy", "idz" }.Contains(destination, StringComparer.OrdinalIgnoreCase)
                || target == grade || target == weight || target?.IsLito == true || target?.IsLey == true)
                throw new ArgumentException("MiningProtectedField");
            if (target is null)
            {
                // An unknown destination becomes a new Integer field appended to the metadata.
                target = new() { Index = fields.Max(f => f.Index) + 1, Name = destination, DataType = BlockFieldType.Integer };
                fields.Add(target);
            }
            if (target.DataType is not (BlockFieldType.String or BlockFieldType.Integer or BlockFieldType.Single or BlockFieldType.Double)) throw new ArgumentException("MiningInvalidField");
        }
        int length = fields.Max(f => f.Index) + 1;
        // Keys are recomputed from centers; ToDictionary throws if two available blocks share a
        // cell.
        var available = Available.ToDictionary(b => Key(b.Center));
        var emitted = new HashSet<BlockDatabaseKey>();
        // The first emission of a key wins. Box cells are emitted before grouped blocks, so a
        // grouped block inside a box keeps the box number, and where boxes overlap the earlier box
        // keeps the cell.
        void Emit(BlockDatabaseKey key, int number)
        {
            token.ThrowIfCancellationRequested();
            if (!emitted.Add(key)) return;
            bool exists = available.TryGetValue(key, out var block);
            if (!exists)
            {
                block = new()
                {
                    Center = Center(key), Idx = key.X, Idy = key.Y, Idz = key.Z,
                    SizeX = (float)SizeX, SizeY = (float)SizeY, SizeZ = (float)SizeZ,
                    ColorArgb = Metadata.ColorArgb, Values = new object[length]
                };
                block.Values[grade.Index] = 0.0;
                // A synthetic cell has grade 0 and weight equal to density times cell volume.
                // Example: density 2.5 and 10×10×10 cells give 2500.
                block.Values[weight.Index] = density * SizeX * SizeY * SizeZ;
                Synthetic.Add(key);
            }
            else block.Values = block.Values is null ? new object[length] : (object[])block.Values.Clone();
            if (block.Values.Length < length)
            {
                object[] v = block.Values;
                Array.Resize(ref v, length);
                block.Values = v;
            }
            // Fields named idx, idy or idz are overwritten with the key components.
            foreach (var f in fields)
            {
                if (f.Name.Equals("idx", StringComparison.OrdinalIgnoreCase)) block.Values[f.Index] = key.X;
                if (f.Name.Equals("idy", StringComparison.OrdinalIgnoreCase)) block.Values[f.Index] = key.Y;
                if (f.Name.Equals("idz", StringComparison.OrdinalIgnoreCase)) block.Values[f.Index] = key.Z;
            }
            block.Active = true;
            // The number is stored as invariant text for String fields and as an int otherwise.
            if (target != null) block.Values[target.Index] = target.DataType == BlockFieldType.String ? number.ToString(CultureInfo.InvariantCulture) : number;
            RefreshGrade(ref block, Metadata);
            Output.Add(block);
            // Only positive numbers produce an assignment; grouped blocks emitted with 0 reach
            // Output without one.
            if (number > 0)
            {
                var values = new Dictionary<string, object?>();
                if (exists)
                    foreach (var f in fields.Where(f => f.Index < block.Values.Length))
                    {
                        // For existing blocks, a field is copied only if it came from the source,
                        // or if the database has a row for this key. Synthetic blocks get null
                        // InsertValues.
                        if (!OriginalFields.Contains(f.Name) && Database?.Rows.ContainsKey(key) != true) continue;
                        values[f.Name] = block.Values[f.Index];
                    }
                // A missing grade counts as 0.
                object? gv = block.Values[grade.Index];
                Assignments.Add(new(key, number, gv is null or DBNull ? 0 : Convert.ToDouble(gv, CultureInfo.InvariantCulture),
                    Convert.ToDouble(block.Values[weight.Index], CultureInfo.InvariantCulture)) { InsertValues = exists ? values : null });
            }
        }
        foreach (var box in boxes)
        {
            int nx = (int)Math.Round((box.Maximum.X - box.Minimum.X) / SizeX), ny = (int)Math.Round((box.Maximum.Y - box.Minimum.Y) / SizeY), nz = (int)Math.Round((box.Maximum.Z - box.Minimum.Z) / SizeZ);
            // The start key is found from the center of the box's minimum-corner cell. Example:
            // Minimum X 0, size 10 and origin 5 give center 5 and key 0.
            var start = Key(new(box.Minimum.X + SizeX / 2, box.Minimum.Y + SizeY / 2, box.Minimum.Z + SizeZ / 2));
            for (int x = 0; x < nx; x++)
                for (int y = 0; y < ny; y++)
                    for (int z = 0; z < nz; z++)
                        Emit(new(start.X + x, start.Y + y, start.Z + z), box.Number);
        }
        foreach (var b in grouped) Emit(Key(b.Center), 0);
        // After materializing, the metadata's context has its WhereClause set to null.
        if (Metadata.DataSourceContext is BlockDataSourceContext ctx) ctx.WhereClause = null;
    }

    /// <summary>
    /// For each output block whose key is in the saved rows, fields whose names match are
    /// overwritten and the grade is refreshed. The block is then stored back at the same position.
    /// Blocks without a saved row stay as they are.
    /// </summary>
    public void ApplySavedRows(BlockMiningWriteResult saved)
    {
        for (int i = 0; i < Output.Count; i++)
        {
            var b = Output[i];
            if (saved.Rows.TryGetValue(Key(b.Center), out var values))
            {
                foreach (var f in Metadata.Fields)
                    if (values.TryGetValue(f.Name, out object? v)) ((object[])b.Values!)[f.Index] = v;
                RefreshGrade(ref b, Metadata);
                Output[i] = b;
            }
        }
    }
}
