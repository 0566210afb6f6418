/*
 * Imports drill holes into the collar, survey, assay, lithology and zone tables of the selected
 * source, and builds a matching preview. Preview reads the current rows of the requested holes and
 * the catalogue drafts, classifies each planned change as Add, Reuse, Reference, Update,
 * Unchanged, Delete or Blocked, and hashes those rows plus table fingerprints into one SHA-256
 * string. Save can recompute that preview and refuse to run if the hash differs. It then validates
 * input, snapshots the affected tables, writes catalogue entries, and inside one write transaction
 * re-reads the snapshot, assigns new hole ids and writes rows through one shared command.
 * References loads selected collars and their surveys.
 */
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Text;
using System.Text.Json;
using System.Security.Cryptography;
using RMFreeCore.Models;
using RMFreeCore.Data.Infrastructure;
using GarmeRen;
namespace RMFreeCore.Data.Factory;
/// <summary>Writes imported drill holes atomically into the existing tables.</summary>
public static class SondeoDatabaseImportService
{
    /// <summary>Opens and writes one import action.</summary>
    public static SondeoDatabaseImportResult Save(SondeoDataSourceContext source,
        SondeoDatabaseImportRequest input,CancellationToken token=default)
    {
        // The engine lives only for this call and is disposed after the overload below returns or
        // throws.
        using var e=SondeoInformationService.CreateEngine(source);
        return Save(e,source,input,token);
    }
    /// <summary>
    /// Builds an order-independent text stamp of a table: each row becomes its concatenated cell
    /// encodings, rows are sorted ordinally and joined by newlines. Bytes go to Base64 and doubles
    /// or floats use round-trip "R" formatting, so tiny numeric changes still alter the stamp.
    /// </summary>
    static string Fingerprint(DataTable data)=>string.Join('\n',data.Rows.Cast<DataRow>()
        .Select(r=>string.Concat(r.ItemArray.Select(v=>{string a=v is DBNull?"":v is byte[] b?
            Convert.ToBase64String(b):v is double d?d.ToString("R",CultureInfo.InvariantCulture):
            v is float f?f.ToString("R",CultureInfo.InvariantCulture):
            (Convert.ToString(v,CultureInfo.InvariantCulture)??"");
            // Each cell is written as N or V, then the text length, a colon and the text. For
            // example, a row (1, null, "ab") becomes "V1:1N0:V2:ab". The length prefix keeps
            // "a","bc" apart from "ab","c".
            return (v is DBNull?"N":"V")+a.Length+":"+a;}))).Order(StringComparer.Ordinal));
    /// <summary>Applies the snapshot selected in the preview.</summary>
    public static SondeoDatabaseImportResult Save(IDatabaseEngine e,SondeoDataSourceContext source,
        SondeoDatabaseImportRequest input,CancellationToken token=default)
    {
        // Uses the same engine, so the preview sees the same data Save is about to check. A
        // different hash gives "Changed", and any Blocked row stops the import.
        if(input.ExpectedPreviewFingerprint!=null){var current=Preview(e,source,input,token);
            if(current.Fingerprint!=input.ExpectedPreviewFingerprint)throw new
                ArgumentException("Changed");if(current.Rows.Any(r=>r.Action=="Blocked"))throw new
                ArgumentException("ImportPreviewBlocked");}
        // WriteSurvey alone counts as something to write; an empty hole list is always rejected.
        SondeoTableSetService.ValidateSelection(e,source);if(input.Holes.Count==0||
            (!input.WriteAssays&&!input.WriteLithology&&!input.WriteZones
            &&!input.WriteCollars&&!input.WriteSurvey))throw new ArgumentException("EmptyDatabaseImport");
        // Rejects blank names and NaN or infinite coordinates before anything is read.
        if(input.Holes.Any(h=>string.IsNullOrWhiteSpace(h.Name)||new[]{h.East,h.North,h.Elevation}
            .Any(v=>!double.IsFinite(v))))throw new ArgumentException("InvalidImportHoles");
        // Both input keys and trimmed names must be unique ignoring case. For example, "DH1" and "
        // dh1 " count as a duplicate.
        if(input.Holes.Select(h=>h.InputKey).Distinct(StringComparer.OrdinalIgnoreCase).Count()!=input.Holes.Count
            ||input.Holes.Select(h=>h.Name.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).Count()!=
            input.Holes.Count)throw new ArgumentException("InvalidImportHoles");
        // Table maps a configured name to the database's own spelling, ignoring case, or throws
        // MissingTable. The collar table defaults to "sondeos".
        var names=e.ListTableNames();string collar=Table(string.IsNullOrWhiteSpace(source.SondeosTable)?
            "sondeos":source.SondeosTable),i=e.EscapeIdentifier(collar);
        string Table(string n)=>names.FirstOrDefault(t=>t.Equals(n,StringComparison.OrdinalIgnoreCase))
            ??throw new ArgumentException("MissingTable");
        string Ident(string n)=>e.EscapeIdentifier(n);
        // Assay and lithology tables are resolved even when they are not written, so a missing one
        // still fails here. The zone table "intersecciones" is resolved only when zones are
        // written.
        string deviation=Table(string.IsNullOrWhiteSpace(source.DeviationsTable)?"angulos"
            :source.DeviationsTable),assays=Table(source.AssaysTable),lito=Table(source.LithologyTable);
        // scopeKeys caches each table's real idsondeo column name; originals holds the
        // pre-transaction snapshot per table, which is compared again inside the transaction.
        string? zone=input.WriteZones?Table("intersecciones"):null;var scopeKeys=new Dictionary<string,string>(
            StringComparer.OrdinalIgnoreCase);var originals=new Dictionary<string,DataTable>(StringComparer.OrdinalIgnoreCase);
        // The whole collar table is snapshotted, because new ids are derived from its maximum
        // idsondeo.
        var d=e.ExecuteQuery("SELECT * FROM "+i,null);originals[collar]=d;
        // Groups stored collars by trimmed name ignoring case; a null name groups under "".
        var byName=d.Rows.Cast<DataRow>().GroupBy(r=>(Convert.ToString(r["sondeo"])?.Trim()??""),
            StringComparer.OrdinalIgnoreCase).ToDictionary(g=>g.Key,g=>g.ToArray(),
            StringComparer.OrdinalIgnoreCase);
        foreach(var item in input.Holes)
        {
            // A name stored on more than one collar row cannot be matched to a single id.
            if(byName.TryGetValue(item.Name.Trim(),out var found)&&found.Length!=1)
                throw new ArgumentException("DuplicateName");
            // Only upsert mode puts the hole name into the message.
            if(!byName.ContainsKey(item.Name.Trim())&&!input.AllowNewHoles)throw new ArgumentException(input.UpsertRecords
                ?"MissingHole: "+item.Name.Trim():"MissingHole");
        }
        // Ids of holes that already exist; only these ids scope the reads of dependent tables.
        var existingIds=input.Holes.Where(h=>byName.ContainsKey(h.Name.Trim()))
            .Select(h=>Convert.ToInt32(byName[h.Name.Trim()][0]["idsondeo"]))
            .ToHashSet();
        // The execute delegate lets this same read run first through the engine and later through
        // the transaction command. The collar table is read whole; other tables are read only for
        // existing hole ids.
        DataTable Related(string table,Func<string,DataTable> execute)
        {
            if(table.Equals(collar,StringComparison.OrdinalIgnoreCase))return execute("SELECT * FROM "+Ident(table));
            // First throws if the table has no idsondeo column.
            if(!scopeKeys.TryGetValue(table,out var key))
                scopeKeys[table]=key=e.GetTableSchema(table).First(c=>c.Name.Equals("idsondeo",
                StringComparison.OrdinalIgnoreCase)).Name;
            DataTable? related=null;
            // Sorted ids go into IN lists of at most min(KeyBatchSize, 200). For example, 450 ids
            // with a batch size of 1000 give chunks of 200, 200 and 50, and later chunks are
            // merged into the first result.
            foreach(var values in existingIds.Order().Chunk(Math.Min(e.KeyBatchSize,200))){
                var loaded=execute("SELECT * FROM "+Ident(table)+" WHERE "+Ident(key)+
                    " IN ("+string.Join(",",values.Select(id=>id.ToString(CultureInfo.InvariantCulture)))+")");
                if(related==null)related=loaded;else foreach(DataRow r in loaded.Rows)related.ImportRow(r);}
            // With no existing ids, WHERE 1=0 still returns the table's columns with no rows.
            return related??execute("SELECT * FROM "+Ident(table)+" WHERE 1=0");
        }
        // The null zone entry is dropped, and tables that resolve to the same name are snapshotted
        // once.
        foreach(var table in new[]{deviation,assays,lito,zone}.Where(t=>t!=null).Distinct(StringComparer.OrdinalIgnoreCase))
            originals[table!]=Related(table!,sql=>e.ExecuteQuery(sql,null));
        var elementIds=new Dictionary<string,int>(StringComparer.OrdinalIgnoreCase);
        if(input.WriteAssays)
        {
            // The element catalogue is loaded and saved here, before the hole write transaction
            // below is opened.
            var cat=SondeoCatalogService.Load(e,source,SondeoCatalogKind.Elements,default);
            // Widens the catalogue name column to the longest trimmed element name; with no
            // elements the length is 0.
            SondeoCatalogService.EnsureImportNameCapacity(e,source.Deposit.TipoBd,cat,
                input.Elements.Select(f=>f.Name.Trim().Length).DefaultIfEmpty().Max(),token);
            foreach(var field in input.Elements)
            {
                // Matches existing elements by trimmed name ignoring case; two matching catalogue
                // rows give DuplicateName.
                var rows=cat.Draft.Rows.Cast<DataRow>().Where(r=>string.Equals(
                    Convert.ToString(r[cat.Name])?.Trim(),field.Name.Trim(),StringComparison.OrdinalIgnoreCase))
                    .ToArray();if(rows.Length>1)throw new ArgumentException("DuplicateName");
                // Reuses a matching element unchanged, including its unit and type; otherwise a
                // new catalogue row is added.
                DataRow item=rows.Length==1?rows[0]:cat.Add();
                if(rows.Length==0){item[cat.Name]=field.Name.Trim();
                    if(cat.Draft.Columns.Contains("unidad"))item["unidad"]=field.Unit.Trim();
                    // Records the value type for the new element id, double when Numeric,
                    // otherwise string.
                    cat.NewElementTypes[Convert.ToInt32(item[cat.Key])]=
                        field.Numeric?typeof(double):typeof(string);}
                // Two input elements sharing a Key are rejected; the map turns assay value keys
                // into catalogue ids.
                if(!elementIds.TryAdd(field.Key,Convert.ToInt32(item[cat.Key])))throw new ArgumentException("DuplicateName");
            }
            SondeoCatalogService.Save(e,source.Deposit.TipoBd,cat,token);
        }
        // Resolves lithology or zone categories to catalogue codes, adding missing entries with a
        // description and, for lithologies, a colour. The catalogue is saved before returning.
        Dictionary<string,int> Catalog(SondeoCatalogKind kind,IEnumerable<string> values)
        {
            var cat=SondeoCatalogService.Load(e,source,kind,default);
            var codes=new Dictionary<string,int>(StringComparer.OrdinalIgnoreCase);
            string[] distinct=values.Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
            // Colours are handled only for lithologies whose catalogue has a "color" column.
            bool colored=kind==SondeoCatalogKind.Lithologies&&cat.Draft.Columns.Contains("color");
            // Stored colours are OLE values; they are turned into ARGB so they compare with the
            // requested and palette colours.
            var usedColors=colored?cat.Draft.Rows.Cast<DataRow>().Where(r=>!r.IsNull("color"))
                .Select(r=>ColorTranslator.FromOle(Convert.ToInt32(r["color"])).ToArgb()).ToHashSet():new HashSet<int>();
            // The palette picks a colour for every distinct category while avoiding both stored
            // and requested colours.
            var palette=LithologyColorPalette.Assign(distinct,token,usedColors.Concat(input.LithologyColorsArgb.Values));
            foreach(string value in distinct)
            {
                // Blank or whitespace categories are rejected with NameRequired.
                if(string.IsNullOrWhiteSpace(value))throw new ArgumentException("NameRequired");
                var hits=cat.Draft.Rows.Cast<DataRow>().Where(r=>string.Equals(Convert.ToString(r[cat.Name])?.Trim(),
                    value.Trim(),StringComparison.OrdinalIgnoreCase)).ToArray();
                if(hits.Length>1)throw new ArgumentException("DuplicateName");
                DataRow row=hits.FirstOrDefault()??cat.Add();
                var descriptions=kind==SondeoCatalogKind.Lithologies?input.LithologyDescriptions:input.ZoneDescriptions;
                // Descriptions are written only on newly added rows, looked up by trimmed category
                // in the map for the catalogue kind.
                if(hits.Length==0&&cat.Draft.Columns.Contains("descripcion")&&descriptions.TryGetValue(value.Trim(),out var description))
                    row["descripcion"]=description;
                if(hits.Length==0&&colored)
                {
                    // A requested colour is used only if its opaque form is not taken yet;
                    // HashSet.Add returns false when it is, and the palette colour is used
                    // instead.
                    int argb=input.LithologyColorsArgb.TryGetValue(value.Trim(),out int requested)&&
                        usedColors.Add(requested|unchecked((int)0xFF000000))?requested:palette[value.Trim()];
                    // Marks the chosen colour as taken so a later category in this loop cannot
                    // reuse it.
                    usedColors.Add(argb|unchecked((int)0xFF000000));
                    // Stored back in OLE form, converted to whatever type the color column has.
                    row["color"]=Convert.ChangeType(ColorTranslator.ToOle(Color.FromArgb(argb)),
                        cat.Draft.Columns["color"]!.DataType,CultureInfo.InvariantCulture);
                }
                row[cat.Name]=value.Trim();
                // Codes are keyed by the category as submitted, but the dictionary ignores case
                // when the intervals look them up.
                codes[value]=Convert.ToInt32(row[cat.Key]);
            }
            SondeoCatalogService.Save(e,source.Deposit.TipoBd,cat,token);
            return codes;
        }
        // Categories are gathered across all holes so each catalogue is loaded and saved once.
        var litos=input.WriteLithology?Catalog(SondeoCatalogKind.Lithologies,
            input.Holes.SelectMany(h=>h.Lithology).Select(r=>r.Category)):new();
        var zoneCodes=input.WriteZones?Catalog(SondeoCatalogKind.Zones,
            input.Holes.SelectMany(h=>h.Zones).Select(r=>r.Category)):new();
        // parentKeys lists every table with an idsondeo column, and only when at least one hole is
        // new, so a new id can be placed above ids used anywhere in the database.
        var tables=originals.Keys.ToDictionary(n=>n,n=>e.GetTableSchema(n),StringComparer.OrdinalIgnoreCase);
        (string Name,RMFreeCore.Data.Infrastructure.DbColumnInfo? Key)[] parentKeys=
            input.Holes.Any(h=>!byName.ContainsKey(h.Name.Trim()))?e.ListTableNames().Select(n=>(Name:n,
            Key:e.GetTableSchema(n).FirstOrDefault(c=>c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase))))
            .Where(p=>p.Key!=null).ToArray():[];
        // Opens and immediately disposes a write transaction on each snapshot table before the
        // lasting one on the collar table is opened.
        foreach(string table in tables.Keys)using(e.BeginWriteTransaction(table)){}
        // All row writes go through this one transaction; Commit is called only after every hole
        // has been written.
        using var tx=e.BeginWriteTransaction(collar);
        // Assigned inside the try block; the local functions below capture it, so none of them may
        // run before that assignment.
        DatabaseWriteCommand cmd=null!;
        // Next value of a non-identity "id" column per table, seeded from MAX(id) inside the
        // transaction.
        var counters=new Dictionary<string,long>();

