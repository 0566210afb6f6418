/*
 * Loads the rows of the selected drill holes from each table that has an idsondeo column into a
 * snapshot. For each table the snapshot keeps an untouched Original and an editable Draft, whose
 * token column points back at Original rows. SetProperties and Delete change only the Drafts. Save
 * checks the Drafts, re-reads every table through one write transaction to confirm nothing moved
 * from Original, and then turns the differences into DELETE, UPDATE and INSERT statements. Catalog
 * tables read at load time feed the choice lists and element columns, and the depth helpers scan
 * the Drafts for the deepest value per hole.
 */
using System.Data;
using System.Globalization;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

/// <summary>Frozen typed workspace for Batch DDH associated tables and values.</summary>
public static class SondeoBatchService
{
    /// <summary>
    /// Opens an engine for the source and disposes it once the overload below has built the
    /// snapshot.
    /// </summary>
    public static SondeoBatchSnapshot Load(SondeoDataSourceContext source, IEnumerable<int> ids, bool allAssociated = false, CancellationToken token = default)
    {
        using var e=SondeoInformationService.CreateEngine(source);return Load(e,source,ids,allAssociated,token);
    }
    public static SondeoBatchSnapshot Load(IDatabaseEngine e, SondeoDataSourceContext source, IEnumerable<int> ids, bool allAssociated = false, CancellationToken token = default)
    {
        // The id set drops duplicates, and an empty selection fails before any table is listed.
        // The snapshot keeps its own Clone of the source.
        var s=new SondeoBatchSnapshot{Source=source.Clone(),Ids=ids.ToHashSet(),AllAssociated=allAssociated};if(s.Ids.Count==0)throw new ArgumentException("EmptySelection");
        var tables=e.ListTableNames();
        // Core tables are always candidates, and other tables are taken only when allAssociated is
        // set. Either way, a table is kept only if its schema has an idsondeo column.
        var known=new[]{s.CollarName,s.SurveyName,s.SamplesName,s.LithologyName,"intersecciones","sondeos_grupos"};
        foreach(var name in tables)
        {
            token.ThrowIfCancellationRequested();
            if(known.Contains(name,StringComparer.OrdinalIgnoreCase)||allAssociated)
            {
                var schema=e.GetTableSchema(name);
                if(schema.Any(c=>c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase)))
                {
                    var original=Read(e,name,schema,s.Ids,null,token);
                    // Add the internal handle only after reading. The draft can be
                    // freely reordered/filtered; a missing handle is an insertion.
                    if(original.Columns.Contains(SondeoBatchTable.Token))throw new ArgumentException("InvalidSchema");
                    // The draft drops constraints and relaxes each column so the editor can add
                    // rows with empty keys or clear values without DataTable rejecting them. Save
                    // validates values later through Typed.
                    var draft=original.Copy();draft.Constraints.Clear();
                    foreach(DataColumn col in draft.Columns){col.ReadOnly=false;col.AutoIncrement=false;col.AllowDBNull=true;}
                    draft.Columns.Add(SondeoBatchTable.Token,typeof(int));
                    // Stores each row's index in Original, so a draft row can be reordered or
                    // filtered and still be matched. A row whose token is null is written
                    // as an insertion.
                    for(var i=0;i<draft.Rows.Count;i++)draft.Rows[i][SondeoBatchTable.Token]=i;
                    s.Tables.Add(name,new SondeoBatchTable{Name=name,Schema=schema,Original=original,Draft=draft});
                }
            }
        }
        // The collar must hold exactly one row per selected id. For ids {4,7}, collar rows 4 and 7
        // pass, but rows 4 and 4, rows 4, 7 and 7, or a missing hole each fail.
        if(!s.Tables.ContainsKey(s.CollarName)||s.Collar.Original.Rows.Cast<DataRow>().Select(r=>Convert.ToInt32(r[s.Collar.Column("idsondeo")])).Distinct().Count()!=s.Ids.Count||s.Collar.Original.Rows.Count!=s.Ids.Count)throw new ArgumentException("MissingHole");
        // Catalogs are read whole, not filtered by hole, and missing ones are skipped. The source
        // may rename the assay fields and lithology legend tables. A catalog is stored under the
        // requested name but queried by the name the database lists.
        foreach(var requested in new[]{"sectores","grupos","zonas",string.IsNullOrWhiteSpace(source.AssayFieldsTable)?"elementos":source.AssayFieldsTable,string.IsNullOrWhiteSpace(source.LithologyLegendTable)?"idlitologia":source.LithologyLegendTable})
        {
            var t=tables.FirstOrDefault(n=>n.Equals(requested,StringComparison.OrdinalIgnoreCase));
            if(t!=null)s.Catalogs[requested]=e.ExecuteQuery("SELECT * FROM "+e.EscapeIdentifier(t));
        }
        return s;
    }

    /// <summary>
    /// Reads the rows of one table whose idsondeo is in ids. It works in ascending id chunks of at
    /// most 200 or the engine's KeyBatchSize, whichever is smaller. When cmd is given, the reads
    /// run through that command, which Save takes from its write transaction.
    /// </summary>
    private static DataTable Read(IDatabaseEngine e,string name,List<DbColumnInfo> schema,HashSet<int> ids,DatabaseWriteCommand? cmd,CancellationToken token)
    {
        var key=schema.First(c=>c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase));DataTable? table=null;
        foreach(var chunk in ids.Order().Chunk(Math.Min(200,e.KeyBatchSize)))
        {
            token.ThrowIfCancellationRequested();
            // Ids are converted to the key column's type for the parameter. Names restart at @p0
            // in each chunk because every chunk is a separate query.
            var parameters=chunk.Select((id,i)=>e.CreateFieldParameter("@p"+i,key,Convert.ChangeType(id,key.DataType,CultureInfo.InvariantCulture))).ToArray();
            var sql="SELECT * FROM "+e.EscapeIdentifier(name)+" WHERE "+e.EscapeIdentifier(key.Name)+" IN ("+string.Join(",",parameters.Select(p=>e.ParameterPlaceholder(p.ParameterName)))+")";
            var part=cmd==null?e.ExecuteQuery(sql,parameters):ReadWith(e,cmd,sql,parameters);
            // Later chunks are imported into the first chunk's table, which supplies the columns
            // of the result.
            if(table==null)table=part;else foreach(DataRow r in part.Rows)table.ImportRow(r);
        }
        // An empty id set yields a table with no columns.
        return table??new DataTable();
    }

    private static DataTable ReadWith(IDatabaseEngine e,DatabaseWriteCommand cmd,string sql,IDataParameter[] ps)
    {
        // Reuses the caller's command by replacing its parameters and text. The reader is disposed
        // before the command is used again.
        cmd.Parameters.Clear();foreach(var p in ps)cmd.Parameters.Add(p);cmd.CommandText=sql;using var reader=cmd.ExecuteReader();var t=new DataTable();t.Load(reader);return t;
    }

    private static string Fingerprint(DataRow row,IEnumerable<string> columns)
    {
        // Length-prefix every value so embedded separators cannot make
        // different tuples equal. NULL and empty string keep distinct tags.
        return string.Concat(columns.Select(n=>{
            var v=row[n];
            // Doubles and floats use round-trip format and dates use ticks, so nearby values keep
            // distinct text. For example, "ab" becomes V2:ab|, DBNull becomes N4:null|, and the
            // string "null" becomes V4:null|.
            string text=v is DBNull?"null":v is byte[] bytes?Convert.ToBase64String(bytes):v is DateTime d?d.Ticks.ToString():v is double dbl?dbl.ToString("R",CultureInfo.InvariantCulture):v is float flt?flt.ToString("R",CultureInfo.InvariantCulture):Convert.ToString(v,CultureInfo.InvariantCulture)??"";
            return (v is DBNull?"N":"V")+text.Length+":"+text+"|";
        }));
    }
    /// <summary>
    /// Compares rows by fingerprint over the named columns, so string values compare
    /// case-sensitively and DBNull never equals an empty string.
    /// </summary>
    internal static bool Equal(DataRow a,DataRow b,IEnumerable<string> columns)=>Fingerprint(a,columns)==Fingerprint(b,columns);

    /// <summary>
    /// Both tables need the same column names in the same order, ignoring case. The sorted
    /// fingerprint lists must then match, so swapped rows still count as equal, while a duplicated
    /// or missing row does not.
    /// </summary>
    private static bool Same(DataTable a,DataTable b,List<DbColumnInfo> cols)
    {
        if(a.Columns.Count!=b.Columns.Count||!a.Columns.Cast<DataColumn>().Select(c=>c.ColumnName).SequenceEqual(b.Columns.Cast<DataColumn>().Select(c=>c.ColumnName),StringComparer.OrdinalIgnoreCase))return false;
        return a.Rows.Cast<DataRow>().Select(r=>Fingerprint(r,cols.Select(c=>c.Name))).Order(StringComparer.Ordinal)
            .SequenceEqual(b.Rows.Cast<DataRow>().Select(r=>Fingerprint(r,cols.Select(c=>c.Name))).Order(StringComparer.Ordinal));
    }
    /// <summary>
    /// Converts a value to the column's DataType, and null becomes DBNull. Convert.ChangeType
    /// throws on values it cannot convert. With write set, the value also goes through
    /// DatabaseFieldValue.Validate, which may reject it.
    /// </summary>
    private static object Typed(DbColumnInfo col,object? value,bool write=false)
    {
        if(value==null||value is DBNull){if(write)DatabaseFieldValue.Validate(col,null);return DBNull.Value;}
        var typed=Convert.ChangeType(value,col.DataType,CultureInfo.InvariantCulture);
        if(write)DatabaseFieldValue.Validate(col,typed);
        return typed;
    }
    public static void AssertCurrent(SondeoBatchSnapshot s)
    {
        // Re-reads every snapshot table through a fresh engine and throws Changed when any table
        // no longer matches its Original by Same.
        using var e=SondeoInformationService.CreateEngine(s.Source);foreach(var t in s.Tables.Values)if(!Same(t.Original,Read(e,t.Name,t.Schema,s.Ids,null,default),t.Schema))throw new ArgumentException("Changed");
    }
    /// <summary>
    /// Checks a snapshot taken after a column was added against one taken before. Every earlier
    /// table must still exist, keep all its old columns, and hold the same rows over those columns.
    /// The new samples column must be null in every row.
    /// </summary>
    public static void AssertSameRowsAfterAddingElement(SondeoBatchSnapshot before,SondeoBatchSnapshot after,string addedColumn)
    {
        foreach(var old in before.Tables.Values){var cur=after.Get(old.Name)??throw new ArgumentException("Changed");var cols=old.Schema.Select(c=>c.Name).ToArray();
            if(cols.Any(c=>!cur.Has(c))||!old.Original.Rows.Cast<DataRow>().Select(r=>Fingerprint(r,cols)).Order(StringComparer.Ordinal).SequenceEqual(cur.Original.Rows.Cast<DataRow>().Select(r=>Fingerprint(r,cols)).Order(StringComparer.Ordinal)))throw new ArgumentException("Changed");}
        var samples=after.Get(after.SamplesName)??throw new ArgumentException("MissingTable");
        if(samples.Original.Rows.Cast<DataRow>().Any(r=>!r.IsNull(addedColumn)))throw new ArgumentException("Changed");
    }
    public static int Save(SondeoBatchSnapshot snapshot, CancellationToken token = default)
    {
        using var e=SondeoInformationService.CreateEngine(snapshot.Source);return Save(e,snapshot,token);
    }
    public static int Save(IDatabaseEngine e, SondeoBatchSnapshot snapshot, CancellationToken token = default)
    {
        // Validate the entire draft before opening physical write transactions.
        // A malformed later table must not leak earlier table locks/connections.
        if(snapshot.WholeHoleDeletion)foreach(var name in e.ListTableNames())if(!snapshot.Tables.ContainsKey(name)&&e.GetTableSchema(name).Any(c=>c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase)))throw new ArgumentException("Changed");
        // Every draft row must belong to a selected hole. A token must point at a distinct
        // Original row with the same idsondeo. For example, two rows carrying token 3 fail, and so
        // does a tokened row moved to another hole.
        foreach(var t in snapshot.Tables.Values){var retained=new HashSet<int>();foreach(DataRow row in t.Draft.Rows){
            if(row.IsNull(t.Column("idsondeo"))||!snapshot.Ids.Contains(Convert.ToInt32(row[t.Column("idsondeo")])))throw new ArgumentException("InvalidSelection");
            if(!row.IsNull(SondeoBatchTable.Token)){var i=Convert.ToInt32(row[SondeoBatchTable.Token]);if(i<0||i>=t.Original.Rows.Count||!retained.Add(i)||!Equals(row[t.Column("idsondeo")],t.Original.Rows[i][t.Column("idsondeo")]))throw new ArgumentException("InvalidSelection");}
        }}
        // Skip connections for clean tables. Locking all workspace tables before this
        // check would block unrelated writers during open or no-op Save.
        var edited=snapshot.Tables.Values.Where(t=>t.Original.Rows.Count!=t.Draft.Rows.Count||t.Draft.Rows.Cast<DataRow>().Any(r=>r.IsNull(SondeoBatchTable.Token)||!Equal(t.Original.Rows[Convert.ToInt32(r[SondeoBatchTable.Token])],r,t.Schema.Select(c=>c.Name)))).ToArray();
        // A table counts as edited when its row count changed, a row has no token, or a tokened
        // row's fingerprint differs from its Original row. When nothing is edited, Save returns 0
        // without opening a transaction.
        if(edited.Length==0)return 0;
        // Non-core tables are written first, then samples, lithology, survey and intersecciones,
        // and the collar last. OrderBy is stable, so tables in one group keep their enumeration
        // order.
        var ordered=edited.OrderBy(t=>t.Name.Equals(snapshot.CollarName,StringComparison.OrdinalIgnoreCase)?2:new[]{snapshot.SamplesName,snapshot.LithologyName,snapshot.SurveyName,"intersecciones"}.Contains(t.Name,StringComparer.OrdinalIgnoreCase)?1:0).ToArray();
        foreach(var t in edited)
        {
            var retained=new HashSet<int>();
            foreach(DataRow row in t.Draft.Rows)
            {
                if(!snapshot.Ids.Contains(Convert.ToInt32(row[t.Column("idsondeo")])))throw new ArgumentException("InvalidSelection");
                if(!row.IsNull(SondeoBatchTable.Token))
                {
                    var i=Convert.ToInt32(row[SondeoBatchTable.Token]);
                    if(i<0||i>=t.Original.Rows.Count||!retained.Add(i)||!Equals(row[t.Column("idsondeo")],t.Original.Rows[i][t.Column("idsondeo")]))throw new ArgumentException("InvalidSelection");
                }
                // Looks at each changed column of a tokened row, or every column of a new row.
                // Existing rows may not change auto-increment or read-only columns, and other
                // values are validated through Typed. A new row may leave id null because Save
                // assigns it later.
                foreach(var c in t.Schema.Where(c=>row.IsNull(SondeoBatchTable.Token)||!Equals(row[c.Name],t.Original.Rows[Convert.ToInt32(row[SondeoBatchTable.Token])][c.Name])))
                {
                    if(!row.IsNull(SondeoBatchTable.Token)&&(c.IsAutoIncrement||c.IsReadOnly))throw new ArgumentException("ReadOnly");
                    if(!c.IsAutoIncrement&&!(row.IsNull(SondeoBatchTable.Token)&&c.Name.Equals("id",StringComparison.OrdinalIgnoreCase)&&row.IsNull(c.Name)))Typed(c,row[c.Name],true);
                }
            }
            using var rowLock=e.BeginWriteTransaction(t.Name);
        }
        // One transaction, begun on the first edited table, carries the verification reads and
        // every write through a single command. An exception before Commit leaves that transaction
        // uncommitted.
        using var tx=e.BeginWriteTransaction(edited[0].Name);
        using var cmd=tx.CreateCommand(token);
        // Every snapshot table, edited or not, must still match its Original when read inside the
        // transaction, or Save throws Changed before any write.
        foreach(var t in snapshot.Tables.Values)if(!Same(t.Original,Read(e,t.Name,t.Schema,snapshot.Ids,cmd,token),t.Schema))throw new ArgumentException("Changed");
        // P names each parameter after the command's current parameter count, so names stay unique
        // within a statement as long as Parameters is cleared only between statements.
        string P(DbColumnInfo c,object? value){var n="@p"+cmd.Parameters.Count;cmd.Parameters.Add(e.CreateFieldParameter(n,c,Typed(c,value)));return e.ParameterPlaceholder(n);}
        string Id(string n)=>e.EscapeIdentifier(n);
        string WhereRow(SondeoBatchTable t,DataRow row)
        {
            // Prefer a unique table key with idsondeo; only the collar can
            // reliably use the selected worksheet id. Never update/delete all rows
            // for an unchanged tuple.
            var key=t.Schema.FirstOrDefault(c=>c.Name.Equals("id",StringComparison.OrdinalIgnoreCase)||c.Name.Equals("contador",StringComparison.OrdinalIgnoreCase));
            // A row is located by idsondeo plus an id or contador key when the table has one. The
            // collar falls back to idsondeo alone. Other tables use whichever interval and survey
            // columns they have, so a lithology table with idsondeo, desde, hasta and idlito
            // matches on those four.
            var names=key!=null?new[]{t.Column("idsondeo"),key.Name}:t.Name.Equals(snapshot.CollarName,StringComparison.OrdinalIgnoreCase)?new[]{t.Column("idsondeo")}:new[]{"idsondeo","desde","hasta","distancia","direccion","inclinacion","idlito","idzona","idgrupo"}.Where(t.Has).Select(t.Column).ToArray();
            // Outside the collar, fewer than two columns cannot single out a row.
            if(names.Length<2&&!t.Name.Equals(snapshot.CollarName,StringComparison.OrdinalIgnoreCase))throw new ArgumentException("AmbiguousRow");
            // Null values are matched with IS NULL, since an equals comparison never matches NULL
            // in SQL.
            return string.Join(" AND ",names.Distinct().Select(n=>row.IsNull(n)?Id(n)+" IS NULL":Id(n)+"="+P(t.Schema.First(c=>c.Name==n),row[n])));
        }
        var changed=0;
        foreach(var t in ordered)
        {
            token.ThrowIfCancellationRequested();
            // Holds the Original indexes still present in the draft; the loop below deletes the
            // Original rows whose index is absent.
            var retained=t.Draft.Rows.Cast<DataRow>().Where(r=>!r.IsNull(SondeoBatchTable.Token)).Select(r=>Convert.ToInt32(r[SondeoBatchTable.Token])).ToHashSet();
            // An emptied table deletes every row of the selected holes.
            if(t.Draft.Rows.Count==0){
                // Keep IDs in SQL Server parameter limits for any selected count.
                foreach(var idPart in snapshot.Ids.Chunk(Math.Min(200,e.KeyBatchSize))){cmd.Parameters.Clear();var c=t.Schema.First(c=>c.Name.Equals("idsondeo",StringComparison.OrdinalIgnoreCase));cmd.CommandText="DELETE FROM "+Id(t.Name)+" WHERE "+Id(c.Name)+" IN ("+string.Join(",",idPart.Select(id=>P(c,id)))+")";changed+=cmd.ExecuteNonQuery();}
                // An emptied table has no draft rows left, so the per-row pass is skipped.
                continue;
            }
            // Delete original rows omitted from the draft.
            foreach(var i in Enumerable.Range(0,t.Original.Rows.Count).Where(i=>!retained.Contains(i)))
            {
                cmd.Parameters.Clear();cmd.CommandText="DELETE FROM "+Id(t.Name)+" WHERE "+WhereRow(t,t.Original.Rows[i]);
                // Exactly the snapshot row must be matched. Zero means a concurrent
                // delete or an ambiguous identity; either way rollback is required.
                if(cmd.ExecuteNonQuery()!=1)throw new ArgumentException("AmbiguousRow");changed++;
            }
            // Reserve auto ids from this transaction's visible maximum rather than from row
            // count/insertion order, which is wrong after deleting/re-inserting rows.
            long next=0;var autoKey=t.Schema.FirstOrDefault(c=>c.Name.Equals("id",StringComparison.OrdinalIgnoreCase)&&!c.IsAutoIncrement);
            // MAX(id) is read inside the transaction. An empty table leaves next at 0, so the
            // first new row gets id 1; with a maximum of 41, two new rows get 42 and 43.
            if(autoKey!=null){cmd.Parameters.Clear();cmd.CommandText="SELECT MAX("+Id(autoKey.Name)+") FROM "+Id(t.Name);using var reader=cmd.ExecuteReader();if(reader.Read()&&!reader.IsDBNull(0))next=Convert.ToInt64(reader[0]);}
            foreach(DataRow row in t.Draft.Rows)
            {
                var insert=row.IsNull(SondeoBatchTable.Token);var old=insert?null:t.Original.Rows[Convert.ToInt32(row[SondeoBatchTable.Token])];
                // The assigned id is written back into the draft row, and checked makes an
                // overflow past Int64.MaxValue throw instead of wrapping.
                if(insert&&autoKey!=null&&row.IsNull(autoKey.Name))row[autoKey.Name]=Typed(autoKey,checked(++next));
                cmd.Parameters.Clear();
                // An insert lists only its non-null columns. An update sets only the columns that
                // differ from the Original row, and an unchanged row issues no statement.
                var cols=t.Schema.Where(c=>!c.IsAutoIncrement&&!c.IsReadOnly&&(insert?!row.IsNull(c.Name):!Equals(row[c.Name],old![c.Name]))).ToArray();
                if(!insert&&cols.Length==0)continue;
                var ps=cols.Select(c=>P(c,row[c.Name])).ToArray();
                // An update locates the row by its Original values, so edits to key columns still
                // find the stored row.
                cmd.CommandText=insert?"INSERT INTO "+Id(t.Name)+" ("+string.Join(",",cols.Select(c=>Id(c.Name)))+") VALUES ("+string.Join(",",ps)+")":"UPDATE "+Id(t.Name)+" SET "+string.Join(",",cols.Select((c,i)=>Id(c.Name)+"="+ps[i]))+" WHERE "+WhereRow(t,old!);
                // Insert/update count 1 is the batch atomicity contract.
                if(cmd.ExecuteNonQuery()!=1)throw new ArgumentException("AmbiguousRow");changed++;
            }
        }
        // Cancellation is checked once more before the commit. The count is rows deleted, updated
        // and inserted, and an emptied table adds the affected count of its DELETE statements.
        token.ThrowIfCancellationRequested();tx.Commit();return changed;
    }

    /// <summary>
    /// Builds id and name pairs from a loaded catalog, skipping rows with a null key and sorting by
    /// name, ignoring case, in the current culture. A catalog that was not loaded gives an empty
    /// list.
    /// </summary>
    public static List<SondeoBatchChoice> Choices(SondeoBatchSnapshot s,string table,string key,string name)
    {
        if(!s.Catalogs.TryGetValue(table,out var t))return new();
        return t.Rows.Cast<DataRow>().Where(r=>!r.IsNull(key)).Select(r=>new SondeoBatchChoice(Convert.ToInt32(r[key]),Convert.ToString(r[name])??"")).OrderBy(x=>x.Name,StringComparer.CurrentCultureIgnoreCase).ToList();
    }

    /// <summary>
    /// Maps each assay field row to the sample column named "elemento" plus its number; element 12
    /// maps to the column "elemento 12". Elements whose column is not in the samples table are
    /// dropped, and unidad is read only when that column exists.
    /// </summary>
    public static List<SondeoBatchElement> Elements(SondeoBatchSnapshot s)
    {
        var table=string.IsNullOrWhiteSpace(s.Source.AssayFieldsTable)?"elementos":s.Source.AssayFieldsTable;
        var samples=s.Get(s.SamplesName);
        // ASSAY_FIELDS is optional.
        if(samples==null||!s.Catalogs.TryGetValue(table,out var t))return new();
        return t.Rows.Cast<DataRow>().Select(r=>{
            var id=Convert.ToInt32(r["elemento"]);var name=Convert.ToString(r["nombre"])??"";var unit=t.Columns.Contains("unidad")?Convert.ToString(r["unidad"])??"":"";
            return new SondeoBatchElement(id,name,unit,"elemento "+r["elemento"]);})
            .Where(x=>samples.Has(x.Column)).OrderBy(x=>x.Name).ToList();
    }

    /// <summary>
    /// Writes each given property into every collar draft row. Set validates through Typed and
    /// throws MissingField when the collar lacks the column. Sector, group and zone must exist in
    /// their catalog.
    /// </summary>
    public static void SetProperties(SondeoBatchSnapshot s,SondeoBatchProperties values)
    {
        var c=s.Collar;
        void Set(string name,object value){if(!c.Has(name))throw new ArgumentException("MissingField");var col=c.Schema.First(f=>f.Name.Equals(name,StringComparison.OrdinalIgnoreCase));foreach(DataRow r in c.Draft.Rows)r[col.Name]=Typed(col,value,true);}
        if(values.Category is { } category)Set("cat",category);if(values.Planned is { } planned)Set("plan",planned);if(values.GradeControl is { } gradeControl)Set("control",gradeControl);
        if(values.Sector is {} sector){if(!Choices(s,"sectores","idsector","sector").Any(x=>x.Id==sector))throw new ArgumentException("InvalidProperty");Set("idsector",sector);}
        // A group goes into the collar's idgrupo column when present. The sondeos_grupos draft is
        // rebuilt with one untokened link per selected hole, so Save deletes the old links and
        // inserts the new ones. With neither target, MissingTable is thrown.
        if(values.Group is {} group){if(!Choices(s,"grupos","idgrupo","grupo").Any(x=>x.Id==group))throw new ArgumentException("InvalidProperty");if(c.Has("idgrupo"))Set("idgrupo",group);if(s.Get("sondeos_grupos") is {} links){links.Draft.Clear();foreach(var id in s.Ids){var row=links.Draft.NewRow();row[links.Column("idsondeo")]=id;row[links.Column("idgrupo")]=group;links.Draft.Rows.Add(row);}}else if(!c.Has("idgrupo"))throw new ArgumentException("MissingTable");}
        // Every existing intersecciones draft row gets the zone. Each selected hole without a row
        // gets one from 0 to its entry in Depths; for example, a hole whose deepest hasta is 152.5
        // gets the interval 0 to 152.5.
        if(values.Zone is {} zone){
            if(!Choices(s,"zonas","idzona","zona").Any(x=>x.Id==zone))throw new ArgumentException("InvalidProperty");
            var table=s.Get("intersecciones")??throw new ArgumentException("MissingTable");
            foreach(DataRow r in table.Draft.Rows)r[table.Column("idzona")]=zone;
            var present=table.Draft.Rows.Cast<DataRow>().Select(r=>Convert.ToInt32(r[table.Column("idsondeo")])).ToHashSet();
            // A hole without a known depth cannot get a zone interval.
            var depths=Depths(s);foreach(var id in s.Ids.Where(id=>!present.Contains(id))){var depth=depths.GetValueOrDefault(id);if(depth<=0)throw new ArgumentException("NoDepth");var row=table.Draft.NewRow();row[table.Column("idsondeo")]=id;row[table.Column("idzona")]=zone;row[table.Column("desde")]=0;row[table.Column("hasta")]=depth;table.Draft.Rows.Add(row);}
        }
    }

    /// <summary>
    /// Finds each hole's largest finite hasta, distancia or longitud across all draft tables.
    /// Because the comparison starts from 0, only positive values are stored, and a hole without
    /// one is absent from the result.
    /// </summary>
    public static Dictionary<int,double> Depths(SondeoBatchSnapshot s)
    {
        var result=new Dictionary<int,double>();
        foreach(var t in s.Tables.Values)
        {
            var cols=new[]{"hasta","distancia","longitud"}.Where(t.Has).Select(t.Column).ToArray();
            foreach(DataRow r in t.Draft.Rows)
            {
                int id=Convert.ToInt32(r[t.Column("idsondeo")]);
                foreach(var c in cols){var v=Number(r[c]);if(double.IsFinite(v)&&v>result.GetValueOrDefault(id))result[id]=v;}
            }
        }
        return result;
    }

    /// <summary>
    /// Runs the same scan for one hole, but returns 0 when no finite value exists and can return a
    /// negative maximum.
    /// </summary>
    public static double Depth(SondeoBatchSnapshot s,int id)=>s.Tables.Values.SelectMany(t=>t.Draft.Rows.Cast<DataRow>()
        .Where(r=>Convert.ToInt32(r[t.Column("idsondeo")])==id)
        .SelectMany(r=>new[]{"hasta","distancia","longitud"}.Where(t.Has).Select(n=>Number(r[t.Column(n)])))).Where(double.IsFinite).DefaultIfEmpty(0).Max();

    /// <summary>
    /// Compares ids numerically, so the int 5 and the string "5" are equal. Null, DBNull or an
    /// unconvertible value gives false, since NaN never equals NaN.
    /// </summary>
    public static bool SameId(object? a,object? b)=>a!=null&&a is not DBNull&&b!=null&&b is not DBNull&&Number(a)==Number(b);

    public static double Number(object? value)
    {
        // Any conversion failure returns NaN instead of throwing.
        try{return value==null||value is DBNull?double.NaN:Convert.ToDouble(value,CultureInfo.InvariantCulture);}catch{return double.NaN;}
    }

    /// <summary>
    /// One survey row as a station: distancia, direccion and inclinacion (NaN where a column is
    /// missing or not a number), and the row's index in Original when it came from there.
    /// </summary>
    public static SondeoSurveyStation SurveyStation(SondeoBatchTable t,DataRow row)
    {
        double Read(string n)=>t.Has(n)?Number(row[t.Column(n)]):double.NaN;
        // Rows from a table without the token column, such as Original rows, report no index.
        int? original=row.Table.Columns.Contains(SondeoBatchTable.Token)&&!row.IsNull(SondeoBatchTable.Token)?Convert.ToInt32(row[SondeoBatchTable.Token]):null;
        return new SondeoSurveyStation(original,Read("distancia"),Read("direccion"),Read("inclinacion"));
    }

    /// <summary>
    /// Clears draft rows: every snapshot table when wholeHoles is set, otherwise only the named
    /// tables. With analyticalValuesOnly, each element column in every samples row is set to null
    /// first. The count adds the cells nulled and the rows removed.
    /// </summary>
    public static int Delete(SondeoBatchSnapshot s,IEnumerable<string> tables,bool wholeHoles=false,bool analyticalValuesOnly=false)
    {
        // This flag makes Save first confirm that no table outside the snapshot has an idsondeo
        // column.
        if(wholeHoles)s.WholeHoleDeletion=true;
        // A subset selection cannot independently prove zero links, foreign
        // relationships, or provider dependencies. Die before editing any
        // draft; callers need a full current table inventory first.
        if(wholeHoles&&!s.AllAssociated)throw new ArgumentException("IncompleteSnapshot");
        int count=0;
        if(analyticalValuesOnly)
        {
            var t=s.Get(s.SamplesName)??throw new ArgumentException("MissingTable");
            var columns=Elements(s);
            foreach(DataRow r in t.Draft.Rows)
                foreach(var e in columns){r[e.Column]=DBNull.Value;count++;}
        }
        // An emptied draft makes Save delete by hole id, one statement per chunk, rather than row
        // by row.
        foreach(var name in wholeHoles?s.Tables.Keys:tables)
        {
            // A whole-hole selection must not omit any associated table.
            var t=s.Get(name)??throw new ArgumentException("MissingTable");count+=t.Draft.Rows.Count;t.Draft.Clear();
        }
        return count;
    }
}
