/*
 * Reads and writes polylines in a deposit's line database: a header table (lins) with one row per
 * line holding its name, user, sector and style; a vertex table with its ordered segments keyed by
 * idlinnew; and an optional sectores table. Each public method either opens an engine through
 * DatabaseEngineFactory and disposes it, or works on an engine the caller owns. Catalog lists
 * headers and sectors, Read loads segments for chosen headers, and Save inserts new lines with
 * their segments in one write transaction. Table and column names are matched case-insensitively
 * against the live schema before any SQL is built.
 */
using System.Data;
using System.Globalization;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.MySql;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

/// <summary>Administrative service for the legacy open-deposit line database.</summary>
public static class LineDatabaseService
{
    /// <summary>
    /// The engine lives only for this call and is disposed once the catalog is built.
    /// </summary>
    public static DatabaseLineCatalog Catalog(DepositInfo deposit, string appDataPath, CancellationToken token = default)
    {
        using var engine = DatabaseEngineFactory.Create(deposit, appDataPath);
        return Catalog(engine, token);
    }

    /// <summary>
    /// Tries the candidate names in the given order and returns the stored spelling of the first
    /// table found, so "linsvertices" wins over "lisvertices" when both exist; the error names only
    /// the first candidate.
    /// </summary>
    private static string Table(IDatabaseEngine engine, params string[] names)
    {
        return names.Select(n => engine.ListTableNames().FirstOrDefault(t => t.Equals(n, StringComparison.OrdinalIgnoreCase)))
               .FirstOrDefault(t => t != null) ?? throw new InvalidOperationException("Missing table: " + names[0]);
    }
    /// <summary>
    /// Returns null both when the column is absent from the row's table and when the field is
    /// DBNull, so callers cannot tell the two apart.
    /// </summary>
    private static object? Value(DataRow row, string name)
    {
        var column=row.Table.Columns.Cast<DataColumn>().FirstOrDefault(c=>c.ColumnName.Equals(name,StringComparison.OrdinalIgnoreCase));
        return column!=null&&!row.IsNull(column)?row[column]:null;
    }
    /// <summary>
    /// A null or absent field yields fallback; any other value is converted with invariant culture,
    /// and a non-numeric one throws from Convert.
    /// </summary>
    private static int Number(DataRow r,string n,int fallback=0){var v=Value(r,n);return v==null?fallback:Convert.ToInt32(v,CultureInfo.InvariantCulture);}
    private static string Text(DataRow r,string n)=>Convert.ToString(Value(r,n),CultureInfo.InvariantCulture)??"";
    /// <summary>
    /// Unlike Number, a coordinate has no default: a null or absent field throws, and so does NaN
    /// or infinity.
    /// </summary>
    private static double Coordinate(DataRow r,string n){var v=Convert.ToDouble(Value(r,n)??throw new InvalidOperationException("Missing coordinate: "+n),CultureInfo.InvariantCulture);if(!double.IsFinite(v))throw new InvalidOperationException("Invalid coordinate: "+n);return v;}

