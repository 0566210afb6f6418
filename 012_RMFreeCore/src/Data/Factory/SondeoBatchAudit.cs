/*
 * Checks a snapshot of drillhole tables and returns findings, each carrying a severity, a code,
 * the hole id and display name, the table, the source row number, an optional second row, the
 * interval and a flag saying a repair is offered. Verify checks collar rows first (coordinates,
 * names, survey stations per hole) and then the samples, lithology and "intersecciones" interval
 * tables (order, overlaps, catalog ids, analysis values, sample lengths). MergeLithology and
 * RepairSurveyEnd change the Draft tables in place, and RepairSurveyEnd acts on a finding from
 * Verify whose Row must still resolve through the table.
 */
using System.Data;

namespace RMFreeCore.Data.Factory;

/// <summary>Revisión independiente de umbrales, sondeos, coordenadas, levantamientos, catálogos y continuidad de tramos.</summary>
public static class SondeoBatchAudit
{
    public static List<SondeoAuditFinding> Verify(SondeoBatchSnapshot s, double shortLength = 0.1,
        double longLength = 5, bool suggestMerge = true)
    {
        // Thresholds must be finite, the short one non-negative and the long one strictly larger:
        // the defaults 0.1 and 5 pass, while 5 and 5 throw.
        if (!double.IsFinite(shortLength) || !double.IsFinite(longLength) ||
            shortLength < 0 || longLength <= shortLength)
            throw new ArgumentException("InvalidThresholds");
        var findings = new List<SondeoAuditFinding>();
        // ToDictionary throws if two collar rows share an idsondeo, and names are empty when the
        // collar has no "sondeo" column.
        var names = s.Collar.Draft.Rows.Cast<DataRow>().ToDictionary(
            r => Convert.ToInt32(r[s.Collar.Column("idsondeo")]),
            r => s.Collar.Has("sondeo") ? Convert.ToString(r[s.Collar.Column("sondeo")]) ?? "" : "");
        // Depths feed the ExtendSurvey check below; a hole missing from the result counts as depth
        // 0.
        var depths = SondeoBatchService.Depths(s);
        var surveyTable = s.Get(s.SurveyName);
        // Stays null when the survey table is absent, so every hole then gets MissingSurvey with
        // no table name.
        var surveys = surveyTable?.Draft.Rows.Cast<DataRow>()
            .ToLookup(r => Convert.ToInt32(r[surveyTable.Column("idsondeo")]));
        // The reported name falls back to the hole number as text, the row number comes from the
        // hidden "__recmin_row" column (-1 with no row or a null value), and desde/hasta are
        // filled only when the table has those columns.
        void Add(string severity, string code, int hole, SondeoBatchTable? t, DataRow? r = null,
            DataRow? other = null, bool repair = false)
                => findings.Add(new(severity, code, hole, names.GetValueOrDefault(hole, hole.ToString()),
                    t?.Name ?? "", r == null || r.IsNull("__recmin_row") ? -1 : Convert.ToInt32(r["__recmin_row"]),
                    other != null && !other.IsNull("__recmin_row") ? Convert.ToInt32(other["__recmin_row"]) : null,
                    t?.Has("desde") == true && r != null ? SondeoBatchService.Number(r[t.Column("desde")]) : null,
                    t?.Has("hasta") == true && r != null ? SondeoBatchService.Number(r[t.Column("hasta")]) : null,
                    repair));
        foreach (DataRow row in s.Collar.Draft.Rows)
        {
            int hole = Convert.ToInt32(row[s.Collar.Column("idsondeo")]);
            // Each bad or missing coordinate adds its own finding, so a row lacking all three gets
            // three.
            foreach (string c in new[] { "este", "norte", "elevacion" })
                if (!s.Collar.Has(c) ||
                    !double.IsFinite(SondeoBatchService.Number(row[s.Collar.Column(c)])))
                    Add("Error", "InvalidCoordinates", hole, s.Collar, row, repair: true);
            if (s.Collar.Has("sondeo") &&
                string.IsNullOrWhiteSpace(Convert.ToString(row[s.Collar.Column("sondeo")])))
                Add("Error", "MissingName", hole, s.Collar, row, repair: true);
            var survey = s.Get(s.SurveyName);
            DataRow[] rows = surveys?[hole].OrderBy(r =>
                SondeoBatchService.Number(r[survey!.Column("distancia")])).ToArray()
                ?? Array.Empty<DataRow>();
            if (rows.Length == 0) { Add("Error", "MissingSurvey", hole, survey); continue; }
            if (survey is null) continue;
            double last = double.NegativeInfinity;
            foreach (var r in rows)
            {
                double dist = SondeoBatchService.Number(r[survey.Column("distancia")]);
                double dip = SondeoBatchService.Number(r[survey.Column("direccion")]);
                double inc = SondeoBatchService.Number(r[survey.Column("inclinacion")]);
                // Accepted ranges are distance 0 or more, direction 0 to 360 and inclination -90
                // to 90, all inclusive.
                if (!double.IsFinite(dist) || dist < 0 || !double.IsFinite(dip) ||
                    dip < 0 || dip > 360 || !double.IsFinite(inc) || inc < -90 || inc > 90)
                    Add("Error", "InvalidSurvey", hole, survey, r, repair: true);
                // Stations are sorted by distance, so an equal distance shows as not greater than
                // the last one: stations at 10 and 10 flag the second.
                if (dist <= last) Add("Error", "DuplicateDistance", hole, survey, r, repair: true);
                last = dist;
            }
            if (SondeoBatchService.Number(rows[0][survey.Column("distancia")]) > 0)
                Add("Warning", "NoZeroStation", hole, survey, rows[0], repair: true);
            // Last is the deepest station; with hole depth 120 and a last station at 100 the last
            // row gets ExtendSurvey, and a 1e-6 tolerance absorbs rounding.
            if (double.IsFinite(last) && last < depths.GetValueOrDefault(hole) - 1e-6)
                Add("Warning", "ExtendSurvey", hole, survey, rows.Last(), repair: true);
        }
        // Names are trimmed and compared case-insensitively, so "DH-1" and " dh-1" collide and
        // both rows are flagged; blank names are left to MissingName.
        if (s.Collar.Has("sondeo"))
            foreach (var group in s.Collar.Draft.Rows.Cast<DataRow>().GroupBy(r =>
                Convert.ToString(r[s.Collar.Column("sondeo")])?.Trim() ?? "", StringComparer.OrdinalIgnoreCase))
                if (group.Key.Length > 0 && group.Count() > 1)
                    foreach (var r in group)
                        Add("Warning", "DuplicateName", Convert.ToInt32(r[s.Collar.Column("idsondeo")]),
                            s.Collar, r, repair: true);
        // Distinct keeps a table from being checked twice when the configured names coincide.
        foreach (string name in new[] { s.SamplesName, s.LithologyName, "intersecciones" }.Distinct(StringComparer.OrdinalIgnoreCase))
        {
            var t = s.Get(name);
            if (t is null || !t.Has("desde") || !t.Has("hasta")) continue;
            // Analysis columns are those named "elemento ..." with a numeric type; only they get
            // value and sample-length checks.
            var analyses = t.Schema.Where(c => c.Name.StartsWith("elemento ", StringComparison.OrdinalIgnoreCase) &&
                new[] { typeof(byte), typeof(short), typeof(int), typeof(long), typeof(float), typeof(double), typeof(decimal) }.Contains(c.DataType)).ToArray();
            foreach (var holeRows in t.Draft.Rows.Cast<DataRow>().GroupBy(r => Convert.ToInt32(r[t.Column("idsondeo")])))
            {
                DataRow? previous = null;
                foreach (var r in holeRows.OrderBy(r => SondeoBatchService.Number(r[t.Column("desde")]))
                    .ThenBy(r => SondeoBatchService.Number(r[t.Column("hasta")])))
                {
                    double from = SondeoBatchService.Number(r[t.Column("desde")]);
                    double to = SondeoBatchService.Number(r[t.Column("hasta")]);
                    // An invalid interval skips all later checks and never becomes the previous
                    // row.
                    if (!double.IsFinite(from) || !double.IsFinite(to) || from < 0 || to <= from)
                        Add("Error", "InvalidInterval", holeRows.Key, t, r, repair: true);
                    else
                    {
                        // Overlap is measured against the deepest-reaching earlier row: previous
                        // 0-10 and row 8-12 give Overlap, and "intersecciones" may overlap freely.
                        if (!name.Equals("intersecciones", StringComparison.OrdinalIgnoreCase) &&
                            previous != null && from < SondeoBatchService.Number(previous[t.Column("hasta")]) - 1e-9)
                            Add("Error", "Overlap", holeRows.Key, t, r, previous, true);
                        // A merge is suggested only when the row starts exactly where the previous
                        // ends and Compatible holds.
                        if (name.Equals(s.LithologyName, StringComparison.OrdinalIgnoreCase) && suggestMerge && previous != null &&
                            Math.Abs(from - SondeoBatchService.Number(previous[t.Column("hasta")])) <= 1e-9 &&
                            Compatible(t, previous, r))
                            Add("Warning", "MergeLithology", holeRows.Key, t, r, previous, true);
                        // Previous keeps the row that reaches deepest: after 0-10 and 2-4 it stays
                        // 0-10, so 4-6 is still reported as an overlap.
                        if (previous is null || to > SondeoBatchService.Number(previous[t.Column("hasta")]))
                            previous = r;
                        if (name.Equals(s.LithologyName, StringComparison.OrdinalIgnoreCase) &&
                            t.Has("idlito"))
                        {
                            // The legend table defaults to "idlitologia"; if that catalog was not
                            // loaded, lithology ids go unchecked.
                            string leg = string.IsNullOrWhiteSpace(s.Source.LithologyLegendTable) ?
                                "idlitologia" : s.Source.LithologyLegendTable;
                            if (s.Catalogs.TryGetValue(leg, out var lit) && !lit.Rows.Cast<DataRow>().Any(
                                row => SondeoBatchService.SameId(row["idlito"], r[t.Column("idlito")])))
                                Add("Error", "UnknownLithology", holeRows.Key, t, r, repair: true);
                        }
                        if (name.Equals("intersecciones", StringComparison.OrdinalIgnoreCase) &&
                            t.Has("idzona") && s.Catalogs.TryGetValue("zonas", out var zones) &&
                            !zones.Rows.Cast<DataRow>().Any(row => SondeoBatchService.SameId(row["idzona"], r[t.Column("idzona")])))
                            Add("Error", "UnknownZone", holeRows.Key, t, r, repair: true);
                        // Tracks whether the row has any non-null analysis value; only such sample
                        // rows get length warnings.
                        bool any = false;
                        foreach (var c in analyses.Where(c => !r.IsNull(c.Name)))
                        {
                            any = true;
                            double value = SondeoBatchService.Number(r[c.Name]);
                            if (!double.IsFinite(value))
                                Add("Error", "InvalidAnalysis", holeRows.Key, t, r, repair: true);
                            else if (value < 0)
                                Add("Warning", "NegativeAnalysis", holeRows.Key, t, r, repair: true);
                        }
                        if (name.Equals(s.SamplesName, StringComparison.OrdinalIgnoreCase) && any)
                        {
                            // The two checks are independent: with the defaults a 0.05 m sample
                            // gives ShortSample and a 6 m one LongSample.
                            if (to - from > longLength) Add("Warning", "LongSample", holeRows.Key, t, r, repair: true);
                            if (to - from < shortLength) Add("Warning", "ShortSample", holeRows.Key, t, r, repair: true);
                        }
                    }
                }
            }
        }
        return findings;
    }
    /// <summary>
    /// Rows are compatible when idlito matches and every non-auto-increment column other than id,
    /// contador, desde and hasta compares equal with object Equals.
    /// </summary>
    static bool Compatible(SondeoBatchTable t, DataRow a, DataRow b)
    {
        if (!t.Has("idlito") || !Equals(a[t.Column("idlito")], b[t.Column("idlito")])) return false;
        return t.Schema.Where(c => !c.IsAutoIncrement && !new[] { "id", "contador", "desde", "hasta" }
            .Contains(c.Name, StringComparer.OrdinalIgnoreCase)).All(c => Equals(a[c.Name], b[c.Name]));
    }
    public static int MergeLithology(SondeoBatchSnapshot s)
    {
        var t = s.Get(s.LithologyName) ?? throw new ArgumentException("MissingTable");
        int merged = 0;
        // ToArray materialises the groups before rows are removed from Draft during the loop.
        foreach (var holeRows in t.Draft.Rows.Cast<DataRow>().GroupBy(r => r[t.Column("idsondeo")]).ToArray())
        {
            DataRow? previous = null;
            // Rows are ordered by desde only; a merged row keeps previous unchanged, so chains
            // collapse: 0-2, 2-4 and 4-6 become one 0-6 row and merged rises by 2.
            foreach (var r in holeRows.OrderBy(r => SondeoBatchService.Number(r[t.Column("desde")])).ToArray())
            {
                double from = SondeoBatchService.Number(r[t.Column("desde")]);
                double to = SondeoBatchService.Number(r[t.Column("hasta")]);
                if (previous != null && to > from &&
                    Math.Abs(SondeoBatchService.Number(previous[t.Column("hasta")]) - from) <= 1e-9 &&
                    Compatible(t, previous, r))
                {
                    // The earlier row absorbs the later row's hasta before the later row is
                    // deleted.
                    previous[t.Column("hasta")] = r[t.Column("hasta")];
                    t.Draft.Rows.Remove(r);
                    merged++;
                }
                else previous = r;
            }
        }
        return merged;
    }
    /// <summary>
    /// Adds a station copied from the finding's row, at distance 0 for NoZeroStation and at the
    /// hole depth otherwise; it throws "Changed" when that row can no longer be found.
    /// </summary>
    public static void RepairSurveyEnd(SondeoBatchSnapshot s, SondeoAuditFinding finding)
    {
        var t = s.Get(finding.Table) ?? throw new ArgumentException("MissingTable");
        var source = t.Row(finding.Row) ?? throw new ArgumentException("Changed");
        double depth = finding.Code == "NoZeroStation" ? 0 : SondeoBatchService.Depth(s, finding.HoleId);
        var row = t.Draft.NewRow();
        // Auto-increment and "id" columns are skipped so the new row gets its own key.
        foreach (var c in t.Schema.Where(c => !c.IsAutoIncrement && !c.Name.Equals("id", StringComparison.OrdinalIgnoreCase)))
            row[c.Name] = source[c.Name];
        row[t.Column("distancia")] = depth;
        t.Draft.Rows.Add(row);
    }
}
