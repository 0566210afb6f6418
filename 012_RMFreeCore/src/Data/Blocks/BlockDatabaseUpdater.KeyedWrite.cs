/*
 * Writes one value, or a per-key value, into a column of the blocks table, or deletes rows, for an
 * exact set of IDX/IDY/IDZ keys inside a single write transaction. Execute removes duplicate keys
 * and checks that the target column still matches the live schema. Large key sets on
 * PostgreSQL/MySQL connections go to a staged path that loads keys into helper tables and runs one
 * joined statement. Access over OleDb can take a staged path of its own. Everything else runs
 * chunked, parameterised key predicates. Each path first reads the matching rows, rejects stray or
 * duplicate keys, and skips rows already holding the target value.
 */
using System.Data;
using System.Data.OleDb;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Data.Infrastructure.PostgreSql;
using RMFreeCore.Data.Infrastructure.Server;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

public sealed partial class BlockDatabaseUpdater
{
/// <summary>Updates an exact IDX/IDY/IDZ key set in one transaction; progress 0-100.</summary>
    private BlockDatabaseUpdateResult Execute(BlockDataSourceContext context, IReadOnlyCollection<BlockDatabaseKey> blocks, DbColumnInfo? field, object? value, CancellationToken cancellation, IProgress<int>? progress, Dictionary<BlockDatabaseKey, object?>? rowValues = null, IProgress<BlockDatabaseDeleteProgress>? deleteProgress = null, bool requireAll = false, IReadOnlyCollection<BlockDatabaseExpectedRow>? expectedRows = null)
    {
        // A context without a database source is rejected before any connection is opened.
        ArgumentNullException.ThrowIfNull(context); ArgumentNullException.ThrowIfNull(blocks); if (!HasSource(context)) throw new ArgumentException("NoDatabaseSource");
        cancellation.ThrowIfCancellationRequested(); deleteProgress?.Report(new BlockDatabaseDeleteProgress("Validating",0,blocks.Count, 0));
        // Repeated keys collapse here, and the difference from blocks.Count is later reported as
        // the repeat count.
        var distinct=new HashSet<BlockDatabaseKey>(); foreach(var key in blocks){cancellation.ThrowIfCancellationRequested();distinct.Add(key);}
        // An empty key set returns an all-zero result without opening the engine.
        if(distinct.Count==0)return new BlockDatabaseUpdateResult(0,0,0,0,0);
        using var engine=Open(context);var schema=engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks);BlockWriteExpectation? expected=expectedRows==null?null:new(expectedRows,schema,distinct);var where=PostgreSqlSqlNames.Prepare(engine,context.DatabaseInfo.NombreTablaBlks,context.WhereClause,schema);
        if(field!=null)
        {
            var live=schema.SingleOrDefault(c=>c.Name.Equals(field.Name,StringComparison.OrdinalIgnoreCase));
            // Any difference between the caller's column description and the live column (type,
            // nullability, length, precision, scale or SQL type name), or a column that may not be
            // updated, fails the whole write with "FieldChanged".
            if(live==null||!CanUpdateField(live)||live.DataType!=field.DataType||live.IsNullable!=field.IsNullable||live.MaxLength!=field.MaxLength||live.NumericPrecision!=field.NumericPrecision||live.NumericScale!=field.NumericScale||live.SqlTypeName!=field.SqlTypeName)throw new ArgumentException("FieldChanged");
            field=live;
            // With per-key values, the caller's dictionary is rewritten in place, key by key.
            if(rowValues==null)value=Copy(value); else foreach(var key in rowValues.Keys.ToArray())rowValues[key]=Copy(rowValues[key]);
        }
        // A delete passes an empty edit list; a field update passes one edit.
        if(ServerBatch(engine, distinct.Count))
            return ExecuteServerStaged(engine,context,distinct,blocks.Count-distinct.Count,field==null?[]:[new(field,value,null)],rowValues,where,requireAll,cancellation,progress,deleteProgress,expected);
        // Access switches to a staged path at the same 256-key threshold, but only when the write
        // connection is OleDb and no expected rows are given, as that path does not check them.
        if(expected==null&&distinct.Count>=256&&engine is AccessDatabaseEngine access&&access.WriteConnection is OleDbConnection connection)return ExecuteAccessStaged(access,connection,context,distinct,blocks.Count-distinct.Count,field,value,rowValues,cancellation,progress,deleteProgress,null,requireAll);
        // committed is set just before Commit, so the catch can tell a failed commit apart from an
        // earlier failure.
        using var transaction=engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);var committed=false;
        // On any failure the transaction is rolled back. A failed rollback is wrapped together
        // with the original error, and a failed commit is wrapped alone. Otherwise a pending
        // cancellation surfaces as OperationCanceledException ahead of the original exception.
        try
        {
            // Key columns take the schema's own spelling when found and fall back to the lowercase
            // names, then are escaped. A batch size of zero or less is refused.
            var table=engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks);var columns=new[]{"idx","idy","idz"}.Select(name=>schema.FirstOrDefault(c=>c.Name.Equals(name,StringComparison.OrdinalIgnoreCase))?.Name??name).Select(engine.EscapeIdentifier).ToArray();var batch=engine.KeyBatchSize;if(batch<=0)throw new InvalidOperationException("Invalid database batch size.");
            // percent starts at -1, so the first chunk always reports progress.
            var deleted=0;var updated=0;var matched=0;var completed=0;var percent=-1;
            foreach(var group in distinct.Chunk(batch))
            {
                cancellation.ThrowIfCancellationRequested();
                using var command=transaction.CreateCommand(cancellation);var predicate=KeyPredicate(engine,command,columns,group,where);
                if(expected!=null&&field!=null)
                {
                    // With expected rows, a self-assignment UPDATE writes to every row in the
                    // chunk before it is read. Its affected count must equal the chunk size, so
                    // any missing key fails with "DatabaseChanged".
                    command.CommandText=$"UPDATE {table} SET {engine.EscapeIdentifier(field.Name)} = {engine.EscapeIdentifier(field.Name)} WHERE {predicate}";
                    if(command.ExecuteNonQuery()!=group.Length)throw new ArgumentException("DatabaseChanged");
                }
                // Result columns are idx, idy, idz, then the edited field at index 3 if present,
                // then the expected fields starting at 3 or 4.
                command.CommandText="SELECT "+string.Join(", ",columns)+(field==null?"":", "+engine.EscapeIdentifier(field.Name))+(expected==null||expected.Fields.Length==0?"":", "+string.Join(",",expected.Fields.Select(f=>engine.EscapeIdentifier(f.Name))))+$" FROM {table} WHERE {predicate}";
                var deletes=new HashSet<BlockDatabaseKey>();var found=new HashSet<BlockDatabaseKey>();var requested=group.ToHashSet();
                using(var reader=command.ExecuteReader())while(reader.Read())
                {
                    cancellation.ThrowIfCancellationRequested();var key=new BlockDatabaseKey(Convert.ToInt32(reader.GetValue(0)),Convert.ToInt32(reader.GetValue(1)),Convert.ToInt32(reader.GetValue(2)));
                    // A row whose key was not requested, or a key seen twice in the same chunk,
                    // means the key columns do not identify rows uniquely.
                    if(!requested.Contains(key)||!deletes.Add(key))throw new ArgumentException("AmbiguousKeys");
                    expected?.Verify(key,i=>reader.IsDBNull(i+(field==null?3:4))?null:reader.GetValue(i+(field==null?3:4)));
                    // Rows already holding the target value are left out of found. object.Equals
                    // compares boxed values, so an equal number stored as a different type counts
                    // as a change.
                    if(field!=null&&Equals(reader.IsDBNull(3)?null:reader.GetValue(3),rowValues==null?value:rowValues[key]))continue;
                    found.Add(key);
                }
                // Example: a chunk of 4 keys where 3 rows exist and 1 already holds the value adds
                // 3 to matched and 1 to deleted, leaving 2 in found. deleted therefore counts
                // unchanged rows when a field is set, and stays zero for deletes.
                cancellation.ThrowIfCancellationRequested();if(requireAll&&deletes.Count!=group.Length)throw new ArgumentException("DatabaseChanged");matched+=deletes.Count;deleted+=deletes.Count-found.Count;
                if(found.Count>0)
                {
                    // For deletes, found equals every matched row, so the chunk's predicate is
                    // reused. Updates group the keys by target value and issue one parameterised
                    // UPDATE per distinct value. Every statement's affected count must match
                    // exactly.
                    if(field==null){command.CommandText="DELETE FROM "+table+" WHERE "+predicate;var changed=command.ExecuteNonQuery();if(changed!=found.Count)throw new ArgumentException("DatabaseChanged");updated+=changed;}
                    else foreach(var item in found.GroupBy(k=>rowValues==null?value:rowValues[k])){cancellation.ThrowIfCancellationRequested();command.Parameters.Clear();var parameter=engine.CreateFieldParameter("@value",field,item.Key);command.Parameters.Add(parameter);predicate=KeyPredicate(engine,command,columns,item,where);command.CommandText=$"UPDATE {table} SET {engine.EscapeIdentifier(field.Name)} = {engine.ParameterPlaceholder(parameter.ParameterName)} WHERE {predicate}";var changed=command.ExecuteNonQuery();if(changed!=item.Count())throw new ArgumentException("DatabaseChanged");updated+=changed;}
                }
                completed+=group.Length;
                // The percentage uses long arithmetic and is reported only when it changes; for
                // example, 300 of 1000 keys gives 30.
                deleteProgress?.Report(new BlockDatabaseDeleteProgress("Writing",completed,distinct.Count,updated));var currentPercent=(int)(completed*100L/distinct.Count);if(currentPercent!=percent){progress?.Report(currentPercent);percent=currentPercent;}
            }
            // The result holds the distinct key count, rows written, rows left unchanged, keys
            // with no matching row, and repeated input keys.
            cancellation.ThrowIfCancellationRequested();committed=true;transaction.Commit();return new(distinct.Count,updated,deleted,distinct.Count-matched,blocks.Count-distinct.Count);
        }
        catch(Exception ex){try{transaction.Rollback();}catch(Exception roll){throw new BlockDatabaseDeleteException(new AggregateException(ex,roll));}if(committed)throw new BlockDatabaseDeleteException(ex);cancellation.ThrowIfCancellationRequested();throw;}
    }
    private static string KeyPredicate(IDatabaseEngine engine, DatabaseWriteCommand command, string[] columns, IEnumerable<BlockDatabaseKey> keys, string sourceFilter){var terms=new List<string>();foreach(var key in keys){var parts=new List<string>();var values=new[]{key.X,key.Y,key.Z};for(var i=0;i<3;i++){var parameter=engine.CreateParameter("@p"+command.Parameters.Count,values[i]);parameter.DbType=System.Data.DbType.Int32;command.Parameters.Add(parameter);parts.Add(columns[i]+" = "+engine.ParameterPlaceholder(parameter.ParameterName));}terms.Add("("+string.Join(" AND ",parts)+")");}var keyPredicate="("+string.Join(" OR ",terms)+")";return string.IsNullOrWhiteSpace(sourceFilter)?keyPredicate:keyPredicate+" AND ("+sourceFilter+")";}
    /// <summary>
    /// The staged server path requires at least 256 distinct keys and a write connection from
    /// Npgsql or MySqlConnector.
    /// </summary>
    private static bool ServerBatch(IDatabaseEngine engine,int count)=>count>=256&&engine is ServerDatabaseEngineBase&&(((ServerDatabaseEngineBase)engine).WriteConnection is Npgsql.NpgsqlConnection||((ServerDatabaseEngineBase)engine).WriteConnection is MySqlConnector.MySqlConnection);
    /// <summary>
    /// Staged server write: the keys go into a stage table, matching rows are scanned with a join,
    /// the keys to change go into an actions table, and one joined DELETE or UPDATE runs.
    /// </summary>
    private static BlockDatabaseUpdateResult ExecuteServerStaged(DatabaseEngineBase engine,BlockDataSourceContext context,HashSet<BlockDatabaseKey> keys,int repeated,IReadOnlyList<BlockDatabaseFieldUpdate> edits,Dictionary<BlockDatabaseKey,object?>? rowValues,string filter,bool requireAll,CancellationToken token,IProgress<int>? progress,IProgress<BlockDatabaseDeleteProgress>? detailed,BlockWriteExpectation? guard=null)
    {
        // Only per-key values need a staged value column; a single shared value is sent as a
        // parameter instead.
        var fields=rowValues==null?Array.Empty<DbColumnInfo>():new[]{edits[0].Column};
        using var stage=new ServerWriteStage(engine,context,fields);stage.LoadKeys(keys,token,n=>detailed?.Report(new BlockDatabaseDeleteProgress("Resolving",n,keys.Count,0)));
        using var transaction=engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);var committed=false;
        // The catch mirrors Execute: rollback, wrapping on rollback or commit failure, and
        // cancellation taking precedence.
        try
        {
            var found=new HashSet<BlockDatabaseKey>();var changed=new List<BlockDatabaseKey>();
            // Column layout is the three axes, then the edit columns from index 3, then guard
            // fields after the edits. With no edits every found row is marked for deletion;
            // otherwise a row is marked when any edit differs.
            using(var scan=transaction.CreateCommand(token)){scan.CommandTimeout=300;var columns=string.Join(",",stage.TargetAxes.Concat(edits.Select(e=>e.Column.Name)).Concat(guard?.Fields.Select(f=>f.Name)??[]).Select(stage.Q));var extra=string.IsNullOrWhiteSpace(filter)?"":" WHERE ("+filter+")";scan.CommandText=$"SELECT {columns} FROM {stage.Table} INNER JOIN {stage.Requested} ON {stage.TargetJoin(stage.Requested)}{extra} ORDER BY {string.Join(",",stage.TargetAxes.Select(stage.Q))}{stage.LockSuffix}";using var reader=scan.ExecuteReader();while(reader.Read()){token.ThrowIfCancellationRequested();var key=new BlockDatabaseKey(Convert.ToInt32(reader[0]),Convert.ToInt32(reader[1]),Convert.ToInt32(reader[2]));if(!keys.Contains(key)||!found.Add(key))throw new ArgumentException("AmbiguousKeys");guard?.Verify(key,i=>reader.IsDBNull(i+3+edits.Count)?null:reader.GetValue(i+3+edits.Count));var wanted=edits.Count==0;for(var i=0;i<edits.Count;i++)if(!Equals(reader.IsDBNull(i+3)?null:reader.GetValue(i+3),rowValues==null?edits[i].Value:rowValues[key]))wanted=true;if(wanted)changed.Add(key);}}
            // With requireAll, every requested key must exist under the filter.
            if(requireAll&&found.Count!=keys.Count)throw new ArgumentException("DatabaseChanged");
            stage.LoadActions(changed,k=>rowValues==null?Array.Empty<object?>():new[]{rowValues[k]},transaction,token,n=>detailed?.Report(new BlockDatabaseDeleteProgress("Comparing",n,keys.Count,0)));var affected=0;
            // PostgreSQL uses DELETE ... USING and UPDATE ... FROM; the other dialect uses joined
            // DELETE/UPDATE syntax, with WHERE 1=1 so the filter can always be appended with AND.
            // The affected count must equal the number of changed keys.
            if(changed.Count>0){using var command=transaction.CreateCommand(token);command.CommandTimeout=300;var extra=string.IsNullOrWhiteSpace(filter)?"":" AND ("+filter+")";var join=stage.TargetJoin(stage.Actions);if(edits.Count==0)command.CommandText=stage.Pg?$"DELETE FROM {stage.Table} USING {stage.Actions} WHERE {join}{extra}":$"DELETE {stage.Table} FROM {stage.Table} INNER JOIN {stage.Actions} ON {join} WHERE 1=1{extra}";else{var parts=new List<string>();for(var i=0;i<edits.Count;i++){string value;if(rowValues!=null)value=stage.Actions+"."+stage.Q(stage.Values[i]);else{var parameter="@value"+i;command.Parameters.Add(engine.CreateFieldParameter(parameter,edits[i].Column,edits[i].Value));value=engine.ParameterPlaceholder(parameter);}parts.Add((stage.Pg?"":stage.Table+".")+stage.Q(edits[i].Column.Name)+"="+value);}var set=string.Join(",",parts);command.CommandText=stage.Pg?$"UPDATE {stage.Table} SET {set} FROM {stage.Actions} WHERE {join}{extra}":$"UPDATE {stage.Table} INNER JOIN {stage.Actions} ON {join} SET {set} WHERE 1=1{extra}";}affected=command.ExecuteNonQuery();if(affected!=changed.Count)throw new ArgumentException("DatabaseChanged");}
            // Progress stops at 99 until Commit succeeds, then reports 100. The third result value
            // counts found rows that were already up to date.
            detailed?.Report(new BlockDatabaseDeleteProgress("Committing",keys.Count,keys.Count,99));progress?.Report(99);token.ThrowIfCancellationRequested();committed=true;transaction.Commit();detailed?.Report(new BlockDatabaseDeleteProgress("Completed",keys.Count,keys.Count,100));progress?.Report(100);return new(keys.Count,affected,found.Count-changed.Count,keys.Count-found.Count,repeated);
        }
        catch(Exception ex){try{transaction.Rollback();}catch(Exception rollback){throw new BlockDatabaseDeleteException(new AggregateException(ex,rollback));}if(committed)throw new BlockDatabaseDeleteException(ex);token.ThrowIfCancellationRequested();throw;}
    }
    /// <summary>
    /// Looks for a primary-key column named id or id1 on an Access table, other than the edited
    /// column. It returns null when none qualifies or its type is not text, integer, double,
    /// decimal or Guid.
    /// </summary>
    private static DbColumnInfo? AccessWriteIdentity(AccessDatabaseEngine engine,OleDbConnection connection,string table,DbColumnInfo? edited)
    {
        // Only the first schema row of each primary-key index is considered, and table and column
        // names match case-insensitively.
        var index=connection.GetSchema("Indexes").Rows.Cast<System.Data.DataRow>().Where(r=>string.Equals(Convert.ToString(r["TABLE_NAME"]),table,StringComparison.OrdinalIgnoreCase)).GroupBy(r=>Convert.ToString(r["INDEX_NAME"])!,StringComparer.OrdinalIgnoreCase).Where(g=>g.First().Field<bool>("PRIMARY_KEY")).Select(g=>g.First()).Where(r=>new[]{"id","id1"}.Contains(Convert.ToString(r["COLUMN_NAME"])!,StringComparer.OrdinalIgnoreCase)).OrderByDescending(r=>r.Field<bool>("PRIMARY_KEY")).FirstOrDefault(r=>!string.Equals(Convert.ToString(r["COLUMN_NAME"]),edited?.Name,StringComparison.OrdinalIgnoreCase));
        if(index==null)return null;
        // The name and edited-column checks are repeated on the chosen row before it is accepted.
        var name=Convert.ToString(index["COLUMN_NAME"])!;if(name.Equals(edited?.Name,StringComparison.OrdinalIgnoreCase)||!name.Equals("id",StringComparison.OrdinalIgnoreCase)&&!name.Equals("id1",StringComparison.OrdinalIgnoreCase))return null;
        var column=engine.GetTableSchema(table).SingleOrDefault(c=>c.Name.Equals(name,StringComparison.OrdinalIgnoreCase));if(column==null||(column.DataType!=typeof(string)&&column.DataType!=typeof(int)&&column.DataType!=typeof(short)&&column.DataType!=typeof(long)&&column.DataType!=typeof(double)&&column.DataType!=typeof(decimal)&&column.DataType!=typeof(Guid)))return null;return column;
    }
    /// <summary>
    /// Maps the column to an Access DDL type. Text length is clamped to 1..255 with a default of
    /// 255, so MaxLength 500 gives TEXT(255). long and decimal both fall through to DECIMAL, with
    /// precision defaulting to 28 and scale to 0.
    /// </summary>
    private static string AccessIdentityStorage(DbColumnInfo c)=>c.DataType==typeof(string)?$"TEXT({Math.Clamp(c.MaxLength??255,1,255)})":c.DataType==typeof(int)?"LONG":c.DataType==typeof(short)?"SHORT":c.DataType==typeof(double)?"DOUBLE":c.DataType==typeof(Guid)?"GUID":$"DECIMAL({c.NumericPrecision??28},{c.NumericScale??0})";
}