    public static DatabaseLineCatalog Catalog(IDatabaseEngine engine, CancellationToken token = default)
    {
        token.ThrowIfCancellationRequested();
        var heads=Table(engine,"lins");var list=new List<DatabaseLineHeader>();
        // Col maps a logical column name to its stored spelling and escapes it, throwing if the
        // column is missing, so nombre and idlinnew must exist even when the table is empty.
        var schema=engine.GetTableSchema(heads);string Col(string name){var n=schema.FirstOrDefault(c=>c.Name.Equals(name,StringComparison.OrdinalIgnoreCase))?.Name;if(n==null)throw new InvalidOperationException("Missing column: "+name);return engine.EscapeIdentifier(n);}
        foreach(DataRow r in engine.ExecuteQuery($"SELECT * FROM {engine.EscapeIdentifier(heads)} ORDER BY {Col("nombre")}, {Col("idlinnew")}",null).Rows)
        {
            // Rows with a blank name are skipped, not rejected.
            token.ThrowIfCancellationRequested();var name=Text(r,"nombre");if(string.IsNullOrWhiteSpace(name))continue;
            var keyValue=Value(r,"idlinnew")??throw new InvalidOperationException("Missing line identifier: idlinnew");
            // Null style fields default: ancholin and rellenolin to 1, colours and tipolin to 0;
            // closelin is true for any nonzero value, e.g. 2. A null idsector gives a header with
            // no sector.
            list.Add(new DatabaseLineHeader(keyValue,name,Text(r,"user").Trim(),Value(r,"idsector")==null?null:Number(r,"idsector"),Number(r,"colorlin"),Number(r,"tipolin"),Number(r,"ancholin",1),Number(r,"closelin")!=0,Number(r,"rellenolin",1),Number(r,"colorrellenolin")));
        }

        // The `sectores` catalog is optional; sectors referenced by lines but absent from it
        // are listed under their numeric identifier.
        var sectors=new List<DatabaseLineSector>();
        if(engine.ListTableNames().FirstOrDefault(t=>t.Equals("sectores",StringComparison.OrdinalIgnoreCase))is string sectorTable)
        {
            foreach(DataRow r in engine.ExecuteQuery("SELECT * FROM "+engine.EscapeIdentifier(sectorTable),null).Rows)
            {
                token.ThrowIfCancellationRequested();
                // Sector rows with a null idsector are ignored.
                if(Value(r,"idsector")!=null)sectors.Add(new DatabaseLineSector(Number(r,"idsector"),Text(r,"sector")));
            }
        }
        // A sector id such as 7 used by a line but missing from sectores is added with the name
        // "7".
        foreach(var sector in list.Where(l=>l.Sector.HasValue).Select(l=>l.Sector!.Value).Distinct())
            if(!sectors.Any(s=>s.Id==sector))
                sectors.Add(new DatabaseLineSector(sector,sector.ToString(CultureInfo.InvariantCulture)));
        // Sectors are sorted by name with the current culture, ignoring case; headers keep the SQL
        // order of nombre then idlinnew.
        return new DatabaseLineCatalog(list.ToArray(),sectors.OrderBy(s=>s.Name,StringComparer.CurrentCultureIgnoreCase).ToArray());
    }

    public static IReadOnlyList<DatabaseLineData> Read(DepositInfo deposit, string appDataPath,
        IReadOnlyList<DatabaseLineHeader> selected, CancellationToken token = default)
    {
        using var engine=DatabaseEngineFactory.Create(deposit,appDataPath);return Read(engine,selected,token);
    }

    /// <summary>
    /// Runs one parameterised query per selected header, ordered by orden, and returns only headers
    /// with at least one segment, in the order given.
    /// </summary>
    public static IReadOnlyList<DatabaseLineData> Read(IDatabaseEngine engine,IReadOnlyList<DatabaseLineHeader> selected, CancellationToken token = default)
    {
        token.ThrowIfCancellationRequested();
        var table=Table(engine,"linsvertices","lisvertices");
        var schema=engine.GetTableSchema(table);
        // Because idlinnew and orden are resolved while the SQL is built, a missing column throws
        // even for an empty selection.
        string Col(string name){var n=schema.FirstOrDefault(c=>c.Name.Equals(name,StringComparison.OrdinalIgnoreCase))?.Name;if(n==null)throw new InvalidOperationException("Missing column: "+name);return engine.EscapeIdentifier(n);}
        string Num(string n)=>"("+Col(n)+" + 0e0) AS "+Col(n);
        string columns=engine is MySqlDatabaseEngine?string.Join(",",new[]{"x1","y1","z1","x2","y2","z2"}.Select(Num)):"*";
        string sql=$"SELECT {columns} FROM {engine.EscapeIdentifier(table)} WHERE {Col("idlinnew")} = {engine.ParameterPlaceholder("@id")} ORDER BY {Col("orden")}";
        var result=new List<DatabaseLineData>();
        foreach(var header in selected)
        {
            token.ThrowIfCancellationRequested();
            var segments=new List<DatabaseLineSegment>();
            // The header Id is bound as @id, so one SQL text serves every header.
            foreach(DataRow r in engine.ExecuteQuery(sql,new[]{engine.CreateParameter("@id",header.Id)}).Rows)
            {
                // One segment with a missing or non-finite coordinate throws and aborts the whole
                // read.
                token.ThrowIfCancellationRequested();segments.Add(new DatabaseLineSegment(Coordinate(r,"x1"),Coordinate(r,"y1"),Coordinate(r,"z1"),Coordinate(r,"x2"),Coordinate(r,"y2"),Coordinate(r,"z2")));
            }
            if(segments.Count>0)result.Add(new DatabaseLineData(header,segments));
        }
        return result;
    }

