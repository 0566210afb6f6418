/*
 * Loads and saves per-user sample element settings kept in a shared base table and in a per-user
 * profile table named base table plus user code. Load reads both tables, or builds a seed table
 * from the given fields and from the assay table's "elemento N" columns. It lays profile overrides
 * over the base rows in Draft and keeps a copy as Initial, with the raw tables as originals. Save
 * accepts only settings edits of Draft and checks that the database still matches those originals.
 * It then creates any missing tables and rechecks inside a write transaction before writing one
 * profile row per element. The snapshot carries state between both calls, including the Prepared
 * flags.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using System.Data;
using System.Text.RegularExpressions;

namespace RMFreeCore.Data.Factory;

/// <summary>Profile-aware access to per-user sample element settings.</summary>
public static class SondeoSampleControlService
{
    /// <summary>
    /// An exact name match wins; otherwise exactly one case-insensitive match is needed, because
    /// SingleOrDefault throws if two names differ only by case. Returns null when nothing matches.
    /// </summary>
    static string? Actual(IEnumerable<string> names,string name)=>names.FirstOrDefault(n=>n==name)??names.SingleOrDefault(n=>n.Equals(name,StringComparison.OrdinalIgnoreCase));
    /// <summary>
    /// Resolves a column name case-insensitively or throws MissingField; Load calls it only to
    /// validate that columns are present.
    /// </summary>
    static string Column(DataTable t,string name)=>t.Columns.Cast<DataColumn>().FirstOrDefault(c=>c.ColumnName.Equals(name,StringComparison.OrdinalIgnoreCase))?.ColumnName??throw new ArgumentException("MissingField");
    /// <summary>
    /// Falls back when the column is absent or the cell is DBNull, so tables without optional
    /// columns still load.
    /// </summary>
    static object? Value(DataRow row,string name,object? fallback)=>row.Table.Columns.Contains(name)&&!row.IsNull(name)?row[name]:fallback;
    /// <summary>
    /// Orders by the key column's real spelling from the schema; Single throws if the table has no
    /// "elemento" column or more than one.
    /// </summary>
    static DataTable Read(IDatabaseEngine engine,string table)=>engine.ExecuteQuery($"SELECT * FROM {engine.EscapeIdentifier(table)} ORDER BY {engine.EscapeIdentifier(engine.GetTableSchema(table).Single(c=>c.Name.Equals("elemento",StringComparison.OrdinalIgnoreCase)).Name)}");

    public static SondeoSampleControlSnapshot Load(SondeoDataSourceContext source,string userCode,IEnumerable<SondeoSampleField>? seeds=null,CancellationToken cancellation=default)
    {
        using var engine=SondeoInformationService.CreateEngine(source);
        return Load(engine,source,userCode,seeds,cancellation);
    }

    /// <summary>
    /// Names default to "elementos" and to that name plus the user code. A table that does not
    /// exist yet keeps the requested name in the snapshot, so Save can create it.
    /// </summary>
    public static SondeoSampleControlSnapshot Load(IDatabaseEngine engine,SondeoDataSourceContext source,string userCode,IEnumerable<SondeoSampleField>? seeds=null,CancellationToken cancellation=default)
    {
        userCode??="";
        var names=engine.ListTableNames();
        var baseName=string.IsNullOrWhiteSpace(source.AssayFieldsTable)?"elementos":source.AssayFieldsTable;
        var profileName=baseName+userCode;
        // The 63-character cap applies to the combined profile name, not just the user code.
        if(profileName.Length>63||userCode.Any(char.IsControl))throw new ArgumentException("InvalidUser");
        var snapshot=new SondeoSampleControlSnapshot{UserCode=userCode,BaseTable=Actual(names,baseName)??baseName,ProfileTable=Actual(names,profileName)??profileName};
        cancellation.ThrowIfCancellationRequested();
        if(Actual(names,baseName)!=null)snapshot.BaseOriginal=Read(engine,snapshot.BaseTable);
        // A blank user code would make the profile name equal the base name, so no profile is read
        // in that case.
        if(!string.IsNullOrWhiteSpace(userCode)&&Actual(names,profileName)!=null)snapshot.ProfileOriginal=Read(engine,snapshot.ProfileTable);
        // Without a base table the seed table stands in as master; BaseOriginal stays null, which
        // tells Save to create and fill the base table.
        var master=snapshot.BaseOriginal??SeedTable(engine,source,seeds);
        Column(master,"elemento");Column(master,"nombre");
        var overrides=new Dictionary<int,DataRow>();
        if(snapshot.ProfileOriginal!=null){
            // Profile tables must carry the key and all four setting columns; only the base or
            // master table supplies nombre, unidad and colores.
            foreach(var c in new[]{"elemento","tabla","calculo","orden","decimales"})Column(snapshot.ProfileOriginal,c);
            foreach(DataRow r in snapshot.ProfileOriginal.Rows)if(!overrides.TryAdd(Convert.ToInt32(r["elemento"]),r))throw new ArgumentException("DuplicateCode");
        }
        var draft=snapshot.Draft;
        foreach(var(n,t)in new[]{("ElementId",typeof(int)),("Name",typeof(string)),("Unit",typeof(string)),("Visible",typeof(bool)),("Calculations",typeof(bool)),("Decimals",typeof(int)),("Order",typeof(int)),("Legend",typeof(string))})draft.Columns.Add(n,t);
        var codes=new HashSet<int>();
        foreach(DataRow r in master.Rows){
            cancellation.ThrowIfCancellationRequested();
            var code=Convert.ToInt32(r["elemento"]);if(!codes.Add(code))throw new ArgumentException("DuplicateCode");
            // The profile row overrides only the four settings. Name, unit and legend always come
            // from the master row, and missing settings fall back to the master row and then to
            // defaults.
            var o=overrides.GetValueOrDefault(code)??r;
            // Defaults are visible, used in calculations, 2 decimals and the element code as
            // order.
            draft.Rows.Add(code,Convert.ToString(r["nombre"]),Convert.ToString(Value(r,"unidad",""))!,Convert.ToBoolean(Value(o,"tabla",true)),Convert.ToBoolean(Value(o,"calculo",true)),Convert.ToInt32(Value(o,"decimales",2)),Convert.ToInt32(Value(o,"orden",code)),Convert.ToString(Value(r,"colores",""))!);
        }
        // Renumbers Order densely from 1, breaking ties by ElementId. Stored orders 10, 5, 5 for
        // elements 1, 2, 3 become 3, 1, 2.
        var order=0;foreach(DataRow r in draft.Select("","Order, ElementId"))r["Order"]=++order;
        draft.DefaultView.Sort="Order, ElementId";
        // Initial is taken after renumbering, so Save validates Draft against the renumbered
        // orders and the master's read-only fields.
        snapshot.Initial=draft.Copy();
        return snapshot;
    }

    /// <summary>
    /// Builds a table with the base column layout. Fields that have a SourceElementId come first,
    /// keeping the first per id. Then one row is added for each assay column named like "elemento
    /// 12", giving id 12, that column name as the name, and 12 as the order.
    /// </summary>
    static DataTable SeedTable(IDatabaseEngine engine,SondeoDataSourceContext source,IEnumerable<SondeoSampleField>? seeds)
    {
        var table=new DataTable();
        foreach(var(n,t)in new[]{("elemento",typeof(int)),("nombre",typeof(string)),("unidad",typeof(string)),("tabla",typeof(bool)),("calculo",typeof(bool)),("orden",typeof(int)),("decimales",typeof(int)),("colores",typeof(string))})table.Columns.Add(n,t);
        var rows=(seeds??[]).Where(f=>f.SourceElementId.HasValue).GroupBy(f=>f.SourceElementId!.Value).Select(g=>g.First()).ToList();
        var assays=Actual(engine.ListTableNames(),string.IsNullOrWhiteSpace(source.AssaysTable)?"muestras":source.AssaysTable);
        if(assays!=null)foreach(var c in engine.GetTableSchema(assays)){
            var match=Regex.Match(c.Name,@"^elemento\s+(\d+)$",RegexOptions.IgnoreCase);
            // Ids already present are skipped, so "elemento 5" and "elemento 05" yield one row;
            // digit runs too large for int fail TryParse and are ignored.
            if(match.Success&&int.TryParse(match.Groups[1].Value,out var id)&&rows.All(f=>f.SourceElementId!=id))rows.Add(new(){SourceElementId=id,Name=c.Name,Order=id});
        }
        foreach(var r in rows)table.Rows.Add(r.SourceElementId!.Value,r.Name,r.Unit,r.IsVisible,r.UseInCalculations,r.Order,r.NumDecimals,r.DefaultLegendName);
        return table;
    }

    /// <summary>
    /// A null expected table matches only an empty one. Otherwise column names, their order, the
    /// row count and every cell must match, and cells compare with object.Equals, so a boxed int
    /// and a boxed long holding the same number differ.
    /// </summary>
    static bool Same(DataTable? expected,DataTable actual)=>expected==null?actual.Rows.Count==0:
        expected.Columns.Cast<DataColumn>().Select(c=>c.ColumnName).SequenceEqual(actual.Columns.Cast<DataColumn>().Select(c=>c.ColumnName))
        &&expected.Rows.Count==actual.Rows.Count&&expected.Rows.Cast<DataRow>().Zip(actual.Rows.Cast<DataRow>()).All(p=>p.First.ItemArray.SequenceEqual(p.Second.ItemArray));

    public static int Save(SondeoDataSourceContext source,SondeoSampleControlSnapshot snapshot,CancellationToken cancellation=default)
    {
        using var engine=SondeoInformationService.CreateEngine(source);
        return Save(engine,source.Deposit.TipoBd,snapshot,cancellation);
    }

    /// <summary>
    /// Returns the number of draft rows written.
    /// </summary>
    public static int Save(IDatabaseEngine engine,BlockDatabaseType type,SondeoSampleControlSnapshot s,CancellationToken cancellation=default)
    {
        if(string.IsNullOrWhiteSpace(s.UserCode))throw new ArgumentException("MissingUser");
        // Initial is keyed by ElementId to check that Draft keeps the same element set.
        var baseRows=s.Initial.Rows.Cast<DataRow>().ToDictionary(r=>(int)r["ElementId"]);
        if(s.Draft.Rows.Count!=baseRows.Count)throw new ArgumentException("ReadOnly");
        var codes=new HashSet<int>();var orders=new HashSet<int>();
        foreach(DataRow r in s.Draft.Rows){
            var code=Convert.ToInt32(r["ElementId"]);var order=Convert.ToInt32(r["Order"]);var decimals=Convert.ToInt32(r["Decimals"]);
            // Each draft code must be unique and present in Initial, with name, unit and legend
            // unchanged.
            if(!codes.Add(code)||!baseRows.TryGetValue(code,out var orig)||new[]{"Name","Unit","Legend"}.Any(n=>!Equals(orig[n],r[n])))throw new ArgumentException("ReadOnly");
            if(decimals<0||decimals>15)throw new ArgumentException("InvalidDecimals");
            // Orders must be a permutation of 1..n. With three rows, orders 2, 1, 3 pass, while 1,
            // 1, 3 or 4 fail.
            if(order<1||order>baseRows.Count||!orders.Add(order))throw new ArgumentException("InvalidOrder");
        }
        cancellation.ThrowIfCancellationRequested();
        // A missing table is acceptable only if it was absent at load and never created by an
        // earlier Save. An existing table must have been read, or prepared and still empty, and
        // must equal its original.
        void Check(string table,DataTable? expected,bool prepared){
            if(Actual(engine.ListTableNames(),table)==null){if(expected!=null||prepared)throw new ArgumentException("Changed");return;}
            if(expected==null&&!prepared||!Same(expected,Read(engine,table)))throw new ArgumentException("Changed");
        }
        Check(s.BaseTable,s.BaseOriginal,s.PreparedBase);Check(s.ProfileTable,s.ProfileOriginal,s.PreparedProfile);
        // MDB and MDBFREE use Access type names; every other engine uses standard SQL names.
        string num=type is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE?"LONG":"INTEGER",bit=type is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE?"YESNO":"BOOLEAN",text=type is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE?"TEXT(255)":"VARCHAR(255)";
        // InnoDB is requested on MySQL and MariaDB because it supports transactions.
        var suffix=type is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb?" ENGINE=InnoDB":"";
        string id(string name)=>engine.EscapeIdentifier(name);
        var attrs=$"{id("tabla")} {bit}, {id("calculo")} {bit}, {id("orden")} {num}, {id("decimales")} {num}, {id("colores")} {text}";
        // PreparedBase and PreparedProfile stay set on the snapshot, so a repeated Save does not
        // create the table again and instead expects it empty. The profile table omits nombre and
        // unidad.
        if(s.BaseOriginal==null&&!s.PreparedBase){engine.ExecuteNonQuery($"CREATE TABLE {id(s.BaseTable)} ({id("elemento")} {num} PRIMARY KEY, {id("nombre")} {text}, {id("unidad")} {text}, {attrs}){suffix}");s.PreparedBase=true;}
        if(s.ProfileOriginal==null&&!s.PreparedProfile){engine.ExecuteNonQuery($"CREATE TABLE {id(s.ProfileTable)} ({id("elemento")} {num} PRIMARY KEY, {attrs}){suffix}");s.PreparedProfile=true;}
        var profileKeyColumns=engine.GetTableSchema(s.ProfileTable);
        // A non-null baseSchema marks that base rows must be inserted, because the base table did
        // not exist at load.
        var baseSchema=s.BaseOriginal==null?engine.GetTableSchema(s.BaseTable):null;
        var baseKey=engine.GetTableSchema(s.BaseTable).Single(c=>c.Name.Equals("elemento",StringComparison.OrdinalIgnoreCase)).Name;
        var profileKey=profileKeyColumns.Single(c=>c.Name.Equals("elemento",StringComparison.OrdinalIgnoreCase)).Name;
        if(s.BaseOriginal==null)using(engine.BeginWriteTransaction(s.BaseTable)){}
        // Every later read and write goes through this transaction's command, so the recheck and
        // the upserts share one unit of work.
        using var tx=engine.BeginWriteTransaction(s.ProfileTable);
        using var cmd=tx.CreateCommand(cancellation);
        DataTable Current(string table){
            cmd.Parameters.Clear();
            cmd.CommandText=$"SELECT * FROM {id(table)} ORDER BY {id(table==s.BaseTable?baseKey:profileKey)}";
            using var reader=cmd.ExecuteReader();
            var result=new DataTable();result.Load(reader);return result;
        }
        // Rechecks both tables inside the transaction, closing the gap after the earlier Check
        // calls.
        if(!Same(s.BaseOriginal,Current(s.BaseTable))||!Same(s.ProfileOriginal,Current(s.ProfileTable)))throw new ArgumentException("Changed");
        // Codes already in the profile are updated; all others are inserted.
        var oldProfile=s.ProfileOriginal?.Rows.Cast<DataRow>().Select(r=>Convert.ToInt32(r["elemento"])).ToHashSet()??new();
        var oldBase=s.BaseOriginal?.Rows.Cast<DataRow>().ToDictionary(r=>Convert.ToInt32(r["elemento"]));
        // Writes the four settings taken from row. On insert, the key comes first. Other writable
        // columns are filled from the definition row when it has that column, else nombre, unidad
        // and colores come from Name, Unit and Legend; columns with no value are left out.
        void Upsert(string table,DataRow row,bool insert,List<DbColumnInfo> schema,DataRow? definition){
            cmd.Parameters.Clear();
            var values=new List<(DbColumnInfo Column,object? Value)>();
            foreach(var(column,source) in new[]{("tabla","Visible"),("calculo","Calculations"),("orden","Order"),("decimales","Decimals")})
                values.Add((schema.Single(c=>c.Name.Equals(column,StringComparison.OrdinalIgnoreCase)),row[source]));
            var key=schema.Single(c=>c.Name.Equals("elemento",StringComparison.OrdinalIgnoreCase));
            if(insert){values.Insert(0,(key,row["ElementId"]));
                foreach(var c in schema.Where(c=>!c.IsAutoIncrement&&!c.IsReadOnly&&values.All(v=>v.Column.Name!=c.Name))){
                    var value=definition!=null&&definition.Table.Columns.Contains(c.Name)?definition[c.Name]:
                        c.Name.Equals("nombre",StringComparison.OrdinalIgnoreCase)?row["Name"]:c.Name.Equals("unidad",StringComparison.OrdinalIgnoreCase)?row["Unit"]:
                        c.Name.Equals("colores",StringComparison.OrdinalIgnoreCase)?row["Legend"]:null;
                    // DBNull is not null, so such values are kept and sent as a null parameter.
                    if(value!=null)values.Add((c,value));
                }
            }
            // Values are converted to the column's CLR type before the engine builds the
            // parameter; DBNull becomes null.
            string P(string name,DbColumnInfo c,object? value){cmd.Parameters.Add(engine.CreateFieldParameter(name,c,value is DBNull?null:Convert.ChangeType(value,c.DataType)));return engine.ParameterPlaceholder(name);}
            var placeholders=values.Select((v,i)=>P("@v"+i,v.Column,v.Value)).ToArray();
            // On PostgreSQL, OVERRIDING SYSTEM VALUE lets an explicit key be inserted into an
            // identity column.
            cmd.CommandText=insert
              ?$"INSERT INTO {id(table)} ({string.Join(",",values.Select(v=>id(v.Column.Name)))}) {(type==BlockDatabaseType.PostgreSql&&key.IsAutoIncrement?"OVERRIDING SYSTEM VALUE ":"")}VALUES ({string.Join(",",placeholders)})"
              :$"UPDATE {id(table)} SET {string.Join(",",values.Select((v,i)=>id(v.Column.Name)+"="+placeholders[i]))} WHERE {id(key.Name)}={P("@id",key,row["ElementId"])}";
            // Any affected-row count other than one is reported as Changed.
            if(cmd.ExecuteNonQuery()!=1)throw new ArgumentException("Changed");
        }
        foreach(DataRow r in s.Draft.Rows){
            cancellation.ThrowIfCancellationRequested();var code=(int)r["ElementId"];
            // A newly created base table receives the Initial row, not the edited Draft row; the
            // edits go only to the profile table.
            if(baseSchema!=null)Upsert(s.BaseTable,baseRows[code],true,baseSchema,null);
            // The profile insert copies extra columns from the base row loaded at startup when one
            // exists.
            Upsert(s.ProfileTable,r,!oldProfile.Contains(code),profileKeyColumns,oldBase?.GetValueOrDefault(code));
        }
        cancellation.ThrowIfCancellationRequested();
        // The commit comes only after every row is written; a cancellation or exception before
        // this point leaves the transaction uncommitted.
        tx.Commit();return s.Draft.Rows.Count;
    }
}
