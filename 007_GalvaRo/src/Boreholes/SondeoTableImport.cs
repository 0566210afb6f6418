/*
 * Turns up to one table per borehole file kind (collars, surveys, assays, lithology, zones) into a
 * group of boreholes and a list of import issues. Analyze proposes a role for each column by
 * matching normalized header keys against alias lists, and Validate checks that mapping. Build
 * then reads collars first, because every other table's hole cell is resolved against them by key
 * or by unique name. It then checks and extends the survey stations for each hole, computes the
 * trajectory and places interval endpoints on it. Row errors become issues rather than exceptions,
 * and a hole with any blocking error is skipped.
 */
using System.Globalization;
using GarmeRen;
using System.Drawing;

namespace GalvaRo.Boreholes;

public static class SondeoTableImport
{
    /// <summary>Validated roles applicable to each sondeo file kind.</summary>
    public static SondeoImportRole[] Roles(SondeoImportKind kind) => kind switch
    {
        SondeoImportKind.Collar => [SondeoImportRole.Ignore, SondeoImportRole.Hole, SondeoImportRole.Name,
            SondeoImportRole.X, SondeoImportRole.Y, SondeoImportRole.Z, SondeoImportRole.Length],
        SondeoImportKind.Survey => [SondeoImportRole.Ignore, SondeoImportRole.Hole, SondeoImportRole.Depth,
            SondeoImportRole.Azimuth, SondeoImportRole.Dip],
        SondeoImportKind.Assays => [SondeoImportRole.Ignore, SondeoImportRole.Hole, SondeoImportRole.From,
            SondeoImportRole.To, SondeoImportRole.Element],
        _ => [SondeoImportRole.Ignore, SondeoImportRole.Hole, SondeoImportRole.From, SondeoImportRole.To,
            SondeoImportRole.Category]
    };

