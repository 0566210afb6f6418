/*
 * Computes one numeric formula for each requested block row and writes the result into one or more
 * destination fields, all inside a single write transaction. Rows are first read with their
 * current field values and the formula value. Only rows whose values change are written. Every
 * requested row is then re-read to confirm it holds the computed values before the commit. MySql,
 * MariaDb and PostgreSql join a ServerWriteStage loaded with the keys and new values, while other
 * engines use batched key predicates and one UPDATE per row; any mismatch throws and the
 * transaction rolls back.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.PostgreSql;
using RMFreeCore.Models;
namespace RMFreeCore.Data.Blocks;
public sealed partial class BlockDatabaseUpdater{
 /// <summary>
 /// Returns counts together with the per-key updates, which include the old values. Progress goes
 /// up to 100 only after the commit.
 /// </summary>
 public BlockDatabaseFormulaResult UpdateFieldsFormula(BlockDataSourceContext context,IReadOnlyCollection<BlockDatabaseKey>blocks,IReadOnlyList<DbColumnInfo>destinations,string expression,CancellationToken cancellation=default,IProgress<int>?progress=null){
  // Every destination must resolve to a schema column, at least one must be given, and names must
  // be distinct (ordinal), or an ArgumentException is thrown. The hash set drops duplicate blocks.
  // If no keys remain, the method returns all-zero counts before any transaction starts.
  cancellation.ThrowIfCancellationRequested();using var engine=Open(context);var schema=engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks);var fields=destinations.Select(f=>schema.GetColumn(f.Name)??throw new ArgumentException("FieldChanged")).ToArray();if(fields.Length is 0||fields.Select(f=>f.Name).Distinct(StringComparer.Ordinal).Count()!=fields.Length)throw new ArgumentException("FieldChanged");var template=DatabaseNumericFormula.Parse(expression,schema,engine.EscapeIdentifier,context.DatabaseInfo.TipoDb==BlockDatabaseType.PostgreSql);var keys=blocks.ToHashSet();var rows=new Dictionary<BlockDatabaseKey,IReadOnlyList<BlockDatabaseFieldUpdate>>();if(keys.Count==0)return new(new(0,0,0,0,0),rows);
  // Key columns take their schema spelling when present, else the literal name. LoadKeys progress
  // is scaled by 25/100, so a reported 100 becomes 25.
  var table=engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks);var names=new[]{"idx","idy","idz"}.Select(n=>schema.GetColumn(n)?.Name??n).Select(engine.EscapeIdentifier).ToArray();var whereCore=PostgreSqlSqlNames.Prepare(engine,context.DatabaseInfo.NombreTablaBlks,context.WhereClause,schema);var stage=context.DatabaseInfo.TipoDb is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb or BlockDatabaseType.PostgreSql?new ServerWriteStage(engine,context,fields):null;try{stage?.LoadKeys(keys,cancellation,n=>progress?.Report(n*25/100));using var transaction=engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);bool committed=false;var changed=new List<BlockDatabaseKey>();
  // Reads key columns, then the destination fields, then (on the first read) the formula value:
  // each row becomes one update per field with the stored value as OldValue, and a key whose
  // value changes is listed in changed. Given expected, the rows are the re-read after writing,
  // which must hold the written values for exactly that many keys.
  void ReadBlockDatabaseFieldUpdates(DatabaseWriteCommand command,int keyCount,int? expected=null){
   using var reader=command.ExecuteReader();int seen=0;var read=new HashSet<BlockDatabaseKey>();
   while(reader.Read()){
    cancellation.ThrowIfCancellationRequested();
    // The first three columns are taken as the key, because every SELECT below lists idx, idy and
    // idz first.
    var key=new BlockDatabaseKey(Convert.ToInt32(reader[0]),Convert.ToInt32(reader[1]),Convert.ToInt32(reader[2]));
    // Rows for keys outside the requested set are ignored. A key returned twice in one read means
    // the key columns don't pick out a single row, so the update stops.
    if(!keys.Contains(key))continue;if(!read.Add(key))throw new ArgumentException("AmbiguousKeys");
    // Field i sits at column keyCount+i; for example, with 3 key columns and 2 fields, the fields
    // are columns 3 and 4 and the formula value is column 5.
    object? Stored(int i)=>reader.IsDBNull(keyCount+i)?null:reader.GetValue(keyCount+i);
    if(expected is null){
     object? result=reader.IsDBNull(keyCount+fields.Length)?null:reader.GetValue(keyCount+fields.Length);
     // The single formula value is converted separately for each destination column's type.
     var updates=fields.Select((f,i)=>new BlockDatabaseFieldUpdate(f,ConvertFor(f,result,key)){OldValue=Stored(i)}).ToArray();
     rows[key]=updates;if(updates.Any(u=>!SameValue(u.OldValue,u.Value)))changed.Add(key);
    }else{
     // During the re-read, any field that differs from the value computed for that key means the
     // row changed in the meantime.
     if(fields.Select((_,i)=>Stored(i)).Where((v,i)=>!SameValue(v,rows[key][i].Value)).Any())throw new ArgumentException("DatabaseChanged");
     seen++;
    }
   }
   // seen counts only requested, distinct keys, so a row missing from the re-read fails here.
   if(expected is not null&&seen!=expected)throw new ArgumentException("DatabaseChanged");
  }try{if(stage is not null){using var selection=transaction.CreateCommand(cancellation);
     // The staged read is ordered by key and ends with the engine's lock suffix. The WHERE filter
     // applies to this first read and not to the re-read.
     selection.CommandTimeout=300;var columns=string.Join(",",names.Concat(fields.Select(f=>engine.EscapeIdentifier(f.Name))).Select(f=>$"{table}.{f}"));selection.CommandText=$"SELECT {columns},({template}) FROM {table} INNER JOIN {stage.Requested} ON {stage.TargetJoin(stage.Requested)}{(string.IsNullOrWhiteSpace(whereCore)?"":" WHERE ("+whereCore+")")} ORDER BY {string.Join(",",names.Select(n=>table+"."+n))}{stage.LockSuffix}";ReadBlockDatabaseFieldUpdates(selection,names.Length);
    }else foreach(var part in keys.Chunk(Math.Max(1,Math.Min(100,engine.KeyBatchSize)))){using var read=transaction.CreateCommand(cancellation);var predicate=KeyPredicate(engine,read,names,part,whereCore);read.CommandText=$"SELECT {string.Join(",",names.Concat(fields.Select(f=>engine.EscapeIdentifier(f.Name))))},({template}) FROM {table} WHERE {predicate}";ReadBlockDatabaseFieldUpdates(read,names.Length);}
  // Any requested key that was not returned, whether missing or excluded by the filter, aborts the
  // whole update.
  if(rows.Count!=keys.Count)throw new ArgumentException("DatabaseChanged");progress?.Report(35);
  // The action stage takes each changed row's new field values. Only
  // changed rows are written, and the affected count must equal the number of changed rows. Staged
  // progress runs from 35 to 45, and row-by-row progress from 35 to 80. The long multiply avoids
  // overflow on large counts.
  int affected=0;if(stage is not null&&changed.Count>0){stage.LoadActions(changed,k=>[..rows[k].Select(u=>u.Value)],transaction,cancellation,n=>progress?.Report(35+10*n/Math.Max(1,changed.Count)));using var update=transaction.CreateCommand(cancellation);update.CommandTimeout=300;var values=string.Join(",",fields.Select((f,i)=>$"{engine.EscapeIdentifier(f.Name)}={stage.Actions}.{stage.Q(stage.Values[i])}"));update.CommandText=stage.Pg?$"UPDATE {table} SET {values} FROM {stage.Actions} WHERE {stage.TargetJoin(stage.Actions)}":$"UPDATE {table} INNER JOIN {stage.Actions} ON {stage.TargetJoin(stage.Actions)} SET {values}";affected=update.ExecuteNonQuery();if(affected!=changed.Count)throw new ArgumentException("DatabaseChanged");}else if(stage is null)foreach(var key in changed){using var set=transaction.CreateCommand(cancellation);var assignments=new List<string>();foreach(var item in rows[key]){var p="@f"+set.Parameters.Count;set.Parameters.Add(engine.CreateFieldParameter(p,item.Column,item.Value));assignments.Add(engine.EscapeIdentifier(item.Column.Name)+"="+engine.ParameterPlaceholder(p));}var predicate=KeyPredicate(engine,set,names,new[]{key},whereCore);set.CommandText=$"UPDATE {table} SET {string.Join(",",assignments)} WHERE {predicate}";if(set.ExecuteNonQuery()!=1)throw new ArgumentException("DatabaseChanged");affected++;progress?.Report(35+(int)(45L*affected/Math.Max(1,changed.Count)));}
  // The re-read omits the WHERE filter, since the written values may no longer match it. In the
  // batched path each chunk must return exactly its own number of keys.
  if(stage is not null)using(var final=transaction.CreateCommand(cancellation)){final.CommandTimeout=300;final.CommandText=$"SELECT {string.Join(",",names.Concat(fields.Select(f=>engine.EscapeIdentifier(f.Name))).Select(n=>table+"."+n))} FROM {table} INNER JOIN {stage.Requested} ON {stage.TargetJoin(stage.Requested)}";ReadBlockDatabaseFieldUpdates(final,names.Length,keys.Count);}else foreach(var part in keys.Chunk(Math.Max(1,Math.Min(100,engine.KeyBatchSize)))){using var final=transaction.CreateCommand(cancellation);var predicate=KeyPredicate(engine,final,names,part,null);final.CommandText=$"SELECT {string.Join(",",names.Concat(fields.Select(f=>engine.EscapeIdentifier(f.Name))))} FROM {table} WHERE {predicate}";ReadBlockDatabaseFieldUpdates(final,names.Length,part.Length);}
  // committed is set before Commit, so a failing Commit is rolled back and rethrown wrapped. The
  // counts are requested keys, written rows, unchanged rows, zero, and dropped duplicates; for
  // example, 5 blocks with one repeat give 4 keys, and 3 written rows leave 1 unchanged and 1
  // duplicate. If cancellation was requested, the catch throws OperationCanceledException instead
  // of the original error.
  cancellation.ThrowIfCancellationRequested();committed=true;transaction.Commit();progress?.Report(100);return new(new(keys.Count,affected,keys.Count-affected,0,blocks.Count-keys.Count),rows);
 }catch(Exception e){try{transaction.Rollback();}catch(Exception rollback){throw new BlockDatabaseDeleteException(new AggregateException(e,rollback));}if(committed)throw new BlockDatabaseDeleteException(e);cancellation.ThrowIfCancellationRequested();throw;}}finally{stage?.Dispose();}}};