        // Clears parameters first, because the command is reused for every statement.
        DataTable Execute(string sql)
        {
            cmd.Parameters.Clear();cmd.CommandText=sql;using var reader=cmd.ExecuteReader();
            var table=new DataTable();table.Load(reader);return table;
        }
        // Parameter names follow the current count, so the third parameter of a statement is
        // "@p2". The value is converted and checked by ToFieldValue.
        string P(RMFreeCore.Data.Infrastructure.DbColumnInfo c,object? v)
        {
            string name="@p"+cmd.Parameters.Count;cmd.Parameters.Add(e.CreateFieldParameter(name,
                c,ToFieldValue(c,v)));return e.ParameterPlaceholder(name);
        }
        // Builds a parameterised INSERT from column-name keys matched ignoring case; an unknown
        // key gives MissingField.
        void Insert(string table,Dictionary<string,object?> values)
        {
            token.ThrowIfCancellationRequested();var schema=tables[table];cmd.Parameters.Clear();
            var mapped=new Dictionary<string,object?>(StringComparer.OrdinalIgnoreCase);
            foreach(var pair in values)
            {
                RMFreeCore.Data.Infrastructure.DbColumnInfo column=schema.FirstOrDefault(c=>
                    c.Name.Equals(pair.Key,StringComparison.OrdinalIgnoreCase))??throw new
                    ArgumentException("MissingField");mapped[column.Name]=pair.Value;
            }
            // Columns left unset get a value: a counted "id" gets the next counter, a non-nullable
            // bool gets false, and any other non-nullable column gives MissingRequiredField.
            // Nullable columns are left out.
            foreach(var column in schema.Where(c=>!c.IsAutoIncrement&&!c.IsReadOnly&&!mapped.ContainsKey(c.Name)))
            {
                if(column.Name.Equals("id",StringComparison.OrdinalIgnoreCase)&&
                   counters.ContainsKey(table))mapped[column.Name]=++counters[table];
                else if(!column.IsNullable)
                    mapped[column.Name]=column.DataType==typeof(bool)?false:
                        throw new ArgumentException("MissingRequiredField");
            }
            // The collar idsondeo is written even when it is an identity column, so the ids chosen
            // in this method are the ones stored.
            var columns=schema.Where(c=>(!c.IsAutoIncrement&&!c.IsReadOnly)
                ||(table==collar&&c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase))
                ).Where(c=>mapped.ContainsKey(c.Name)).ToArray();
            // PostgreSQL needs OVERRIDING SYSTEM VALUE to accept an explicit value for an identity
            // column.
            cmd.CommandText="INSERT INTO "+e.EscapeIdentifier(table)+" ("+string.Join(",",
                columns.Select(c=>e.EscapeIdentifier(c.Name)))+") "+
                (source.Deposit.TipoBd==BlockDatabaseType.PostgreSql&&columns.Any(c=>c.IsAutoIncrement)
                    ?"OVERRIDING SYSTEM VALUE ":"")+"VALUES ("+
                string.Join(",",columns.Select(c=>P(c,mapped[c.Name])))+")";
            // Any affected-row count other than one is treated as a concurrent change.
            if(cmd.ExecuteNonQuery()!=1)throw new ArgumentException("Changed");
        }
        // Counts rows matching the key columns. None inserts the row, more than one gives
        // DuplicateImportRecord, and exactly one updates the non-key columns.
        void Upsert(string table,Dictionary<string,object?> data,string[] keys)
        {
            cmd.Parameters.Clear();var schema=tables[table];
            // where() adds new parameters on every call, so it is rebuilt after each Clear to
            // match the command that uses it.
            string where()=>string.Join(" AND ",keys.Select(k=>{var c=schema.First(x=>
                x.Name.Equals(k,StringComparison.OrdinalIgnoreCase));return Ident(c.Name)+"="+P(c,data[k]);}));
            cmd.CommandText="SELECT COUNT(*) FROM "+Ident(table)+" WHERE "+where();
            long count;
            using(var reader=cmd.ExecuteReader()){reader.Read();
                count=Convert.ToInt64(reader.GetValue(0));}
            if(count>1)throw new ArgumentException("DuplicateImportRecord");if(count==0){Insert(table,data);return;}
            // The SET parameters are added before where() is appended, so their names come first.
            cmd.Parameters.Clear();string[] updates=data.Where(v=>!keys.Contains(v.Key,
                StringComparer.OrdinalIgnoreCase)).Select(v=>{var c=schema.First(x=>
                x.Name.Equals(v.Key,StringComparison.OrdinalIgnoreCase));return Ident(c.Name)+"="+P(c,v.Value);}).ToArray();
            // When all supplied columns are keys, the existing row is left as is.
            if(updates.Length==0)return;
            cmd.CommandText="UPDATE "+Ident(table)+" SET "+string.Join(",",updates)+" WHERE "+where();cmd.ExecuteNonQuery();
        }
        // Writes one kind of interval for one hole. overlap is true for assays and lithology and
        // false for zones, where one depth range may hold several zones.
        void Interval(string table,IEnumerable<(double From,double To,Dictionary<string,object?> Key)> values,
            bool overlap,int id)
        {
            // Depths pass through the column type first, so the checks below see the values as
            // they will be stored.
            var fromField=tables[table].First(c=>c.Name.Equals("desde",StringComparison.OrdinalIgnoreCase));
            var toField=tables[table].First(c=>c.Name.Equals("hasta",StringComparison.OrdinalIgnoreCase));
            (double From,double To,Dictionary<string,object?> Key)[] prefix=values.Select(r=>
                (From:Convert.ToDouble(ToFieldValue(fromField,r.From)),To:Convert.ToDouble(ToFieldValue(toField,r.To)),r.Key))
                .OrderBy(r=>r.From).ToArray();
            // Highest end depth seen so far among the sorted intervals.
            var previous=double.NegativeInfinity;
            // Replace mode without upsert deletes every stored row of this hole in the table, even
            // for a new hole.
            if(input.ReplaceIntervals&&!input.UpsertRecords)
            {
                cmd.Parameters.Clear();var field=tables[table].First(c=>
                    c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase));
                cmd.CommandText="DELETE FROM "+Ident(table)+" WHERE "+Ident(field.Name)+"="+P(field,id);
                cmd.ExecuteNonQuery();
            }
            else if(overlap)
            {
                // Compares against the snapshot rows of this hole with half-open ranges. For
                // example, stored 10–20 and new 20–30 pass, but new 15–25 gives ImportOverlap. In
                // upsert mode an exact same from/to pair is allowed and is updated instead.
                foreach(DataRow old in originals[table].Rows)
                    if(Convert.ToInt32(old["idsondeo"])==id)
                        foreach(var x in prefix)if(x.From<Convert.ToDouble(old["hasta"])
                            &&x.To>Convert.ToDouble(old["desde"])&&(!input.UpsertRecords
                            ||x.From!=Convert.ToDouble(old["desde"])||x.To!=Convert.ToDouble(old["hasta"])))throw new ArgumentException("ImportOverlap");
            }
            foreach(var x in prefix)
            {
                // Each interval needs finite depths, From at least 0 and To greater than From.
                // With the overlap check, sorted input may not start before the previous end,
                // within 1e-9. For example, 0–5 then 4.9–8 fails, while 0–5 then 5–8 passes.
                if(!double.IsFinite(x.From)||!double.IsFinite(x.To)||x.From<0||x.To<=x.From||(overlap&&
                    x.From<previous-1e-9))throw new ArgumentException("ImportOverlap");previous=Math.Max(previous,x.To);
                // Key entries such as the element or catalogue column come first; idsondeo, desde
                // and hasta are added on top.
                var row=new Dictionary<string,object?>(x.Key,StringComparer.OrdinalIgnoreCase)
                    {{"idsondeo",id},{"desde",x.From},{"hasta",x.To}};
                // Upsert keys are hole and depth range; zones also key on idzona.
                if(input.UpsertRecords)Upsert(table,row,overlap?["idsondeo","desde","hasta"]:
                    ["idsondeo","desde","hasta","idzona"]);else Insert(table,row);
            }
        }
        try
        {
            cmd=tx.CreateCommand(token);
            // The snapshot load has finished. Rediscover physical schemas under the
            // shared database write lock and reject any changed selected table.
            foreach(var pair in originals)
            {
                // Re-reads each snapshot table through the transaction command. A newly added
                // column is tolerated only when every row leaves it null, and it is dropped before
                // comparing.
                DataTable current=Related(pair.Key,Execute);
                foreach(DataColumn added in current.Columns.Cast<DataColumn>().Where(c=>
                    !pair.Value.Columns.Contains(c.ColumnName)).ToArray()){if(current.Rows.Cast<DataRow>().Any(r=>
                    !r.IsNull(added)))throw new ArgumentException("Changed");current.Columns.Remove(added);}
                // A changed, added or removed row or value makes the fingerprints differ and
                // aborts the import.
                if(Fingerprint(current)!=Fingerprint(pair.Value))throw new ArgumentException("Changed");
            }
            // Only tables with a non-identity "id" column get a counter; an empty table starts at
            // 0, so the first insert gets 1.
            foreach(var pair in tables)
            {
                var field=pair.Value.FirstOrDefault(c=>c.Name.Equals("id",StringComparison.OrdinalIgnoreCase)&&!c.IsAutoIncrement);
                if(field!=null){var m=Execute("SELECT MAX("+Ident(field.Name)+") AS m FROM "+Ident(pair.Key));
                    counters[pair.Key]=m.Rows[0].IsNull(0)?0:Convert.ToInt64(m.Rows[0][0]);}
            }
            // New hole ids start above the largest collar id in the snapshot, or above 0 for an
            // empty table.
            long maximum=d.Rows.Cast<DataRow>().Select(r=>Convert.ToInt64(r["idsondeo"])).DefaultIfEmpty(0).Max();
            // Determine all new identities before touching their dependent tables.
            foreach(var item in parentKeys)
            {
                // Raises the start past every table holding idsondeo. For example, collar max 40
                // and assay max 57 give the first new hole id 58.
                var m=Execute("SELECT MAX("+Ident(item.Key!.Name)+") AS m FROM "+Ident(item.Name));
                if(!m.Rows[0].IsNull(0))maximum=Math.Max(maximum,Convert.ToInt64(m.Rows[0][0]));
            }
            var counterValues=new Dictionary<string,int>(StringComparer.OrdinalIgnoreCase);
            int assayCount=0,lithologyCount=0,zoneCount=0;
            foreach(var h in input.Holes)
            {
                token.ThrowIfCancellationRequested();
                bool found=byName.TryGetValue(h.Name.Trim(),out var old);
                // checked makes an id beyond the int range throw OverflowException instead of
                // wrapping.
                int id=found?Convert.ToInt32(old![0]["idsondeo"]):
                    checked((int)++maximum);counterValues[h.InputKey]=id;
                if(!found)
                {
                    // Upsert mode only creates holes that carry collar data.
                    if(input.UpsertRecords&&!h.HasCollar)throw new ArgumentException("MissingHole: "+h.Name);
                    Insert(collar,new(StringComparer.OrdinalIgnoreCase){{"idsondeo",id},
                        {"sondeo",h.Name.Trim()},{"este",h.East},{"norte",h.North},{"elevacion",h.Elevation},
                        {"plan",h.Planned},{"control",h.GradeControl}});
                    // In insert mode the collar and survey geometry are checked when the hole has
                    // stations, when collars are not written, or when the hole has any intervals.
                    if(!input.UpsertRecords&&(h.Survey.Count>0||!input.WriteCollars||
                        h.Assays.Count+h.Lithology.Count+h.Zones.Count>0))
                        SondeoSurveyEditService.Validate(new SondeoCollarPosition(h.East,h.North,h.Elevation),
                            h.Survey.Select(s=>new SondeoSurveyStation(null,s.Depth,s.Azimuth,s.Dip)).ToList());
                    // The filter is the same for every station: upsert mode inserts no stations
                    // here. Insert mode writes stations only for new holes, in depth order.
                    foreach(var x in h.Survey.Where(s=>!input.UpsertRecords).OrderBy(s=>s.Depth))
                        Insert(deviation,new(){{"idsondeo",id},{"distancia",x.Depth},
                            {"direccion",x.Azimuth},{"inclinacion",x.Dip}});
                }
                if(input.UpsertRecords)
                {
                    // Only coordinates are updated; the name and the plan and control flags of an
                    // existing collar stay as stored.
                    if(found&&input.WriteCollars&&h.HasCollar)Upsert(collar,new(){{"idsondeo",id},
                        {"este",h.East},{"norte",h.North},{"elevacion",h.Elevation}},["idsondeo"]);
                    if(input.WriteSurvey)foreach(var x in h.Survey){
                        // Depth must be at least 0, azimuth must be in [0, 360) and dip in [-90,
                        // 90]. For example, azimuth 360 is rejected.
                        if(!double.IsFinite(x.Depth)||x.Depth<0||!double.IsFinite(x.Azimuth)||x.Azimuth<0||
                            x.Azimuth>=360||!double.IsFinite(x.Dip)||x.Dip<-90||x.Dip>90)
                            throw new ArgumentException("InvalidImportHoles");
                        // Keyed by hole and distance, so a station at an existing depth is updated
                        // in place.
                        Upsert(deviation,new(){{"idsondeo",id},
                            {"distancia",x.Depth},{"direccion",x.Azimuth},{"inclinacion",x.Dip}},
                            ["idsondeo","distancia"]);}
                }
                if(input.WriteAssays&&h.Assays.Count>0)
                {
                    // Element keys become column names; an element with id 7 writes to "elemento
                    // 7". A key not in elementIds throws.
                    Interval(assays,h.Assays.Select(r=>(r.From,r.To,r.Values.ToDictionary(v=>
                        "elemento "+elementIds[v.Key],v=>v.Value))),
                        true,id);
                    // Counts the submitted intervals, whether they were inserted or updated.
                    assayCount+=h.Assays.Count;
                }
                if(input.WriteLithology&&h.Lithology.Count>0)
                {
                    Interval(lito,h.Lithology.Select(r=>(r.From,r.To,new
                        Dictionary<string,object?>{{"idlito",litos[r.Category]}})),true,id);
                    lithologyCount+=h.Lithology.Count;
                }
                if(input.WriteZones&&h.Zones.Count>0)
                {
                    Interval(zone!,h.Zones.Select(r=>(r.From,r.To,new
                        Dictionary<string,object?>{{"idzona",zoneCodes[r.Category]}})),false,id);
                    zoneCount+=h.Zones.Count;
                }
            }
            // Runs only for PostgreSQL imports that inserted at least one new hole.
            if(source.Deposit.TipoBd==RMFreeCore.Models.BlockDatabaseType.PostgreSql&&input.Holes.Any(h=>!byName.ContainsKey(h.Name.Trim())))
            {
                // Explicitly inserted ids bypass the serial; move the sequence past them.
                if(tables[collar].Any(c=>c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase)
                    &&c.IsAutoIncrement))
                {
                    cmd.Parameters.Clear();cmd.Parameters.Add(e.CreateParameter("@t",Ident(collar)));
                    cmd.Parameters.Add(e.CreateParameter("@c",tables[collar].First(c=>
                        c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase)).Name));
                    // Sets the sequence to the larger of the table's MAX(idsondeo) and its next
                    // value. For example, max 58 and next 41 set it to 58, so the next serial id
                    // is 59.
                    cmd.CommandText="SELECT setval(pg_get_serial_sequence(@t,@c),GREATEST(COALESCE((SELECT MAX("+
                        Ident("idsondeo")+") FROM "+Ident(collar)+"),0),nextval(pg_get_serial_sequence(@t,@c))),true)";
                    // Reads the result to the end so the command completes before it is reused.
                    using var reader=cmd.ExecuteReader();while(reader.Read()){}
                }
            }
            // This is the last cancellation check; once Commit starts, cancellation no longer
            // applies.
            token.ThrowIfCancellationRequested();tx.Commit();
            // HoleIds covers every input hole, whether it was reused or new.
            return new(counterValues,elementIds,assayCount,lithologyCount,zoneCount);
        }
        finally{cmd?.Dispose();}
    }
    /// <summary>Loads the collars and, unless only collars are requested, the surveys of the requested holes.</summary>
    public static DataSet References(SondeoDataSourceContext source,IEnumerable<string> keys,
        CancellationToken token=default,bool collarsOnly=false)
    {
        // Unlike Save, the collar table name is used as configured, without matching its case
        // against the database.
        using var e=SondeoInformationService.CreateEngine(source);
        var result=new DataSet();
        var table=e.ExecuteQuery("SELECT * FROM "+e.EscapeIdentifier(string.IsNullOrWhiteSpace(source.SondeosTable)
            ?"sondeos":source.SondeosTable),null);
        // A key matches either a collar name ignoring case (not trimmed) or its id as invariant
        // text; for example "12" selects the hole with idsondeo 12.
        var wanted=keys.ToHashSet(StringComparer.OrdinalIgnoreCase);var filtered=table.Clone();
        var ids=new HashSet<int>();
        foreach(DataRow r in table.Rows)
        {
            token.ThrowIfCancellationRequested();var name=Convert.ToString(r["sondeo"])??"";
            var key=Convert.ToString(r["idsondeo"],CultureInfo.InvariantCulture)??"";
            if(wanted.Contains(name)||wanted.Contains(key)){filtered.ImportRow(r);ids.Add(Convert.ToInt32(r["idsondeo"]));}
        }
        // collarsOnly returns before the empty check, so no match gives an empty Collar table
        // instead of an error.
        filtered.TableName="Collar";result.Tables.Add(filtered);if(collarsOnly)return result;
        if(ids.Count==0)throw new ArgumentException("MissingHole");
        // The survey comes from a copy of the batch snapshot's original table; with no survey
        // table an empty Survey table is returned.
        var snapshot=SondeoBatchService.Load(e,source,ids,false,default);
        var survey=snapshot.Get(snapshot.SurveyName)?.Original.Copy()??new DataTable();
        survey.TableName="Survey";result.Tables.Add(survey);
        return result;
    }
    /// <summary>Builds the database write preview.</summary>
    public static SondeoDatabaseImportPreview Preview(SondeoDataSourceContext source,
        SondeoDatabaseImportRequest input,CancellationToken token=default)
    {
        using var e=SondeoInformationService.CreateEngine(source);
        return Preview(e,source,input,token);
    }
    /// <summary>Builds a side-effect-free preview using a connection bound to this invocation.</summary>
    public static SondeoDatabaseImportPreview Preview(IDatabaseEngine e,
        SondeoDataSourceContext source,SondeoDatabaseImportRequest input,CancellationToken token=default)
    {
        var rows=new List<SondeoImportPreviewRow>();
        // Validates the same table selection as Save so both see the same configuration.
        SondeoTableSetService.ValidateSelection(e,source);
        var table=e.ExecuteQuery("SELECT * FROM "+e.EscapeIdentifier(string.IsNullOrWhiteSpace(source.SondeosTable)
            ?"sondeos":source.SondeosTable),null);
        // Format turns a null name into "∅" before trimming.
        var names=table.Rows.Cast<DataRow>().GroupBy(r=>Format(r["sondeo"]).Trim(),
            StringComparer.OrdinalIgnoreCase).ToDictionary(g=>g.Key,g=>g.ToArray(),
            StringComparer.OrdinalIgnoreCase);
        // Collects ids from every collar matching each name, including duplicated names.
        int[] existingIds=input.Holes.Where(h=>names.ContainsKey(h.Name.Trim()))
            .SelectMany(h=>names[h.Name.Trim()]).Select(r=>Convert.ToInt32(r["idsondeo"])).Distinct().ToArray();
        // Reads the rows of the matched holes in IN batches of at most min(200, KeyBatchSize), or
        // an empty table with the columns when there are none.
        DataTable Load(string table) { DataTable? result=null;
            foreach(var chunk in existingIds.Chunk(Math.Min(200,e.KeyBatchSize)))
            {
                token.ThrowIfCancellationRequested();
                var part=e.ExecuteQuery("SELECT * FROM "+e.EscapeIdentifier(table)+" WHERE "+
                    e.EscapeIdentifier("idsondeo")+" IN ("+
                   string.Join(',',chunk)+")",null);
                if(result==null)result=part;else foreach(DataRow r in part.Rows)result.ImportRow(r);
            }
            return result??e.ExecuteQuery("SELECT * FROM "+e.EscapeIdentifier(table)+" WHERE 1=0",null); }
        Dictionary<string,DataTable> tables=new();
        // Survey rows are read when surveys are upserted, or in insert mode when any hole has
        // stations.
        if(input.WriteSurvey||(!input.UpsertRecords&&input.Holes.Any(h=>h.Survey.Count>0)))
            tables["Survey"]=Load(string.IsNullOrWhiteSpace(source.DeviationsTable)?"angulos":source.DeviationsTable);
        if(input.WriteAssays)tables["Assays"]=Load(source.AssaysTable);
        if(input.WriteLithology)tables["Lithology"]=Load(source.LithologyTable);
        if(input.WriteZones)tables["Zones"]=Load("intersecciones");
        // Stamps cover the collar table and each loaded table in key order; each catalogue adds
        // its own stamp when Catalog runs.
        var stamps=new List<string>{Fingerprint(table)};
        stamps.AddRange(tables.OrderBy(p=>p.Key).Select(p=>p.Key+Fingerprint(p.Value)));
        // Plan element and catalogue creation before data rows.
        Dictionary<string,int> Catalog(SondeoCatalogKind kind,IEnumerable<(string Name,string Unit,bool? Numeric)> incoming)
        {
            // Reads the catalogue only; nothing is added or saved during the preview.
            var cat=SondeoCatalogService.Load(e,source,kind,default);stamps.Add(cat.TableName+
                Fingerprint(cat.Draft));var result=new Dictionary<string,int>(StringComparer.OrdinalIgnoreCase);
            foreach(var x in incoming.Distinct())
            {
                token.ThrowIfCancellationRequested();
                string name=x.Name.Trim();var hits=cat.Draft.Rows.Cast<DataRow>().Where(r=>
                    Format(r[cat.Name]).Trim().Equals(name,StringComparison.OrdinalIgnoreCase)).ToArray();
                // More than one stored match blocks, one match is reused and its id recorded, and
                // no match plans an Add.
                string action=hits.Length>1?"Blocked":hits.Length==1?"Reuse":"Add",detail=hits.Length==1?
                    "ID="+Format(hits[0][cat.Key])+"; "+name:"",issue="";
                if(hits.Length==1)
                {
                    int id=Convert.ToInt32(hits[0][cat.Key]);result[name]=id;
                    if(kind==SondeoCatalogKind.Elements)
                    {
                        // Shows the stored unit and, when the assay table already has the element
                        // column, that column's type.
                        string unit=cat.Draft.Columns.Contains("unidad")?
                            Convert.ToString(hits[0]["unidad"])??"":"";detail+="; "+unit;
                        var existingColumn=e.GetTableSchema(source.AssaysTable).FirstOrDefault(c=>
                            c.Name.Equals("elemento "+id,StringComparison.OrdinalIgnoreCase));
                        if(existingColumn!=null)detail+="; "+existingColumn.DataType.Name;
                        // A different given unit blocks. A missing unit against a stored one only
                        // flags ExistingUnit. Only a non-numeric element against a non-string
                        // column blocks on type.
                        if(x.Unit.Trim().Length>0&&!string.Equals(unit.Trim(),x.Unit.Trim(),StringComparison.OrdinalIgnoreCase))
                        {
                            action="Blocked";issue="UnitMismatch";
                        }
                        else if(x.Unit.Trim().Length==0&&unit.Trim().Length>0)issue="ExistingUnit";
                        else if(x.Numeric==false&&existingColumn!=null&&existingColumn.DataType!=typeof(string))
                        {
                            action="Blocked";issue="TypeMismatch";
                        }
                    }
                }
                // The planned value for elements lists name, unit and Double or String.
                rows.Add(new(kind==SondeoCatalogKind.Elements?"Elements":kind==SondeoCatalogKind.Zones?
                    "ZoneCatalog":"LithologyCatalog","",name,action,detail,name+(kind==SondeoCatalogKind.Elements?"; "+
                    x.Unit+"; "+(x.Numeric==true?"Double":"String"):""),issue));
            }
            return result;
        }
        var elements=input.WriteAssays?Catalog(SondeoCatalogKind.Elements,
            input.Elements.Select(f=>(f.Name,f.Unit,(bool?)f.Numeric))):new();
        var lithologies=input.WriteLithology?Catalog(SondeoCatalogKind.Lithologies,
            input.Holes.SelectMany(h=>h.Lithology).Select(r=>(r.Category,"",(bool?)null))):new();
        var zones=input.WriteZones?Catalog(SondeoCatalogKind.Zones,
            input.Holes.SelectMany(h=>h.Zones).Select(r=>(r.Category,"",(bool?)null))):new();
        foreach(var h in input.Holes)
        {
            token.ThrowIfCancellationRequested();
            var matches=names.GetValueOrDefault(h.Name.Trim())??[];
            var collar=matches.FirstOrDefault();
            int? id=collar==null?null:Convert.ToInt32(collar["idsondeo"]);
            var collarValues=new Dictionary<string,object?>(StringComparer.OrdinalIgnoreCase)
                {{"este",h.East},{"norte",h.North},{"elevacion",h.Elevation}};
            // More than one collar match blocks. An existing hole is Reference unless upsert mode
            // writes its collar; then it is Unchanged or Update by comparing the three
            // coordinates. A new hole is Add only if new holes are allowed and, in upsert mode, it
            // has collar data; otherwise it is Blocked.
            string action=matches.Length<=1&&(collar!=null||
                (input.AllowNewHoles&&(!input.UpsertRecords||h.HasCollar)))?
                collar!=null?!input.WriteCollars||!input.UpsertRecords||!h.HasCollar?"Reference":
                    collarValues.All(p=>Same(collar[p.Key],p.Value))?"Unchanged":"Update":"Add":"Blocked";
            // Current values are shown only for an existing collar; the planned value is blank for
            // Reference.
            rows.Add(new("Collar",h.Name,h.InputKey,action,collar==null?"":
                Join(collarValues.Select(p=>new KeyValuePair<string,object?>(p.Key,collar[p.Key]))),
                action=="Reference"?"":Join(collarValues),action=="Reference"?"ReferenceOnly":""));
            // Stations are keyed by distance, matching the upsert key Save uses for surveys.
            if(input.WriteSurvey||(!input.UpsertRecords&&id==null))foreach(var s in h.Survey)
                Add("Survey",Format(s.Depth),new Dictionary<string,object?>{{"distancia",s.Depth},
                {"direccion",s.Azimuth},{"inclinacion",s.Dip}},new Dictionary<string,
                object?>{{"distancia",s.Depth}},false);
            void Add(string kind,string key,Dictionary<string,object?>values,Dictionary<string,object?>keys,
                bool overlap=false)
            {
                var data=tables[kind];
                // A stored row matches when it belongs to the hole and every key column exists and
                // compares equal through Same; a new hole has no matches.
                var found=id==null?Array.Empty<DataRow>():data.Rows.Cast<DataRow>().Where(r=>
                    Convert.ToInt32(r["idsondeo"])==id&&keys.All(p=>data.Columns.Contains(p.Key)
                    &&Same(r[p.Key],p.Value))).ToArray();
                // In insert mode every row is Add. In upsert mode several matches block, and one
                // match is Unchanged or Update by comparing all planned values.
                string a=found.Length>1&&input.UpsertRecords?"Blocked":input.UpsertRecords&&found.Length==1?
                    values.All(p=>data.Columns.Contains(p.Key)&&Same(found[0][p.Key],p.Value))?"Unchanged":"Update":"Add";
                // Overlap rows use the same half-open test as Save. They are skipped in pure
                // replace mode, and in upsert mode an exact key match is not a conflict.
                var existing=overlap&&id!=null&&(!input.ReplaceIntervals||input.UpsertRecords)
                    ?data.Rows.Cast<DataRow>().Where(r=>Convert.ToInt32(r["idsondeo"])==id&&
                    Convert.ToDouble(r["desde"])<Convert.ToDouble(keys["hasta"])&&Convert.ToDouble(r["hasta"])>
                    Convert.ToDouble(keys["desde"])&&(!input.UpsertRecords||!keys.All(k=>Same(r[k.Key],k.Value)))).ToArray():[];
                if(existing.Length>0)a="Blocked";
                // Shows the matched row's current values or, failing that, the conflicting stored
                // ranges.
                var current=found.Length==1?Join(values.Select(p=>new KeyValuePair<string,object?>(p.Key,
                    data.Columns.Contains(p.Key)?found[0][p.Key]:null))):
                    string.Join(" | ",existing.Select(r=>Format(r["desde"])+" – "+Format(r["hasta"])));
                rows.Add(new(kind,h.Name,key,a,current,Join(values),a=="Blocked"?"RecordConflict":""));
            }
            void Data(string kind,IEnumerable<SondeoImportInterval> data,Dictionary<string,int> catalog,string field)
            {
                foreach(var r in data)
                {
                    var keys=new Dictionary<string,object?>{{"desde",r.From},{"hasta",r.To}};
                    // A zone category missing from the catalogue gets int.MinValue so it cannot
                    // match a stored zone.
                    if(kind=="Zones")keys[field]=catalog.GetValueOrDefault(r.Category.Trim(),int.MinValue);
                    var values=new Dictionary<string,object?>(keys);
                    // A category that is still to be added has no code yet, so its name is shown
                    // in place of the code.
                    values[field]=catalog.TryGetValue(r.Category.Trim(),out int catalogCode)?catalogCode:r.Category;
                    // Keys use round-trip formatting, for example "10 – 12.5; Granite"; zones skip
                    // the overlap test.
                    Add(kind,$"{r.From:R} – {r.To:R}; {r.Category}",values,keys,kind!="Zones");
                }
            }
            if(input.WriteLithology)Data("Lithology",h.Lithology,lithologies,"idlito");
            if(input.WriteZones)Data("Zones",h.Zones,zones,"idzona");
            if(input.WriteAssays)foreach(var r in h.Assays)
            {
                var values=new Dictionary<string,object?>{{"desde",r.From},{"hasta",r.To}};
                foreach(var v in r.Values)
                {
                    var element=input.Elements.First(f=>f.Key==v.Key);
                    // An element still to be added has no column yet; its values are shown under
                    // "+ <name>", a name no stored column has, so the row cannot compare as
                    // Unchanged.
                    values[elements.TryGetValue(element.Name.Trim(),out int code)?"elemento "+code:"+ "+element.Name]=v.Value;
                }
                Add("Assays",$"{r.From:R} – {r.To:R}",values,new(){{"desde",r.From},{"hasta",r.To}},true);
            }
            // Replace mode lists every stored interval of the hole as a Delete for each kind that
            // has input intervals.
            if(input.ReplaceIntervals&&!input.UpsertRecords&&id!=null)
                foreach(var pair in tables.Where(t=>t.Key!="Survey"&&(t.Key=="Assays"?h.Assays.Count:
                    t.Key=="Lithology"?h.Lithology.Count:h.Zones.Count)>0))
                    foreach(DataRow r in pair.Value.Rows.Cast<DataRow>().Where(r=>Convert.ToInt32(r["idsondeo"])==id))
                        rows.Add(new(pair.Key,h.Name,"","Delete",Join(r.Table.Columns.Cast<DataColumn>()
                            .Select(c=>new KeyValuePair<string,object?>(c.ColumnName,r[c]))),"",""));
        }
        // Hashes the JSON of all preview rows and then the stamps, so a change in either the plan
        // or the stored data changes the hex string Save compares.
        string fp=Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(
            JsonSerializer.Serialize(rows)+JsonSerializer.Serialize(stamps))));
        return new(rows,fp);
    }
    internal static object? ToFieldValue(RMFreeCore.Data.Infrastructure.DbColumnInfo c,object? value)
    {
        // Null and DBNull become null; string columns take invariant text; other types use
        // ChangeType, so 12.5 into an int column becomes 12, with ties rounding to even.
        object? converted=value==null||value is DBNull?null:c.DataType==typeof(string)?
            Convert.ToString(value,CultureInfo.InvariantCulture)??"":
            System.Convert.ChangeType(value,c.DataType,CultureInfo.InvariantCulture);
        // The converted value is validated against the column before it is returned; null is
        // returned as DBNull.Value for parameters.
        RMFreeCore.Data.Infrastructure.DatabaseFieldValue.Validate(c,converted);return converted??DBNull.Value;
    }
    /// <summary>
    /// Null and DBNull show as "∅" so they stand apart from an empty string.
    /// </summary>
    internal static string Format(object? value)=>value==null||value is DBNull?"∅":
        Convert.ToString(value,CultureInfo.InvariantCulture)??"";
    internal static string Join(IEnumerable<KeyValuePair<string,object?>>values)=>
        string.Join("; ",values.Select(v=>v.Key+"="+Format(v.Value)));
    /// <summary>
    /// Converts b to a's type before comparing, so an int 5 and a double 5.0 are equal. Two nulls
    /// are equal; a null and a value are not.
    /// </summary>
    internal static bool Same(object? a,object? b)
    {
        if(a==null||a is DBNull)return b==null||b is DBNull;if(b==null||b is DBNull)return false;
        // A failed conversion, such as "abc" against a double, counts as different instead of
        // throwing.
        try{return Equals(a,Convert.ChangeType(b,a.GetType(),CultureInfo.InvariantCulture));}catch{return false;}
    }
}
