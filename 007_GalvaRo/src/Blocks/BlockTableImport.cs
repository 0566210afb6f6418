/*
 * Turns a parsed text table of blocks into block entities. Cells are classified by trying to parse
 * them as missing tokens, numbers, booleans and dates. Analyze proposes column roles, types and a
 * grid (size and origin per axis) from the headers, the metadata and the data. Build and
 * BuildStreaming take a column list and settings in the shape Analyze returns, so they can be
 * edited between the calls. BuildRows reads the rows twice: the first pass validates each row and
 * gathers per-axis minimums, alignment and distinct centers, and the second uses the origin and
 * index maps derived from them to create entities and field definitions.
 */
using System.Globalization;
using System.Text.Json;
using GarmeRen;

namespace GalvaRo.Blocks;

public static class BlockTableImport
{
    /// <summary>
    /// Returns an empty string for a negative or past-the-end index, so short rows and unmapped
    /// columns (source -1) read as missing values instead of throwing.
    /// </summary>
    public static string Cell(string[] row, int index) => index < 0 || index >= row.Length ? "" : row[index];
    /// <summary>
    /// Treats blank text and the tokens NULL, NA, N/A and NaN, trimmed and in any letter case, as
    /// missing; the parsers below check this first.
    /// </summary>
    public static bool Missing(string value) => string.IsNullOrWhiteSpace(value) || new[] { "NULL", "NA", "N/A", "NaN" }.Contains(value.Trim(), StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Parses with the invariant culture, allowing an exponent and thousands separators, and
    /// returns false for missing tokens and for results that are not finite.
    /// </summary>
    public static bool Number(string value, out double result)
    {
        result = 0;
        if (Missing(value)) return false;
        value = value.Trim();
        // A comma is read as the decimal separator only when there is no dot, so "1,5" becomes
        // 1.5, and "1,000.5" reads as 1000.5.
        if (value.Contains(',') && !value.Contains('.')) value = value.Replace(',', '.');
        return double.TryParse(value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out result) && double.IsFinite(result);
    }
    /// <summary>
    /// Returns true when the key form of the text is one of the listed true or false words; value
    /// is true only for the true words, so "no" returns true with value false.
    /// </summary>
    private static bool Boolean(string text, out bool value)
    {
        string normalized = BlockImportMetadata.Key(text.Trim());
        value = new[] { "true", "yes", "si", "verdadero", "1" }.Contains(normalized);
        return value || new[] { "false", "no", "falso", "0" }.Contains(normalized);
    }
    /// <summary>
    /// Only text containing '-', '/' or 'T' is tried as a date, which keeps plain numbers such as
    /// 12345 from being read as dates; the invariant round-trip parse is tried before the current
    /// culture.
    /// </summary>
    private static bool Date(string text, out DateTime value)
    {
        value = default;
        return text.IndexOfAny(['-', '/', 'T']) >= 0 && (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out value) || DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out value));
    }
    /// <summary>
    /// Converts one cell to the value for the column type, or null for empty or missing input; a
    /// cell that does not fit the type throws ArgumentException carrying the text, which BuildRows
    /// records as a row problem.
    /// </summary>
    public static object? Value(string text, BlockFieldType type)
    {
        // String columns keep the text as is, including tokens such as NA and whitespace; only an
        // empty cell becomes null.
        if (type == BlockFieldType.String) return string.IsNullOrEmpty(text) ? null : text;
        if (Missing(text)) return null;
        if (type == BlockFieldType.Boolean && Boolean(text, out bool b)) return b;
        if (type == BlockFieldType.Date && Date(text, out DateTime d)) return d;
        // A Boolean or Date column whose parse failed also reaches this point and, matching no
        // numeric branch, throws below. Integer accepts whole values only, so "3.0" gives 3 while
        // "3.5" throws; Single rejects values beyond float range.
        if (Number(text, out double x))
        {
            if (type == BlockFieldType.Double) return x;
            if (type == BlockFieldType.Single && x is >= -float.MaxValue and <= float.MaxValue) return (float)x;
            if (type == BlockFieldType.Integer && x == Math.Truncate(x) && x is >= int.MinValue and <= int.MaxValue) return (int)x;
        }
        throw new ArgumentException("InvalidValue: " + text);
    }
    /// <summary>
    /// Matches the header's key form against alias lists. For example "dy" sits in list 8, giving
    /// DX - 7 + 8 = DX + 1; this relies on each role group being consecutive in the enum, as
    /// Analyze also does with X + a and DX + a.
    /// </summary>
    private static BlockImportRole Role(string name)
    {
        string n = BlockImportMetadata.Key(name);
        string[][] aliases = { Array.Empty<string>(), new[] { "x", "posx", "xc", "east", "easting", "este", "coordx", "xcoord", "xcoordinate" }, new[] { "y", "posy", "yc", "north", "northing", "norte", "coordy", "ycoord", "ycoordinate" }, new[] { "z", "posz", "zc", "elevation", "elevacion", "cota", "rl", "coordz", "zcoord", "zcoordinate" }, new[] { "idx", "idxbloque", "ix", "i", "indexx", "blockx", "xindex" }, new[] { "idy", "iy", "j", "indexy", "blocky", "yindex" }, new[] { "idz", "iz", "k", "indexz", "blockz", "zindex" }, new[] { "sizex", "dx", "dimx", "tamx", "tamanox", "xsize", "xlength", "xinc" }, new[] { "sizey", "dy", "dimy", "tamy", "tamanoy", "ysize", "ylength", "yinc" }, new[] { "sizez", "dz", "dimz", "tamz", "tamanoz", "zsize", "zlength", "zinc" } };
        // The alias lists are X, Y, Z, then the three indices, then the three sizes; entry 0 is
        // unused.
        for (int i = 1; i < aliases.Length; i++) if (aliases[i].Contains(n)) return (i < 4 ? BlockImportRole.X - 1 : i < 7 ? BlockImportRole.IndexX - 4 : BlockImportRole.DX - 7) + i;
        return BlockImportRole.ExplicitAttribute;
    }
    /// <summary>
    /// Tracks, over non-missing cells, whether every cell so far is an int-range whole number, a
    /// number, a boolean word and a date. The result prefers Integer, then Double, Boolean and
    /// Date, and gives String when no cell is present. So a column of 0 and 1 is Integer, not
    /// Boolean, and "1.5" with "2" is Double.
    /// </summary>
    private static BlockFieldType Infer(IEnumerable<string> cells, CancellationToken token)
    {
        bool any = false, integer = true, numeric = true, boolean = true, date = true;
        foreach (string cell in cells)
        {
            token.ThrowIfCancellationRequested();
            if (Missing(cell)) continue;
            any = true;
            // IDs stored as strings should never be converted into numeric measurements.
            if (cell.Trim().Length > 1 && cell.Trim()[0] == '0' && cell.Trim().All(char.IsDigit)) return BlockFieldType.String;
            bool isNumber = Number(cell, out double v);
            integer &= isNumber && v == Math.Truncate(v) && v is >= int.MinValue and <= int.MaxValue;
            numeric &= isNumber;
            // Avoid lossy double conversion of large integer identifiers.
            if (isNumber && Math.Abs(v) > 9007199254740991D) return BlockFieldType.String;
            boolean &= Boolean(cell, out _);
            date &= Date(cell, out _);
            // Once no numeric, boolean or date reading is still possible, later cells cannot
            // change the answer, so scanning stops early.
            if (!numeric && !boolean && !date) return BlockFieldType.String;
        }
        return !any ? BlockFieldType.String : integer ? BlockFieldType.Integer : numeric ? BlockFieldType.Double : boolean ? BlockFieldType.Boolean : date ? BlockFieldType.Date : BlockFieldType.String;
    }
    public static BlockFieldType InferType(IEnumerable<string> cells, CancellationToken token = default) => Infer(cells, token);
    /// <summary>
    /// Maps a metadata type word, compared in key form, to a field type; unknown words give null,
    /// so Analyze keeps the inferred type.
    /// </summary>
    public static BlockFieldType? TypeName(string name) => BlockImportMetadata.Key(name) switch { "int" or "integer" or "entero" or "long" or "integertype" => BlockFieldType.Integer, "numeric" or "decimal" or "double" or "number" or "numero" or "real" or "doubletype" => BlockFieldType.Double, "single" or "singletype" or "float" => BlockFieldType.Single, "varchar" or "string" or "text" or "stringtype" or "texto" => BlockFieldType.String, "boolean" or "bool" or "booleantype" or "booleano" => BlockFieldType.Boolean, "date" or "fecha" or "datetime" or "datetype" => BlockFieldType.Date, _ => null };

    /// <summary>
    /// Proposes columns, grid settings and warnings without rejecting the table; a mapped column,
    /// matched by source index, overrides the role found from the header name.
    /// </summary>
    public static BlockImportAnalysis Analyze(BlockImportTable table, BlockImportMetadata? metadata = null, CancellationToken token = default, IReadOnlyList<BlockImportColumn>? mapped = null)
    {
        metadata ??= new BlockImportMetadata();
        var columns = new List<BlockImportColumn>();
        var warnings = new List<string>();
        var used = new HashSet<BlockImportRole>();
        for (int i = 0; i < table.Headers.Length; i++)
        {
            token.ThrowIfCancellationRequested();
            string name = table.Headers[i];
            var m = mapped?.FirstOrDefault(c => c.Source == i);
            var role = m?.Role ?? Role(name);
            // A role already taken by an earlier column is demoted to an attribute, so the
            // leftmost column with a role keeps it and later ones are imported as data.
            if (role != BlockImportRole.ExplicitAttribute && !used.Add(role)) role = BlockImportRole.ExplicitAttribute;
            // Only attributes are included by default, and a column whose key is "id" is left out;
            // Example shows up to the first three cells joined with " | ".
            var column = new BlockImportColumn { Source = i, Original = name, Name = name, Role = role, Include = role == BlockImportRole.ExplicitAttribute && BlockImportMetadata.Key(name) != "id", Type = Infer(table.Rows.Select(r => Cell(r, i)), token), Example = string.Join(" | ", table.Rows.Take(3).Select(r => Cell(r, i))) };
            // When the table is flagged truncated, an Integer attribute is widened to Double;
            // Double accepts every whole value Integer does plus fractions, so this only widens
            // what Value will accept.
            if (table.IsTruncated && role == BlockImportRole.ExplicitAttribute && column.Type == BlockFieldType.Integer) column.Type = BlockFieldType.Double;
            // Metadata entries are looked up by the raw header text; an unknown type word leaves
            // the inferred type, and outputname changes Name while Original keeps the header.
            if (metadata.Fields.TryGetValue(name, out var inner))
            {
                if ((inner.TryGetValue("type", out var tn) || inner.TryGetValue("tipo", out tn) || inner.TryGetValue("datatype", out tn)) && TypeName(tn) is { } t) column.Type = t;
                if ((inner.TryGetValue("unit", out var unit) || inner.TryGetValue("unidad", out unit))) column.Unit = unit;
                if ((inner.TryGetValue("description", out var desc) || inner.TryGetValue("descripcion", out desc))) column.Description = desc;
                if (inner.TryGetValue("outputname", out var output)) column.Name = output;
            }
            columns.Add(column);
        }
        // Centroid placement is proposed only when X, Y and Z columns all exist; otherwise rows
        // are expected to carry block indices.
        bool full = new[] { BlockImportRole.X, BlockImportRole.Y, BlockImportRole.Z }.All(r => columns.Any(c => c.Role == r));
        var s = new BlockImportSettings { Name = metadata.Get("name", "nombre", "modelname", "database.name") ?? Path.GetFileNameWithoutExtension(table.Source), Description = metadata.Get("description", "descripcion") ?? "", Position = full ? BlockImportPosition.Centroid : BlockImportPosition.Indices };
        for (int a = 0; a < 3; a++)
        {
            string axis = "xyz"[a].ToString();
            int size = columns.FirstOrDefault(c => c.Role == BlockImportRole.DX + a)?.Source ?? -1;
            int pos = columns.FirstOrDefault(c => c.Role == BlockImportRole.X + a)?.Source ?? -1;
            // A positive size from metadata is taken first, then a size column's most common value
            // overrides it. Ties go to the smaller value, so sizes 5, 5, 10, 10, 2 give 5, and any
            // spread adds a VariableSizes warning.
            if (Number(metadata.Get("size" + axis, "tamano" + axis, "dim" + axis) ?? "", out double fixedSize) && fixedSize > 0) s.Size[a] = fixedSize;
            if (size >= 0)
            {
                var sizes = table.Rows.Select(r => Number(Cell(r, size), out var v) && v > 0 ? v : double.NaN).Where(double.IsFinite).ToArray();
                if (sizes.Length != 0) s.Size[a] = sizes.GroupBy(v => v).OrderByDescending(g => g.Count()).ThenBy(g => g.Key).First().Key;
                if (sizes.Distinct().Skip(1).Any()) warnings.Add("VariableSizes: " + axis);
            }
            // The distinct finite coordinates of this axis in ascending order; they feed size
            // inference and the origin below.
            double[] values = pos < 0 ? [] : table.Rows.Select(r => Number(Cell(r, pos), out var v) ? v : double.NaN).Where(double.IsFinite).Distinct().Order().ToArray();
            // Without any size, the smallest gap between neighbouring distinct coordinates is
            // used, ignoring gaps within a relative tolerance; centers 2.5, 7.5 and 17.5 give gaps
            // 5 and 10, so the size is 5, reported as InferredSize.
            if (!double.IsFinite(s.Size[a]) && values.Length > 1)
            {
                double tolerance = Math.Max(1e-9, Math.Max(Math.Abs(values[0]), Math.Abs(values[^1])) * 1e-12);
                var differences = values.Zip(values.Skip(1), (x, y) => y - x).Where(d => d > tolerance).ToArray();
                if (differences.Length != 0) { s.Size[a] = differences.Min(); warnings.Add("InferredSize: " + axis + " = " + s.Size[a].ToString("G10", CultureInfo.InvariantCulture)); }
            }
            // A metadata origin wins; otherwise the origin is one size below the smallest
            // coordinate, -2.5 in the example above.
            if (Number(metadata.Get("origin" + axis, "origen" + axis) ?? "", out double origin)) s.Origin[a] = origin;
            else if (values.Length != 0 && double.IsFinite(s.Size[a])) s.Origin[a] = values[0] - s.Size[a];
            // For centroids the origin moves by a whole number of sizes, which keeps coordinates
            // aligned, so that the smallest coordinate lies between one and two sizes above it.
            // With origin 100, size 5 and smallest center 2.5, the ratio is -19.5, the shift is 21
            // sizes and the origin becomes -5.
            if (full && values.Length != 0 && double.IsFinite(s.Origin[a]) && double.IsFinite(s.Size[a]))
            {
                double ratio = (values[0] - s.Origin[a]) / s.Size[a];
                s.Origin[a] -= (1 - Math.Floor(ratio)) * s.Size[a];
            }
            // A missing size or origin only warns here; BuildRows rejects the settings if they are
            // still not finite.
            if (!double.IsFinite(s.Size[a])) warnings.Add("MissingSize: " + axis);
            if (!double.IsFinite(s.Origin[a])) warnings.Add("MissingOrigin: " + axis);
        }
        return new BlockImportAnalysis(columns, s, warnings);
    }
    /// <summary>
    /// Converts a grid coordinate to an integer index, accepting values within 0.00001 of a whole
    /// number, so 3.000004 gives 3 and 3.1 throws OffGrid; checked guards the int conversion.
    /// </summary>
    private static int Index(double value)
    {
        if (!double.IsFinite(value) || value is < int.MinValue or > int.MaxValue || Math.Abs(value - Math.Round(value)) > 0.00001) throw new ArgumentException("OffGrid");
        return checked((int)Math.Round(value));
    }

    /// <summary>
    /// Builds from the rows already held in the table; BuildRows enumerates them twice.
    /// </summary>
    public static BlockImportResult Build(BlockImportTable table, IReadOnlyList<BlockImportColumn> columns, BlockImportSettings settings, CancellationToken token = default, IProgress<int>? progress = null) =>
        BuildRows(table, () => table.Rows, columns, settings, token, progress);

    /// <summary>
    /// For tables flagged as text samples, every row is read again from the source file with the
    /// sample's separator and header setting; EnsureUnchanged is called before and after both
    /// passes of BuildRows.
    /// </summary>
    public static BlockImportResult BuildStreaming(BlockImportTable sample, IReadOnlyList<BlockImportColumn> columns, BlockImportSettings settings, CancellationToken token = default, IProgress<int>? progress = null)
    {
        if (!sample.IsTextSample) throw new ArgumentException("InvalidSource");
        BlockImportFile.EnsureUnchanged(sample);
        var result = BuildRows(sample, () => BlockImportFile.TextRows(sample.Source, sample.Separator, sample.HasHeader, token, false), columns, settings, token, progress);
        BlockImportFile.EnsureUnchanged(sample);
        return result;
    }

    /// <summary>
    /// Settings or column lists that cannot be built throw ArgumentException, while a bad row only
    /// becomes a problem entry and is skipped.
    /// </summary>
    private static BlockImportResult BuildRows(BlockImportTable table, Func<IEnumerable<string[]>> rows, IReadOnlyList<BlockImportColumn> columns, BlockImportSettings settings, CancellationToken token, IProgress<int>? progress)
    {
        token.ThrowIfCancellationRequested();
        // Sizes must be positive and still nonzero after narrowing to float, because block sizes
        // are stored as float; origins must fit in float range.
        if (settings.Size.Length != 3 || settings.Origin.Length != 3 || settings.Size.Any(s => !double.IsFinite(s) || s <= 0 || s > float.MaxValue || (float)s == 0) || settings.Origin.Any(o => !double.IsFinite(o) || Math.Abs(o) > float.MaxValue)) throw new ArgumentException("InvalidGrid");
        var included = columns.Where(c => c.Include).ToArray();
        // Model fields are needed when explicitly required or when any weight, density or
        // lithology field is named; with no weight field, the weight is computed from density and
        // block volume.
        bool modelFields = settings.RequireModelFields || !string.IsNullOrEmpty(settings.WeightField) || !string.IsNullOrEmpty(settings.DensityField) || !string.IsNullOrEmpty(settings.LithologyField);
        // Names are matched case-insensitively against the output names of included columns, so a
        // field that is not included gives -1.
        int Field(string name) => Array.FindIndex(included, c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        bool Num(int i) => i >= 0 && included[i].Type is BlockFieldType.Integer or BlockFieldType.Single or BlockFieldType.Double;
        int ley = Field(settings.WeightField), lito = Field(settings.LithologyField), den = Field(settings.DensityField);
        bool calculate = modelFields && string.IsNullOrEmpty(settings.WeightField);
        if (modelFields && (lito < 0 || (calculate ? !Num(den) : !Num(ley)))) throw new ArgumentException("RequiredModelFields");
        string generatedWeight = "Peso";
        int generatedWeightSuffix = 2;
        while (included.Any(c => c.Name.Equals(generatedWeight, StringComparison.OrdinalIgnoreCase))) generatedWeight = "Peso_" + generatedWeightSuffix++;
        // Included names must be non-blank, free of surrounding spaces and control characters, and
        // unique ignoring case; each of these failures throws DuplicateFields.
        if (included.Any(c => string.IsNullOrWhiteSpace(c.Name) || c.Name.Trim() != c.Name || c.Name.Any(char.IsControl)) || included.Select(c => c.Name).Distinct(StringComparer.OrdinalIgnoreCase).Count() != included.Length) throw new ArgumentException("DuplicateFields");
        // Every column's source must be a header index, and each non-attribute role may appear
        // only once.
        if (columns.Any(c => c.Source < 0 || c.Source >= table.Headers.Length) || columns.Where(c => c.Role != BlockImportRole.ExplicitAttribute).GroupBy(c => c.Role).Any(g => g.Count() > 1)) throw new ArgumentException("DuplicateRoles");
        int Role(BlockImportRole role) => columns.FirstOrDefault(c => c.Role == role)?.Source ?? -1;
        // Position columns are X, Y, Z for centroids or the three index roles otherwise, relying
        // on consecutive role values; size columns are optional and give -1 when absent.
        int[] position = Enumerable.Range(0, 3).Select(i => Role((settings.Position == BlockImportPosition.Centroid ? BlockImportRole.X : BlockImportRole.IndexX) + i)).ToArray();
        int[] size = Enumerable.Range(0, 3).Select(i => Role(BlockImportRole.DX + i)).ToArray();
        // The block_pose column is found by header name, whether or not it is included.
        int posIndex = Array.FindIndex(table.Headers, n => n.Equals("block_pose", StringComparison.OrdinalIgnoreCase));
        if (position.Any(i => i < 0)) throw new ArgumentException("MissingPositionColumns");
        var problems = new List<BlockImportProblem>();
        int invalid = 0, valid = 0;
        var minimum = new double[] { double.PositiveInfinity, double.PositiveInfinity, double.PositiveInfinity };
        var aligned = new[] { true, true, true };
        var centers = settings.AllowIrregular && settings.Position == BlockImportPosition.Centroid ? Enumerable.Range(0, 3).Select(_ => new HashSet<double>()).ToArray() : null;
        // Counts every invalid row but keeps at most 25 problem entries.
        void Invalid(int row, string message)
        {
            invalid++;
            if (problems.Count < 25) problems.Add(new BlockImportProblem(row, message));
        }
        // Parses one row into point, blockSize and optionally values, returning false on any
        // ArgumentException; the second pass passes report as false because the first pass already
        // recorded the rows it rejected.
        bool Read(string[] data, int row, bool report, double[] point, float[] blockSize, object?[]? values)
        {
            try
            {
                // Rows shorter than the header are allowed, their missing cells reading as empty,
                // but extra cells reject the row.
                if (data.Length > table.Headers.Length) throw new ArgumentException("ExtraColumns");
                for (int a = 0; a < 3; a++)
                {
                    if (!Number(Cell(data, position[a]), out point[a])) throw new ArgumentException("InvalidPosition");
                    // In index mode the coordinate is snapped to a whole index or rejected as
                    // OffGrid.
                    if (settings.Position == BlockImportPosition.Indices) point[a] = Index(point[a]);
                    double axisSize = settings.Size[a];
                    // A size column's cell overrides the grid size for this block only; the next
                    // check matters for that value, which must also survive narrowing to float.
                    if (size[a] >= 0 && (!Number(Cell(data, size[a]), out axisSize) || axisSize <= 0)) throw new ArgumentException("InvalidSize");
                    if (axisSize <= 0 || axisSize > float.MaxValue || (float)axisSize == 0) throw new ArgumentException("InvalidSize");
                    blockSize[a] = (float)axisSize;
                }
                // Each included cell is parsed even when values is null, so a cell that fails its
                // type rejects the row in the first pass too.
                for (int c = 0; c < included.Length; c++)
                {
                    object? value = Value(Cell(data, included[c].Source), included[c].Type);
                    if (values != null) values[c] = value;
                }
                // The weight comes from the weight column, or from density times the block's
                // volume in its float sizes: density 2.5 with a 10 × 10 × 5 block gives 1250. A
                // calculated weight goes into the extra slot after the included values.
                if (modelFields)
                {
                    int weightColumn = calculate ? den : ley;
                    object? lithologyValue = Value(Cell(data, included[lito].Source), included[lito].Type);
                    object? weightValue = Value(Cell(data, included[weightColumn].Source), included[weightColumn].Type);
                    // A blank lithology or a missing weight rejects the row.
                    if (lithologyValue == null || string.IsNullOrWhiteSpace(lithologyValue.ToString()) || weightValue == null) throw new ArgumentException("MissingModelValue");
                    double weight = Convert.ToDouble(weightValue, CultureInfo.InvariantCulture);
                    if (calculate) weight *= (double)blockSize[0] * blockSize[1] * blockSize[2];
                    if (!double.IsFinite(weight) || weight < 0) throw new ArgumentException("InvalidWeight");
                    if (calculate && values != null) values[included.Length] = weight;
                }
                return true;
            }
            catch (ArgumentException e)
            {
                if (report) Invalid(row, e.Message);
                return false;
            }
        }

        var coordinates = new double[3];
        var sizeValue = new float[3];
        // Row numbers count the header, so with a header the first data row is reported as 2.
        int line = table.HasHeader ? 1 : 0;
        int estimated = 0;
        foreach (var data in rows())
        {
            line++;
            estimated++;
            // Cancellation and progress are checked every 4096 rows; the first pass cannot know
            // the total, so it reports 0 and keeps the row count for the second pass.
            if ((estimated & 4095) == 0) { token.ThrowIfCancellationRequested(); progress?.Report(0); }
            if (Read(data, line, true, coordinates, sizeValue, null))
            {
                valid++;
                for (int axis = 0; axis < 3; axis++)
                {
                    minimum[axis] = Math.Min(minimum[axis], coordinates[axis]);
                    // Distinct centers are kept only when irregular grids are allowed in centroid
                    // mode, so they can be ranked later.
                    centers?[axis].Add(coordinates[axis]);
                    // An axis stays aligned while every center lies within max(0.00001, 1e-12 ×
                    // |offset|) of a whole number of sizes from the origin.
                    double offset = (coordinates[axis] - settings.Origin[axis]) / settings.Size[axis];
                    aligned[axis] &= double.IsFinite(offset) && Math.Abs(offset - Math.Round(offset)) <= Math.Max(0.00001, Math.Abs(offset) * 1e-12);
                }
            }
        }
        token.ThrowIfCancellationRequested();
        if (valid == 0) throw new ArgumentException("NoValidBlocks");
        // Works on a copy so settings.Origin keeps the caller's value, which the index-mode center
        // below still uses.
        var origin = settings.Origin.ToArray();
        long[] offsetBlocks = new long[3];
        var centerMaps = new Dictionary<double, int>?[3];
        int irregular = 0;
        for (int axis = 0; axis < 3; axis++)
        {
            if (settings.Position == BlockImportPosition.Indices)
            {
                // With positive indices in index mode, indices are shifted so the smallest becomes
                // 1, and the origin moves back by the same number of sizes; a minimum index of -3
                // gives a shift of 4. The center computed later from the unshifted index and
                // settings.Origin is the same either way.
                if (settings.PositiveIndices) { long q = 1L - (long)minimum[axis]; offsetBlocks[axis] = q; origin[axis] -= q * settings.Size[axis]; }
            }
            else
            {
                // In centroid mode the origin moves by whole sizes as in Analyze, so on an aligned
                // axis the smallest center gets index 1.
                double ratio = (minimum[axis] - origin[axis]) / settings.Size[axis];
                if (settings.PositiveIndices) origin[axis] -= (1 - Math.Floor(ratio)) * settings.Size[axis];
                // An axis that is not aligned is accepted only with AllowIrregular; each distinct
                // center then gets its rank in ascending order, starting at 1, as its index, and
                // irregular counts such axes.
                if (!aligned[axis])
                {
                    if (!settings.AllowIrregular) throw new ArgumentException("IrregularGrid: " + "XYZ"[axis]);
                    // Exact Double keys are used deliberately;
                    // rounding here can merge distinct blocks or split the same block into neighbors.
                    centerMaps[axis] = centers![axis].Order().Select((v, i) => (v, i)).ToDictionary(v => v.v, v => v.i + 1);
                    irregular++;
                }
            }
            if (!double.IsFinite(origin[axis]) || Math.Abs(origin[axis]) > float.MaxValue) throw new ArgumentException("InvalidGrid");
        }
        // Regular axes compute the index from the possibly shifted origin; irregular axes look up
        // the rank of the exact center recorded in the first pass.
        int FastIndex(double center, int axis) => centerMaps[axis] is null ? Index((center - origin[axis]) / settings.Size[axis]) : centerMaps[axis]![center];
        var entities = new List<BlockEntity>(valid);
        // Detects two rows that map to the same block; the later row is rejected as
        // DuplicateBlock.
        var keys = new HashSet<(int x, int y, int z)>(valid);
        line = table.HasHeader ? 1 : 0;
        int scanned = 0;
        var block = new int[3];
        var p = new double[3];
        foreach (var data in rows())
        {
            line++;
            scanned++;
            if ((scanned & 4095) == 0) { token.ThrowIfCancellationRequested(); progress?.Report((int)(scanned * 100L / Math.Max(1, estimated))); }
            // Each entity keeps its own values array; the extra slot holds the calculated weight.
            var values = new object?[included.Length + (calculate ? 1 : 0)];
            if (!Read(data, line, false, coordinates, sizeValue, values)) continue;
            try
            {
                for (int axis = 0; axis < 3; axis++)
                {
                    // checked turns an index shifted past int range into OverflowException, which
                    // is reported as IndexOverflow.
                    if (settings.Position == BlockImportPosition.Indices) { block[axis] = checked((int)((long)coordinates[axis] + offsetBlocks[axis])); p[axis] = settings.Origin[axis] + coordinates[axis] * settings.Size[axis]; }
                    else { p[axis] = coordinates[axis]; block[axis] = FastIndex(p[axis], axis); }
                    if (!double.IsFinite(p[axis]) || Math.Abs(p[axis]) > float.MaxValue) throw new ArgumentException("InvalidPosition");
                    // Any index below 1 is rejected when PositiveIndices is set.
                    if (settings.PositiveIndices && block[axis] < 1) throw new ArgumentException("IndexOverflow");
                }
                if (!keys.Add((block[0], block[1], block[2]))) throw new ArgumentException("DuplicateBlock");
                BlockPose? pose = null;
                // A non-blank pose cell must deserialize, with fields included, into a pose whose
                // Model and Added are set and whose effective transform has a finite determinant
                // above 1e-24; otherwise the row is InvalidBlockPose.
                if (posIndex >= 0 && posIndex < data.Length && !string.IsNullOrWhiteSpace(data[posIndex]))
                {
                    try { pose = JsonSerializer.Deserialize<BlockPose>(data[posIndex], new JsonSerializerOptions { IncludeFields = true }); }
                    catch (JsonException) { throw new ArgumentException("InvalidBlockPose"); }
                    if (pose is null || pose.Model is null || pose.Added is null || !double.IsFinite(pose.Effective().Determinant()) || pose.Effective().Determinant() <= 1e-24) throw new ArgumentException("InvalidBlockPose");
                }
                entities.Add(new BlockEntity { Idx = block[0], Idy = block[1], Idz = block[2], Center = new(p[0], p[1], p[2]), SizeX = sizeValue[0], SizeY = sizeValue[1], SizeZ = sizeValue[2], Pose = pose, Values = values, Active = true });
            }
            catch (ArgumentException e) { Invalid(line, e.Message); }
            catch (OverflowException) { Invalid(line, "IndexOverflow"); }
        }
        token.ThrowIfCancellationRequested();
        if (entities.Count == 0) throw new ArgumentException("NoValidBlocks");
        // Field definitions follow the included order, so fields[i] describes values[i]; Single
        // and Double columns are marked IsLey by default.
        var fields = included.Select((c, i) => new BlockFieldDef { Index = i, Name = c.Name, DataType = c.Type, IsLey = c.Type is BlockFieldType.Single or BlockFieldType.Double, Unit = c.Unit, Description = c.Description }).ToList();
        if (modelFields)
        {
            fields[lito].IsLito = true;
            // The generated weight field is appended last, matching the extra value slot; a named
            // weight column is instead marked IsPeso and no longer IsLey.
            if (calculate) fields.Add(new BlockFieldDef { Index = fields.Count, Name = generatedWeight, DataType = BlockFieldType.Double, IsPeso = true, Unit = "t" });
            else { fields[ley].IsPeso = true; fields[ley].IsLey = false; }
        }
        progress?.Report(100);
        // The result carries the shifted origin, a copy of the sizes, the invalid-row count, the
        // number of irregular axes and the kept problems.
        return new BlockImportResult(entities, fields, origin, settings.Size.ToArray(), invalid, irregular, problems);
    }
}