    /// <summary>Classifies headers and proposes roles from known source aliases.</summary>
    public static SondeoImportFile Analyze(SondeoImportKind kind, Blocks.BlockImportTable table,
        bool header = true, CancellationToken token = default)
    {
        // One column is created per header, and Source is its header index. In an assay file every
        // column starts as an element, so any column not claimed by an alias below is imported as
        // an assay value. Example joins the cells of at most the first three data rows.
        var columns = table.Headers.Select((n, i) => new SondeoImportColumn { Source = i, Original = n, Name = n,
            Role = kind == SondeoImportKind.Assays ? SondeoImportRole.Element : SondeoImportRole.Ignore,
            Example = string.Join(" | ", table.Rows.Take(3).Select(r => Blocks.BlockTableImport.Cell(r, i)))
        }).ToList();
        var keys = table.Headers.Select(Blocks.BlockImportMetadata.Key).ToArray();
        // A column can be claimed only once, so the order of the assign calls sets priority. For
        // example, a header keyed "name" with no better hole header becomes Hole, and the later
        // Name assignment cannot take it.
        var assigned = new HashSet<int>();
        void assign(SondeoImportRole role, string[] aliases)
        {
            foreach (var alias in aliases)
            {
                // Only the first column whose key equals the alias is tried. If that column is
                // already taken, the search moves on to the next alias, not to another column with
                // the same key.
                int i = Array.FindIndex(keys, n => n == alias);
                if (i >= 0 && assigned.Add(i)) { columns[i].Role = role; return; }
            }
        }
        // Aliases are tried in order, so an explicit identifier such as "holeid" wins over generic
        // ones such as "id" or "name" when both headers exist.
        assign(SondeoImportRole.Hole, ["holeid", "dhid", "bhid", "idsondeo", "drillholeid", "boreholeid", "sondeo",
            "drillhole", "borehole", "hole", "nombresondeo", "sondeonombre", "holename", "id", "name", "nombre"]);
        if (kind == SondeoImportKind.Collar)
        {
            assign(SondeoImportRole.Name, ["holename", "nombresondeo", "nombre", "name"]);
            assign(SondeoImportRole.X, ["x", "este", "east", "easting", "collarx", "xcollar", "coordx", "posx", "xcoord"]);
            assign(SondeoImportRole.Y, ["y", "norte", "north", "northing", "collary", "ycollar", "coordy", "posy", "ycoord"]);
            assign(SondeoImportRole.Z, ["z", "elevacion", "elevation", "rl", "cota", "collarz", "zcollar", "coordz",
                "posz", "zcoord"]);
            // Length is optional, because Required drops it. When no length column exists, the end
            // depth comes from surveys and intervals.
            assign(SondeoImportRole.Length, ["length", "totaldepth", "longitud", "longitudtotal", "profundidadtotal",
                "depth", "profundidad", "td", "at"]);
        }
        else if (kind == SondeoImportKind.Survey)
        {
            assign(SondeoImportRole.Depth, ["depth", "distance", "distancia", "md", "measureddepth", "profundidad",
                "metraje", "at"]);
            assign(SondeoImportRole.Azimuth, ["azimuth", "azimut", "azm", "azi", "bearing", "direccion", "direction", "brg"]);
            assign(SondeoImportRole.Dip, ["dip", "inclination", "inclinacion", "incl", "inc", "slant", "buzamiento"]);
        }
        else
        {
            assign(SondeoImportRole.From, ["from", "desde", "depthfrom", "fromdepth", "start", "inicio", "dfrom"]);
            assign(SondeoImportRole.To, ["to", "hasta", "depthto", "todepth", "end", "final", "dto"]);
            if (kind == SondeoImportKind.Lithology)
                assign(SondeoImportRole.Category, ["lithology", "litologia", "geology", "geologia", "lito", "lith",
                    "rocktype", "rock", "lithcode", "litocode", "nombrecorto", "codigo", "code", "value", "valor",
                    "name", "nombre", "stratig", "strating", "stratigraphy"]);
            if (kind == SondeoImportKind.Zones)
                assign(SondeoImportRole.Category, ["zone", "zona", "zonename", "nombrezona", "domain", "dominio",
                    "value", "valor", "name", "nombre"]);
        }
        // Include is set only for element columns, and element roles are only given in assay
        // files, so non-assay columns are never included as values.
        foreach (var c in columns)
        {
            token.ThrowIfCancellationRequested();
            c.Include = c.Role == SondeoImportRole.Element;
            if (kind == SondeoImportKind.Assays && c.Role == SondeoImportRole.Element)
            {
                (c.Name, c.Unit) = SondeoAssayImport.SplitHeader(c.Original);
                // For an assay element, the header is split into a name and a unit, and the unit
                // is passed to type inference together with the column's cells.
                c.Type = SondeoAssayImport.Infer(table.Rows.Select(r => Blocks.BlockTableImport.Cell(r, c.Source)), c.Unit, token);
            }
            else c.Type = Blocks.BlockTableImport.InferType(table.Rows.Select(r => Blocks.BlockTableImport.Cell(r, c.Source)), token);
        }
        // The last argument is the spreadsheet row number of the first data row: 2 when row 1 is a
        // header, else 1. Build adds it to the row index so issues point at sheet rows.
        return new SondeoImportFile(kind, table, columns, header ? 2 : 1);
    }
    /// <summary>
    /// Required roles are the allowed roles minus the optional ones. That gives Collar → Hole, X,
    /// Y, Z; Survey → Hole, Depth, Azimuth, Dip; Assays → Hole, From, To; Lithology and Zones →
    /// Hole, From, To, Category.
    /// </summary>
    private static SondeoImportRole[] Required(SondeoImportKind kind) => Roles(kind).Where(r => r is
        not SondeoImportRole.Ignore and not SondeoImportRole.Name and not SondeoImportRole.Length and not SondeoImportRole.Element).ToArray();
    /// <summary>
    /// Throws ArgumentException with a short code as its message; Build calls this before reading
    /// anything. Since &amp;&amp; binds tighter than ||, a collar file is needed in every case, and
    /// a survey file is needed unless DatabaseRecordsOnly is true.
    /// </summary>
    public static void Validate(IReadOnlyList<SondeoImportFile> files, SondeoImportSettings? settings = null)
    {
        if (!files.Any(f => f.Kind == SondeoImportKind.Collar)
            || settings?.DatabaseRecordsOnly != true && !files.Any(f => f.Kind == SondeoImportKind.Survey))
            throw new ArgumentException("RequiredFiles");
        // At most one file per kind is allowed. Build depends on this when it uses Single for the
        // collar file and keys intervals by kind.
        if (files.GroupBy(f => f.Kind).Any(g => g.Count() > 1)) throw new ArgumentException("DuplicateFiles");
        foreach (var file in files)
        {
            // Each source index may appear once and must lie within the header array, and each
            // role must belong to the file's kind.
            if (file.Columns.Select(c => c.Source).Distinct().Count() != file.Columns.Count
                || file.Columns.Any(c => c.Source < 0 || c.Source >= file.Table.Headers.Length)
                || file.Columns.Any(c => !Roles(file.Kind).Contains(c.Role)))
                throw new ArgumentException("InvalidMapping: " + file.Kind);
            if (Required(file.Kind).Any(r => !file.Columns.Any(c => c.Role == r)))
                throw new ArgumentException("MissingColumns: " + file.Kind);
            // Every role other than Ignore and Element may appear at most once, so Col's
            // first-match lookup finds exactly one column.
            if (file.Columns.Where(c => c.Role is not (SondeoImportRole.Ignore or SondeoImportRole.Element))
                .GroupBy(c => c.Role).Any(g => g.Count() > 1)) throw new ArgumentException("DuplicateRoles: " + file.Kind);
            var assays = file.Columns.Where(c => c.Role == SondeoImportRole.Element && c.Include).ToArray();
            // An included element name must be non-blank, free of surrounding spaces and free of
            // control characters. The field names derived from the names must also differ ignoring
            // case, since they become the group's assay field names.
            if (assays.Any(c => string.IsNullOrWhiteSpace(c.Name) || c.Name != c.Name.Trim() || c.Name.Any(char.IsControl)) ||
                assays.Select(c => SondeoAssayImport.FieldName(c, settings ?? new())).Distinct(StringComparer.OrdinalIgnoreCase).Count() != assays.Length)
                throw new ArgumentException("DuplicateElements");
        }
    }
    /// <summary>
    /// Parse failures raise the given code, which the per-row catch blocks in Build record as an
    /// issue for that row.
    /// </summary>
    private static double Number(string text, string code)
        => Blocks.BlockTableImport.Number(text, out double v) ? v : throw new ArgumentException(code);
    public static SondeoImportResult Build(IReadOnlyList<SondeoImportFile> files, SondeoImportSettings settings,
        CancellationToken token = default, IProgress<int>? progress = null)
    {
        Validate(files, settings);
        // Enum.IsDefined rejects integer values cast into these enums that match no named member.
        if (!Enum.IsDefined(settings.DipConvention) || !Enum.IsDefined(settings.AngleUnit))
            throw new ArgumentException("InvalidAngles");
        // Below-detection values may use any defined conversion, but not-analyzed and other
        // non-numeric values may not be excluded or kept as text.
        if (!Enum.IsDefined(settings.BelowDetection) || !Enum.IsDefined(settings.NotAnalyzed) ||
            !Enum.IsDefined(settings.OtherNonNumeric)
            || settings.NotAnalyzed is SondeoAssayConversion.Exclude or SondeoAssayConversion.Text
            || settings.OtherNonNumeric is SondeoAssayConversion.Exclude or SondeoAssayConversion.Text) throw new ArgumentException("InvalidValuePolicy");
        // The counters include every issue, but only the first 2000 are stored, so the error and
        // warning counts can exceed the list length.
        var issues = new List<SondeoImportIssue>(); int errors = 0, warnings = 0;
        void add(SondeoImportKind kind, int row, string key, string code, bool warning = false, int relatedRow = 0, string detail = "")
        {
            if (warning) warnings++; else errors++;
            if (issues.Count < 2000) issues.Add(new(kind, row, key, code, warning, relatedRow, detail));
        }
        // Overlap corrections already applied to a file are reported first, as warnings that carry
        // the earlier row.
        foreach (var f in files) foreach (var c in f.Corrections) add(f.Kind, c.Row, c.Hole, "OverlapCorrected", true, c.PreviousRow, c.Detail);
        var cmp = StringComparer.OrdinalIgnoreCase;
        // Hole keys and names compare ignoring case. invalid holds keys seen on more than one
        // collar row: the first row stays in collars but the hole is skipped later.
        var collars = new Dictionary<string, Collar>(cmp); var invalid = new HashSet<string>(cmp);
        var stations = new Dictionary<string, List<Station>>(cmp);
        var intervals = new Dictionary<SondeoImportKind, Dictionary<string, List<Interval>>>();
        var collarFile = files.Single(f => f.Kind == SondeoImportKind.Collar);
        for (int i = 0; i < collarFile.Table.Rows.Count; i++)
        {
            // Cancellation is checked once every 256 rows to keep the loop cheap.
            if ((i & 255) == 0) token.ThrowIfCancellationRequested();
            var source = collarFile.Table.Rows[i]; int row = i + collarFile.FirstDataRow;
            string key = Cell(collarFile, source, SondeoImportRole.Hole).Trim();
            if (settings.ExcludedHoleKeys.Contains(key)) continue;
            try
            {
                if (key.Length == 0) throw new ArgumentException("EmptyHole");
                double x = Number(Cell(collarFile, source, SondeoImportRole.X), "InvalidCoordinate"),
                    y = Number(Cell(collarFile, source, SondeoImportRole.Y), "InvalidCoordinate"),
                    z = Number(Cell(collarFile, source, SondeoImportRole.Z), "InvalidCoordinate");
                // Coordinates must fit in float range, which is also the bound used for the
                // computed trajectory points.
                if (new[] { x, y, z }.Any(v => Math.Abs(v) > float.MaxValue)) throw new ArgumentException("InvalidCoordinate");
                double? length = null; string l = Cell(collarFile, source, SondeoImportRole.Length);
                // A blank length leaves it null; a length that is present must parse and be
                // greater than zero.
                if (!Blocks.BlockTableImport.Missing(l)) { length = Number(l, "InvalidLength"); if (length <= 0) throw new ArgumentException("InvalidLength"); }
                // A blank name falls back to the hole key.
                string name = Cell(collarFile, source, SondeoImportRole.Name).Trim(); if (name.Length == 0) name = key;
                if (!collars.TryAdd(key, new(key, name, x, y, z, length, row))) { invalid.Add(key); throw new ArgumentException("DuplicateCollar"); }
            }
            catch (ArgumentException e) { add(SondeoImportKind.Collar, row, key, e.Message); }
        }
        // Only names used by exactly one collar (ignoring case) can be used for lookup. A name
        // shared by two holes resolves to nothing and gives UnknownHole.
        var names = collars.Values.GroupBy(c => c.Name, cmp).Where(g => g.Count() == 1)
            .ToDictionary(g => g.Key, g => g.Single().Key, cmp);
        // Resolution tries the hole key first and then a unique collar name, and returns the key
        // either way. Survey and interval rows are therefore stored under collar keys.
        string Resolve(string key)
        {
            if (collars.ContainsKey(key)) return key;
            return names.TryGetValue(key, out var found) ? found : throw new ArgumentException("UnknownHole");
        }
        var assayFile = files.FirstOrDefault(f => f.Kind == SondeoImportKind.Assays);
        // The order of these columns fixes each value's position in Interval.Values, its
        // FieldIndex and its AssayField Order.
        var numeric = assayFile?.Columns.Where(c => c.Role == SondeoImportRole.Element && c.Include).ToArray() ?? [];
        // This factor converts angles to degrees. For grads, 100 grad × 0.9 = 90°; for radians,
        // π/2 × 180/π = 90°.
        double angleUnit = settings.AngleUnit switch { SondeoAngleUnit.Grads => 0.9d, SondeoAngleUnit.Radians => 180.0 / Math.PI, _ => 1 };
        // Row parsing fills progress 0–55 and hole building fills 55–95. The count starts with the
        // collar rows already read; for example, 5,500 of 10,000 rows done reports 30.
        long total = files.Sum(f => (long)f.Table.Rows.Count), done = collarFile.Table.Rows.Count;
        foreach (var file in files.Where(f => f.Kind != SondeoImportKind.Collar))
        {
            var list = new Dictionary<string, List<Interval>>(cmp);
            // Survey rows go into stations, so the dictionary created for a survey file is not
            // kept.
            if (file.Kind != SondeoImportKind.Survey) intervals[file.Kind] = list;
            for (int i=0;i<file.Table.Rows.Count;i++)
            {
                if((i&255)==0){ token.ThrowIfCancellationRequested(); progress?.Report((int)(done*55/Math.Max(1,total))); }
                // done is counted for excluded and failing rows too, so progress reaches the end
                // of this phase.
                done++; var source = file.Table.Rows[i]; int row = i + file.FirstDataRow; string key = Cell(file, source, SondeoImportRole.Hole).Trim();
                if (settings.ExcludedHoleKeys.Contains(key)) continue;
                try
                {
                    if (key.Length == 0) throw new ArgumentException("EmptyHole");
                    key = Resolve(key);
                    if (file.Kind == SondeoImportKind.Survey)
                    {
                        double depth = Number(Cell(file, source, SondeoImportRole.Depth), "InvalidDepth"),
                            az = Number(Cell(file, source, SondeoImportRole.Azimuth), "InvalidAzimuth") * angleUnit,
                            dip = Number(Cell(file, source, SondeoImportRole.Dip), "InvalidDip") * angleUnit;
                        if (depth < 0) throw new ArgumentException("InvalidDepth");
                        if (!double.IsFinite(az) || !double.IsFinite(dip)) throw new ArgumentException("InvalidAngles");
                        // The result must lie within ±90 after conversion. PositiveDown 60 → −60,
                        // FromDownwardVertical 30 → −60, FromUpwardVertical 150 → −60; the other
                        // conventions keep the value as it is.
                        if (settings.DipConvention is SondeoDipConvention.Downward or SondeoDipConvention.Upward && (dip < 0 || dip > 180)) throw new ArgumentException("InvalidDip");
                        double geologyDip = settings.DipConvention switch {
                            SondeoDipConvention.PositiveDown => -dip, SondeoDipConvention.FromDownwardVertical => dip - 90,
                            SondeoDipConvention.FromUpwardVertical => 90 - dip, _ => dip }; if (!double.IsFinite(geologyDip) || Math.Abs(geologyDip) > 90) throw new ArgumentException("InvalidDip");
                        // The azimuth is wrapped into [0, 360): −30 → 330, and 370 → 10.
                        az = ((az % 360) + 360) % 360;
                        if (!stations.TryGetValue(key, out var sv)) stations[key] = sv = [];
                        // The file row is kept with each station so duplicate stations can be
                        // reported later.
                        sv.Add(new(new(){Distancia=depth,Azimut=az,Inclinacion=geologyDip},row));
                    }
                    else
                    {
                        double from = Number(Cell(file, source, SondeoImportRole.From), "InvalidInterval"),
                            to = Number(Cell(file, source, SondeoImportRole.To), "InvalidInterval");
                        // An interval needs a non-negative start and a strictly greater end, so
                        // zero-length intervals are rejected.
                        if (from < 0 || to <= from) throw new ArgumentException("InvalidInterval");
                        string value = Cell(file, source, SondeoImportRole.Category).Trim();
                        if (file.Kind is not SondeoImportKind.Assays && value.Length == 0) throw new ArgumentException("EmptyCategory");
                        // Assay values are converted per included column, in numeric order, using
                        // the value policies in the settings.
                        object[] values = file.Kind == SondeoImportKind.Assays ? numeric.Select(c => SondeoAssayImport.Value(Blocks.BlockTableImport.Cell(source, c.Source), c.Type, settings)).ToArray() : [];
                        if (!list.TryGetValue(key, out var v)) list[key] = v = [];
                        v.Add(new(from,to,value,values,row));
                    }
                }
                catch (ArgumentException e) { add(file.Kind, row, key, e.Message); }
            }
        }
        // Second phase: each valid collar becomes a hole, or is counted in skipped with an issue
        // saying why.
        var holes = new List<Sondeo>(); int skipped = 0;
        foreach (var collar in collars.Values)
        {
            token.ThrowIfCancellationRequested(); progress?.Report(55 + holes.Count*40/Math.Max(1,collars.Count));
            // Duplicate-key collars are skipped without a new issue, because DuplicateCollar was
            // already reported.
            if (invalid.Contains(collar.Key)) { skipped++; continue; }
            if (!stations.TryGetValue(collar.Key, out var st)) st = [];
            if (st.Count == 0 && !settings.DatabaseRecordsOnly) { add(SondeoImportKind.Collar, collar.Row, collar.Key, "MissingSurvey"); skipped++; continue; }
            var surveys = new List<SondeoDesviacion>(); bool bad = false;
            // Stations are grouped by exact depth. OrderBy is stable, so the first file row at
            // each depth is kept. Identical angles (within 1e-10) give a RepeatedStation warning;
            // differing angles give a ConflictingStation error that skips the hole after every
            // conflict is listed.
            foreach (var sameDepth in st.OrderBy(s => s.Survey.Distancia).GroupBy(s => s.Survey.Distancia))
            {
                var keep = sameDepth.First();
                foreach (var extra in sameDepth.Skip(1))
                {
                    bool same = Math.Abs(extra.Survey.Azimut - keep.Survey.Azimut) < 1e-10 &&
                        Math.Abs(extra.Survey.Inclinacion - keep.Survey.Inclinacion) < 1e-10;
                    add(SondeoImportKind.Survey, extra.Row, collar.Key, same ? "RepeatedStation" : "ConflictingStation", same);
                    if (!same) bad = true;
                }
                surveys.Add(keep.Survey);
            }
            if (bad) { skipped++; continue; }
            var data = new Dictionary<SondeoImportKind, List<Interval>>();
            // Each interval kind gets a list for this hole, even when the hole has no rows of that
            // kind.
            foreach (var pair in intervals)
            {
                var dest = new List<Interval>(); data[pair.Key] = dest;
                if (!pair.Value.TryGetValue(collar.Key, out var ordered)) continue;
                // Zones may overlap, and only exact repeats of start, end and upper-cased name are
                // rejected. Other kinds reject any interval that starts before the end of the last
                // kept interval, with a 1e-9 tolerance. For example, after 0–5 is kept, 4–6 is
                // reported and 5–7 is kept.
                var zones = new HashSet<(double,double,string)>();
                foreach (var it in ordered.OrderBy(v=>v.From).ThenBy(v=>v.To).ThenBy(v=>v.Row))
                {
                    // Cancellation here depends on the row number, not on the loop count.
                    if((it.Row&255)==0) token.ThrowIfCancellationRequested();
                    if (pair.Key == SondeoImportKind.Zones)
                    {
                        if (!zones.Add((it.From,it.To,it.Name.ToUpperInvariant()))) add(pair.Key,it.Row,collar.Key,"DuplicateInterval");
                        else dest.Add(it);
                    }
                    else if (dest.Count > 0 && it.From < dest[^1].To - 1e-9) add(pair.Key,it.Row,collar.Key,"OverlappingIntervals",relatedRow:dest[^1].Row);
                    else dest.Add(it);
                }
            }
            // maxTable is the deepest interval end across all interval kinds for this hole, or 0
            // when it has none.
            double maxTable = intervals.Values.Select(d => d.TryGetValue(collar.Key, out var rows) ? rows.Max(r => r.To) : 0).DefaultIfEmpty(0).Max();
            // The end depth is the largest of collar length, last station depth and deepest
            // interval. For example, length 100, last station 120 and interval end 110 give 120.
            double end = Math.Max(collar.Length ?? 0, Math.Max(surveys.LastOrDefault()?.Distancia ?? 0, maxTable));
            if (!double.IsFinite(end) || (end <= 0 && !settings.DatabaseRecordsOnly)) { add(SondeoImportKind.Collar,collar.Row,collar.Key,"MissingEndDepth"); skipped++; continue; }
            // When the data reach past the stated length, a warning records the change as "old →
            // new", for example "100 → 120".
            if (collar.Length is { } length && end > length) add(SondeoImportKind.Collar, collar.Row, collar.Key, "LengthExtended", true, 0, length.ToString("R", CultureInfo.InvariantCulture)+" → "+end.ToString("R", CultureInfo.InvariantCulture));
            // A missing station at depth 0 is either an error or filled with a copy of the first
            // station's angles, depending on ExtendSurvey. The later trajectory then starts at the
            // collar.
            if (!settings.DatabaseRecordsOnly && surveys[0].Distancia > 0)
            {
                if (!settings.ExtendSurvey) { add(SondeoImportKind.Survey, st[0].Row, collar.Key, "MissingZeroStation"); skipped++; continue; }
                surveys.Insert(0,new(){Distancia=0,Azimut=surveys[0].Azimut,Inclinacion=surveys[0].Inclinacion});
                add(SondeoImportKind.Survey, st[0].Row, collar.Key, "AddedZeroStation", true);
            }
            // Likewise, the survey is carried to the end depth with the last station's angles, so
            // every interval depth falls within the station range.
            if (!settings.DatabaseRecordsOnly && surveys[^1].Distancia < end)
            {
                if (!settings.ExtendSurvey) { add(SondeoImportKind.Survey,st[^1].Row,collar.Key,"IncompleteSurvey"); skipped++; continue; }
                var last = surveys[^1]; surveys.Add(new(){Distancia=end,Azimut=last.Azimut,Inclinacion=last.Inclinacion});
                add(SondeoImportKind.Survey,st[^1].Row,collar.Key,"ExtendedSurvey",true);
            }
            var hole = new Sondeo { Id=collar.Key,Nombre=collar.Name,X0=collar.X,Y0=collar.Y,Z0=collar.Z,LongitudTotal=end,Desviaciones=surveys };
            // The trajectory is expected to hold one point per survey station; atPoint indexes it
            // by station position.
            if (!settings.DatabaseRecordsOnly) hole.Puntos3D = SondeoTrajectory.Calculate(collar.X,collar.Y,collar.Z,surveys);
            if (!settings.DatabaseRecordsOnly)
            {
                if (hole.Puntos3D.Count != surveys.Count || hole.Puntos3D.Any(p => !double.IsFinite(p.X) || !double.IsFinite(p.Y) ||
                    !double.IsFinite(p.Z) || Math.Abs(p.X) > float.MaxValue || Math.Abs(p.Y) > float.MaxValue || Math.Abs(p.Z) > float.MaxValue))
                { add(SondeoImportKind.Collar,collar.Row,collar.Key,"InvalidTrajectory"); skipped++; continue; }
            }
            var depths = surveys.Select(s => s.Distancia).ToArray();
            // Depths between stations are interpolated linearly between the two bracketing
            // trajectory points. With depths [0, 50, 100], depth 75 gives BinarySearch ~2, so i =
            // 2 and f = 0.5, the midpoint of points 1 and 2. The clamp extrapolates from the first
            // or last pair beyond the ends. With DatabaseRecordsOnly, every depth maps to the
            // collar.
            Point3D atPoint(double depth)
            {
                if (settings.DatabaseRecordsOnly) return new(collar.X,collar.Y,collar.Z);
                int i=Array.BinarySearch(depths,depth); if(i>=0) return hole.Puntos3D[i];
                i=Math.Clamp(~i,1,depths.Length-1);
                double f=(depth-depths[i-1])/(depths[i]-depths[i-1]); var p=hole.Puntos3D[i-1];var q=hole.Puntos3D[i];
                return new(p.X+(q.X-p.X)*f,p.Y+(q.Y-p.Y)*f,p.Z+(q.Z-p.Z)*f);
            }
            foreach(var pair in data) foreach(var iv in pair.Value)
            {
                if((iv.Row&255)==0) token.ThrowIfCancellationRequested();
                // FieldIndex is the value's position, which matches the index of the numeric
                // columns and therefore the assay field with Order = index + 1.
                if(pair.Key==SondeoImportKind.Assays) hole.Assays.Add(new SondeoIntervaloMulti{Desde=iv.From,Hasta=iv.To,PuntoInicio=atPoint(iv.From),PuntoFin=atPoint(iv.To),Valores=iv.Values.Select((v,i)=>new SondeoAssayValue{FieldIndex=i,Value=v,ColorArgb=System.Drawing.Color.SteelBlue.ToArgb()}).ToList()});
                else
                {
                    // With merging on, a lithology interval that starts exactly where the previous
                    // one ends and has the same value (ignoring case) extends that interval
                    // instead of adding a new one.
                    if(pair.Key==SondeoImportKind.Lithology && settings.MergeAdjacentLithology && hole.Lithologias.Count>0)
                    {var last=hole.Lithologias[^1]; if(last.Hasta==iv.From && cmp.Equals(last.Valor,iv.Name)){last.Hasta=iv.To;last.PuntoFin=atPoint(iv.To);continue;}}
                    var item=new SondeoIntervalo{Desde=iv.From,Hasta=iv.To,Valor=iv.Name,Descripcion=iv.Name,PuntoInicio=atPoint(iv.From),PuntoFin=atPoint(iv.To)};
                    if(pair.Key==SondeoImportKind.Zones)hole.Zonas.Add(item);else hole.Lithologias.Add(item);
                }
            }
            holes.Add(hole);
        }
        var group = new SondeoGroup { Name = settings.Name, Description = settings.Description,
            ColorArgb = Color.SteelBlue.ToArgb(), ColorArgbInicio = Color.Red.ToArgb() }; group.CollarRadius = .15; group.LithologyWidth = .5;
        for (int i=0;i<numeric.Length;i++)
        {
            // Only integer or double columns are numeric and used in calculations. Integers show 0
            // decimals and all other types show 4.
            var c=numeric[i]; bool use=c.Type is BlockFieldType.Integer or BlockFieldType.Double;
            group.AssayFields.Add(new(){Name=SondeoAssayImport.FieldName(c,settings), Unit=c.Unit.Trim(), Description=c.Description,
                Order=i+1,IsNumeric=use,UseInCalculations=use,IsVisible=true,NumDecimals=c.Type==BlockFieldType.Integer?0:4});
        }
        // The palette assigns colors over all lithology values; the lookup below uses the trimmed
        // value as its key.
        var colors = LithologyColorPalette.Assign(holes.SelectMany(h => h.Lithologias).Select(l => l.Valor), token);
        var lith=new Dictionary<string,SondeoLithologyDefinition>(cmp); var zone=new Dictionary<string,SondeoZoneDefinition>(cmp);
        foreach(var hole in holes){
            // Catalog entries are keyed ignoring case. The first spelling met becomes the
            // canonical name and gets the next Id, counting from 1. Every later item is rewritten
            // to that name, Id and color.
            foreach(var item in hole.Lithologias){if(!lith.TryGetValue(item.Valor,out var d))lith.Add(item.Valor,d=new(){Id=lith.Count+1,Name=item.Valor,Description=item.Descripcion,ColorArgb=colors[item.Valor.Trim()]});item.IdItem=d.Id;item.Valor=d.Name;item.ColorArgb=d.ColorArgb;}
            foreach(var item in hole.Zonas){if(!zone.TryGetValue(item.Valor,out var d))zone.Add(item.Valor,d=new(){Id=zone.Count+1,Name=item.Valor});item.IdItem=d.Id;item.Valor=d.Name;item.ColorArgb=SondeoZoneDisplay.ColorFor(d.Name);}
        }
        group.LithologyCatalog=lith.Values.ToList();group.ZoneCatalog=zone.Values.ToList();group.DrawLithology=lith.Count>0;
        // The first numeric assay field drives the default coloring and the right-side assay
        // display. Assays are drawn only when such a field exists and at least one hole has assay
        // intervals.
        var first=group.AssayFields.FirstOrDefault(f=>f.IsNumeric);group.DrawAssays=first!=null&&holes.Any(h=>h.Assays.Count>0);
        if(first!=null){group.ColorFieldName1=first.Name;group.RightAssayDisplay=new()
        { Enabled=true,FieldName=first.Name,UseFixedRadius=true,FixedRadius=1,IsInitialized=true };}
        progress?.Report(100);
        return new(group,holes,issues,errors,warnings,skipped);
    }
    /// <summary>
    /// Returns -1 when no column has the role, for example a category lookup in an assay file.
    /// </summary>
    internal static int Col(SondeoImportFile file, SondeoImportRole role) => file.Columns.FirstOrDefault(c => c.Role == role)?.Source ?? -1;
    internal static string Cell(SondeoImportFile file, string[] row, SondeoImportRole role) => Blocks.BlockTableImport.Cell(row, Col(file, role));
    /// <summary>
    /// Collar fields are parsed from one collar row, and Row is the sheet row used in issues.
    /// </summary>
    sealed record Collar(string Key, string Name, double X, double Y, double Z, double? Length, int Row);
    sealed record Station(SondeoDesviacion Survey, int Row);
    /// <summary>
    /// Values holds converted assay values for assays and is empty for lithology and zones. Name
    /// holds the trimmed category text.
    /// </summary>
    sealed record Interval(double From, double To, string Name, object[] Values, int Row);
}