    public static int Save(DepositInfo deposit,string appDataPath,IReadOnlyList<DatabaseLineData> lines,CancellationToken cancellation=default)
    {
        using var engine=DatabaseEngineFactory.Create(deposit,appDataPath);return Save(engine,lines,cancellation);
    }

    /// <summary>
    /// Inserts all lines inside one write transaction opened on the lines table, committing only
    /// after every line and segment is written; returns the number of lines saved.
    /// </summary>
    public static int Save(IDatabaseEngine engine,IReadOnlyList<DatabaseLineData> lines,CancellationToken cancellation=default)
    {
        cancellation.ThrowIfCancellationRequested();if(lines.Count==0)throw new ArgumentException("EmptyLines");
        // LineDatabaseSchema.Ensure runs before the table lookups, which throw if either table is
        // still missing afterwards.
        LineDatabaseSchema.Ensure(engine,cancellation);var linesTable=Table(engine,"lins");var verticesTable=Table(engine,"linsvertices","lisvertices");
        var lineSchema=engine.GetTableSchema(linesTable);var vertexSchema=engine.GetTableSchema(verticesTable);
        // Opens and immediately rolls back a write transaction on the vertex table, so a failure
        // to open it surfaces before any line is written.
        using(var probe=engine.BeginWriteTransaction(verticesTable))probe.Rollback();
        var transaction=engine.BeginWriteTransaction(linesTable);
        try{
            // Keys join trimmed user and name with a NUL character and compare case-insensitively,
            // so a new "Pit" clashes with an existing "pit" of the same user but not with another
            // user's.
            var existing=new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            using(var command=transaction.CreateCommand(cancellation))
            {
                command.CommandText=$"SELECT {engine.EscapeIdentifier(RequireColumn(lineSchema,"nombre").Name)}, {engine.EscapeIdentifier(RequireColumn(lineSchema,"user").Name)} FROM {engine.EscapeIdentifier(linesTable)}";
                using var reader=command.ExecuteReader();
                while(reader.Read())existing.Add((Convert.ToString(reader.GetValue(1))?.Trim()+"\0"+Convert.ToString(reader.GetValue(0))?.Trim()));
            }
            // Ids are the first 12 hex digits of a new GUID, so the column must be a string type
            // whose maximum length is zero or less, or at least 12; a length of 10 is rejected.
            var idColumn=RequireColumn(lineSchema,"idlinnew");if(idColumn.DataType!=typeof(string)||idColumn.MaxLength is >0 and <12)throw new ArgumentException("UnsupportedLineId");
            // Each command is reused for every row of its table, which Insert relies on to shape
            // the statement only once.
            using var lineCommand=transaction.CreateCommand(cancellation);using var vertexCommand=transaction.CreateCommand(cancellation);
            foreach(var line in lines)
            {
                cancellation.ThrowIfCancellationRequested();
                var h=line.Header;var name=h.Name.Trim();
                var user=h.User.Trim();
                // A blank name or user, or a line without segments, aborts the save; rows already
                // inserted are never committed.
                if(name.Length==0||user.Length==0||line.Segments.Count==0)throw new ArgumentException("EmptyLines");
                // Adding to existing also catches two lines with the same user and name within
                // this batch.
                if(!existing.Add(user+"\0"+name))throw new ArgumentException("DuplicateName");
                var id=Guid.NewGuid().ToString("N")[..12];
                // The tuple order here fixes the parameter order of lineCommand for every later
                // line.
                Insert(engine,lineCommand,linesTable,lineSchema,("idlinnew",id),("nombre",name),("numerolin",1),("idsector",h.Sector),("user",user),("colorlin",h.Color),("tipolin",h.LineType),("ancholin",h.Width),("closelin",h.Closed),("rellenolin",h.FillMode),("colorrellenolin",h.FillColor));
                int order=0;foreach(var segment in line.Segments)
                {
                    if(new[]{segment.X1,segment.Y1,segment.Z1,segment.X2,segment.Y2,segment.Z2}.Any(v=>!double.IsFinite(v)))throw new ArgumentException("InvalidCoordinates");
                    // orden restarts at 1 for each line and follows the segment order, which Read
                    // uses to restore it.
                    Insert(engine,vertexCommand,verticesTable,vertexSchema,("idlinnew",id),("orden",++order),("x1",segment.X1),("y1",segment.Y1),("z1",segment.Z1),("x2",segment.X2),("y2",segment.Y2),("z2",segment.Z2));
                }
            }
            // Cancellation is checked once more before commit; on any exception the finally block
            // disposes the transaction without committing it.
            cancellation.ThrowIfCancellationRequested();transaction.Commit();return lines.Count;
        }finally{transaction.Dispose();}
    }
    /// <summary>
    /// When lins exists the full catalog is returned; otherwise there are no headers and only the
    /// sectors read from sectores, or none if that table is absent too.
    /// </summary>
    public static DatabaseLineCatalog CatalogForSave(DepositInfo deposit,string appDataPath,CancellationToken token=default)
    {
        token.ThrowIfCancellationRequested();
        using var engine=DatabaseEngineFactory.Create(deposit,appDataPath);
        var tables=engine.ListTableNames();
        if(tables.Any(t=>t.Equals("lins",StringComparison.OrdinalIgnoreCase)))return Catalog(engine,token);
        var sectors=new List<DatabaseLineSector>();
        if(tables.FirstOrDefault(t=>t.Equals("sectores",StringComparison.OrdinalIgnoreCase))is string table)
            foreach(DataRow r in engine.ExecuteQuery("SELECT * FROM "+engine.EscapeIdentifier(table),null).Rows)
            {
                token.ThrowIfCancellationRequested();
                if(Value(r,"idsector")!=null)
                    sectors.Add(new DatabaseLineSector(Number(r,"idsector"),Text(r,"sector")));
            }
        return new DatabaseLineCatalog(Array.Empty<DatabaseLineHeader>(),
            sectors.OrderBy(s=>s.Name,StringComparer.CurrentCultureIgnoreCase).ToArray());
    }
    /// <summary>
    /// Case-insensitive lookup that returns the stored column info or throws naming the requested
    /// column.
    /// </summary>
    internal static DbColumnInfo RequireColumn(List<DbColumnInfo> schema,string name)=>schema.FirstOrDefault(c=>c.Name.Equals(name,StringComparison.OrdinalIgnoreCase))??
        throw new InvalidOperationException("Missing column: "+name);
    internal static object? ConvertValue(DbColumnInfo column,object?value)
    {
        // Null stays null; other values are converted to the column's CLR type with invariant
        // culture, e.g. a true Closed flag becomes 1 for an Int32 column, and the result is passed
        // to DatabaseFieldValue.Validate before binding.
        object? converted=value==null?null:Convert.ChangeType(value,column.DataType,CultureInfo.InvariantCulture);
        DatabaseFieldValue.Validate(column,converted);
        return converted;
    }
    /// <summary>
    /// Typed INSERT over the neutral transaction API. First call shapes the statement and its
    /// parameters; later calls rebind the values and execute the same command.
    /// </summary>
    private static void Insert(IDatabaseEngine engine,DatabaseWriteCommand command,string table,List<DbColumnInfo> schema,params (string Name,object? Value)[] values)
    {
        // Columns are resolved on every call, so a missing column throws before the row executes.
        var columns=values.Select(v=>RequireColumn(schema,v.Name)).ToArray();
        // An empty parameter collection marks a command not yet shaped; parameters are named @p0,
        // @p1 and so on in the order of values, so later calls must pass the same names in the
        // same order.
        if(command.Parameters.Count==0)
        {
            command.CommandText=$"INSERT INTO {engine.EscapeIdentifier(table)} ({string.Join(",",columns.Select(c=>engine.EscapeIdentifier(c.Name)))}) VALUES ({string.Join(",",values.Select((_,i)=>engine.ParameterPlaceholder("@p"+i)))})";
            for(int i=0;i<values.Length;i++)
                command.Parameters.Add(engine.CreateFieldParameter("@p"+i,columns[i],ConvertValue(columns[i],values[i].Value)));
        }
        else
        {
            for(int i=0;i<values.Length;i++)
            {
                // Rebinding reuses parameters by position and turns a null value into
                // DBNull.Value.
                var parameter=(IDataParameter)command.Parameters[i]!;var value=ConvertValue(columns[i],values[i].Value);parameter.Value=value??DBNull.Value;
                // A string's size follows each value, as the first row's length would cut longer names.
                if(parameter is IDbDataParameter d&&parameter.DbType==DbType.String)d.Size=Math.Max(1,value is string s?s.Length:1);
            }
        }
        // Runs on both the first and the rebound calls, writing one row per call.
        command.ExecuteNonQuery();
    }
}
