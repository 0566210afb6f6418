/*
 * Applies one bulk delete or field update to the Access block table through a temporary staging
 * table that holds the requested XYZ keys. Keys are first loaded on a separate connection, in
 * packages, either by importing generated CSV files through the text driver or by parameterized
 * inserts. A bulk write session then indexes the stage and, inside one transaction, rejects
 * ambiguous keys, marks which keys exist within the context scope and skips updates whose values
 * already match. It then writes either in one statement or per batch, checking affected counts
 * against what the stage predicts before committing. Every path ends by dropping the staging
 * tables and deleting the temporary files.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Models;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Diagnostics;
using System.Text;
using System.Runtime.InteropServices;
using System.Threading;
using System.Globalization;

namespace RMFreeCore.Data.Blocks;

public sealed partial class BlockDatabaseUpdater {

   /// <summary>
   /// Edits, stage names and join predicates are built first; the outer finally removes whatever
   /// the load created, and the inner transaction rolls back whenever any count check fails. With
   /// rowValues each key carries its own value, so loading goes row by row; without it, every key
   /// receives the same edit values.
   /// </summary>
   private static BlockDatabaseUpdateResult ExecuteAccessStaged(AccessDatabaseEngine engine, OleDbConnection connection, BlockDataSourceContext context, HashSet<BlockDatabaseKey> keys, int repeated, DbColumnInfo? field, object? value, Dictionary<BlockDatabaseKey, object?>? rowValues, CancellationToken cancellation, IProgress<int>? progress, IProgress<BlockDatabaseDeleteProgress>? detailed, IReadOnlyList<BlockDatabaseFieldUpdate>? additionalEdits = null, bool requireAll = false) {
      // The primary field edit, when present, is index 0 and maps to rm_value/rm_original; value
      // mode only fills parameter 4, that is the index 0 column, per row.
      var edits = (field == null ? Array.Empty<BlockDatabaseFieldUpdate>() : new[] { new BlockDatabaseFieldUpdate(field, value) }).Concat(additionalEdits ?? Array.Empty<BlockDatabaseFieldUpdate>()).ToArray();
      // The GUID suffix in "N" format gives each call its own stage table, so concurrent or
      // leftover stages do not collide.
      string stage = Quote("rm_" + (field == null ? "delete_" : "update_") + Guid.NewGuid().ToString("N"));
      string table = Quote(context.DatabaseInfo.NombreTablaBlks);
      string[] axes = ["idx", "idy", "idz"], stagedAxes = ["rm_x", "rm_y", "rm_z"];
      string joinPredicate = string.Join(" AND ", axes.Select((axis, i) => $"{table}.{Quote(axis)}={stage}.{stagedAxes[i]}"));
      // A non-null identity column makes writes join on the stored row identity; null falls back
      // to joining on idx/idy/idz, which the session note reports as XYZ.
      DbColumnInfo? targetField = AccessWriteIdentity(engine, connection, context.DatabaseInfo.NombreTablaBlks, field);
      string fullJoin = $"{table} INNER JOIN {stage} ON {joinPredicate}";
      // At 100,000 keys or more the write runs as one UPDATE or DELETE instead of per-batch
      // statements, and no package table is created.
      bool writeInOneStatement = keys.Count >= 100_000;
      string packageTable = Quote(stage.Trim('[', ']') + "_package");
      string packageJoinPredicate = string.Join(" AND ", axes.Select((axis, i) => $"{table}.{Quote(axis)}={packageTable}.{stagedAxes[i]}"));
      // Used only by the per-batch identity path, where the package table holds one batch's found
      // rows.
      string joinSource = targetField != null ? $"{packageTable} INNER JOIN {table} ON {table}.{Quote(targetField.Name)} = {packageTable}.[rm_target_id]" : fullJoin;
      // Parentheses keep an OR inside the caller's WHERE clause from escaping the AND it is
      // appended with.
      string scope = string.IsNullOrWhiteSpace(context.WhereClause) ? "" : " AND (" + context.WhereClause + ")";
      int staged = 0, deleted = 0;
      // Detailed progress always reports against keys.Count and the running affected total, while
      // the plain progress receives only the percentage.
      void Report(string name, int processed, int percent) { detailed?.Report(new BlockDatabaseDeleteProgress(name, processed, keys.Count, deleted)); progress?.Report(percent); }
      int Count(string where, ref AccessBulkWriteSession? session) => Convert.ToInt32(session!.First($"SELECT COUNT(*) FROM {stage} WHERE {where}", cancellation)![0], CultureInfo.InvariantCulture);
      // The SET list that copies each edit's new value from the staged (or package) table.
      string Apply(string source) => string.Join(",", edits.Select((edit, i) => $"{table}.{Quote(edit.Column.Name)}={source}.[{IndexField(i)}]"));
      // Value mode disables the CSV import, so loading always uses the parameterized insert.
      bool valueMode = rowValues != null;
      var timer = Stopwatch.StartNew();
      OleDbConnection? loadConnection = null;
      string bulkPath = Path.Combine(Path.GetTempPath(), stage.Trim('[', ']'));
      var bulkFiles = new List<string>();
      bool stageCreated = false, packageCreated = false;
      string? textLoadError = null; var prepare = Stopwatch.StartNew();
      try {
         // The main connection is closed while a separate load connection does the staging work,
         // and it is closed again before the bulk session opens its own.
         connection.Close();
         Report("Loading", 0, 0);
         loadConnection = new OleDbConnection(connection.ConnectionString);
         loadConnection.Open();
         {using var cmd = loadConnection.CreateCommand();
         cmd.CommandTimeout = 0;
         if (field != null) {
            var selectedColumns = edits.SelectMany((edit, i) => new[] { $"{Quote(edit.Column.Name)} AS [{IndexField(i)}]", $"{Quote(edit.Column.Name)} AS [{OriginalField(i)}]" });
            // SELECT INTO with WHERE 1=0 creates an empty table whose value and original columns
            // copy the types of the edited columns, two per edit.
            cmd.CommandText = $"SELECT {string.Join(",", selectedColumns)} INTO {stage} FROM {table} WHERE 1=0";
            cmd.ExecuteNonQuery(); stageCreated = true;
            foreach (string metadata in new[] { "[rm_x] LONG", "[rm_y] LONG", "[rm_z] LONG", "[rm_batch] LONG", "[rm_found] LONG" }) {
               cmd.CommandText = "ALTER TABLE " + stage + " ADD COLUMN " + metadata;
               cmd.ExecuteNonQuery();
            }
         } else {
            // Deletes need no value columns, only the key axes and the batch and found flags.
            cmd.CommandText = "CREATE TABLE " + stage + " ([rm_x] LONG NOT NULL, [rm_y] LONG NOT NULL, [rm_z] LONG NOT NULL, [rm_batch] LONG, [rm_found] LONG)";
            cmd.ExecuteNonQuery(); stageCreated = true;
         }
         if (targetField != null) {
            cmd.CommandText = "ALTER TABLE " + stage + " ADD COLUMN [rm_target_id] " + AccessIdentityStorage(targetField);
            cmd.ExecuteNonQuery();
         }}
         using (OleDbCommand cmd = loadConnection.CreateCommand()) {
         cmd.CommandTimeout = 0;
         // rm_found starts at 0 for every row; the compare step later sets it to 1 for keys found
         // and 2 for unchanged values.
         cmd.CommandText = field == null
            ? "INSERT INTO " + stage + " ([rm_x],[rm_y],[rm_z],[rm_batch],[rm_found]) VALUES (?,?,?,?,0)"
       : $"INSERT INTO {stage} ([rm_x],[rm_y],[rm_z],[rm_batch],[rm_found],{string.Join(",", edits.Select((edit, i) => $"[{IndexField(i)}]"))}) VALUES (?,?,?,?,0,{string.Join(",", edits.Select(_ => "?"))})";
         // OleDb binds ? placeholders by position, so parameters 0 to 3 must stay x, y, z and
         // batch, followed by one per edit.
         foreach (string id in new[] { "@x", "@y", "@z", "@batch" })
            cmd.Parameters.Add(id, OleDbType.Integer);
         foreach (var edit in edits) {
            // In value mode the value is left empty here and set per row from rowValues.
            cmd.Parameters.Add(engine.CreateFieldParameter("@value" + cmd.Parameters.Count, edit.Column, valueMode ? null : edit.Value));
         }
         // Load packages and write batches are separate sizes; batch numbers come from each key's
         // overall position, not from its load package.
         BlockDatabaseKey[][] packages = keys.Chunk(valueMode ? AccessWritePackageSize : AccessWriteLoadPackageSize).ToArray();
         Directory.CreateDirectory(bulkPath);
         var schema = new StringBuilder();
         int inserted = 0;
         for (int p = 0; !valueMode && p < packages.Length; p++) {
            cancellation.ThrowIfCancellationRequested();
            string name = "keys_" + p.ToString(CultureInfo.InvariantCulture) + ".csv", full = Path.Combine(bulkPath, name);
            bulkFiles.Add(full);
            // One schema.ini section per CSV declares a header row and Long columns, so the text
            // driver reads the key columns as Long.
            schema.AppendLine($"[{name}]\r\nColNameHeader=True\r\nFormat=CSVDelimited\r\nMaxScanRows=0\r\nCharacterSet=ANSI\r\nCol1=rm_x Long\r\nCol2=rm_y Long\r\nCol3=rm_z Long\r\nCol4=rm_batch Long\r\nCol5=rm_found Long");
            using var writer = new StreamWriter(full, false, Encoding.ASCII);
            writer.WriteLine("rm_x,rm_y,rm_z,rm_batch,rm_found");
            foreach (BlockDatabaseKey key in packages[p]) {
               cancellation.ThrowIfCancellationRequested();
               // With a batch size of 1000, the 1000th key written (inserted = 999) is batch 0 and
               // the next is batch 1, whichever CSV holds them.
               int batch = inserted++ / AccessWritePackageSize;
               writer.WriteLine(FormattableString.Invariant($"{key.X},{key.Y},{key.Z},{batch},0"));
            }
         }
         // The text driver reads schema.ini from the same folder as the CSV files; in value mode
         // it is written empty.
         string schemaFile = Path.Combine(bulkPath, "schema.ini");
         bulkFiles.Add(schemaFile);
         File.WriteAllText(schemaFile, schema.ToString(), Encoding.ASCII);
         bool textLoad = !valueMode;
         for (int package = 0; package < packages.Length; package++) {
            cancellation.ThrowIfCancellationRequested();
            if (textLoad) {
               try {
                  using OleDbTransaction packageTransaction = loadConnection.BeginTransaction();
                  using OleDbCommand copyCommand = loadConnection.CreateCommand();
                  copyCommand.Transaction = packageTransaction;
                  copyCommand.CommandTimeout = 0;
                  // The bracketed Text connection string lets Access read the CSV file as a table
                  // inside the INSERT ... SELECT.
                  string source = Quote("Text;HDR=Yes;FMT=Delimited;Database=" + bulkPath) + "." + Quote(Path.GetFileName(bulkFiles[package]));
                  string additionalTarget = field == null ? "" : "," + string.Join(",", edits.Select((_, i) => $"[{IndexField(i)}]")),
                   additionalSource = field == null ? "" : "," + string.Join(",", edits.Select(_ => "?"));
                  // The edit values are bound once as constants, so every imported row receives
                  // the same new values.
                  copyCommand.CommandText = $"INSERT INTO {stage} ([rm_x],[rm_y],[rm_z],[rm_batch],[rm_found]{additionalTarget}) SELECT [rm_x],[rm_y],[rm_z],[rm_batch],[rm_found]{additionalSource} FROM {source}";
                  foreach (var edit in edits) copyCommand.Parameters.Add(engine.CreateFieldParameter("@value" + copyCommand.Parameters.Count, edit.Column, edit.Value));
                  // A short import throws InvalidOperationException, which is not an
                  // OleDbException, so it aborts the whole call instead of falling back.
                  if (copyCommand.ExecuteNonQuery() != packages[package].Length) {
                     throw new InvalidOperationException("Incomplete bulk staging import.");
                  }
                  cancellation.ThrowIfCancellationRequested();
                  packageTransaction.Commit();
               } catch (OleDbException error) {
                  cancellation.ThrowIfCancellationRequested();
                  textLoadError = error.Message;
                  textLoad = false;
               }
            }
            if (!textLoad) {
               using OleDbTransaction packageTransaction = loadConnection.BeginTransaction();
               cmd.Transaction = packageTransaction;
               // Starting from staged continues the same overall position numbering that the CSV
               // path uses for rm_batch.
               int batch = staged;
               foreach (BlockDatabaseKey key in packages[package]) {
                  cancellation.ThrowIfCancellationRequested();
                  cmd.Parameters[0].Value = key.X;
                  cmd.Parameters[1].Value = key.Y;
                  cmd.Parameters[2].Value = key.Z;
                  cmd.Parameters[3].Value = batch++ / AccessWritePackageSize;
                  if (valueMode) {
                     object? v = rowValues![key];
                     // String parameters get an explicit size, at least 1, so empty strings still
                     // bind.
                     if (v is string text) cmd.Parameters[4].Size = Math.Max(1, text.Length);
                     cmd.Parameters[4].Value = v ?? DBNull.Value;
                  }
                  cmd.ExecuteNonQuery();
               }
               packageTransaction.Commit();
               cmd.Transaction = null;
            }
            staged += packages[package].Length;
            // Loading covers 0 to 65 percent, computed in long arithmetic; 3000 of 12000 keys
            // gives 3000 * 65 / 12000 = 16.
            Report("Loading", staged, (int)(staged * 65L / keys.Count));
         }
      }
         loadConnection.Dispose();
         loadConnection = null;
         connection.Close();
         cancellation.ThrowIfCancellationRequested();
         Report("Indexing", staged, 65);
         AccessBulkWriteSession? session = null;
         session = new(connection.ConnectionString, AccessBulkWriteSession.RequiredLocks(keys.Count));
         try {
         session.Note($"Prepared {keys.Count} keys in {prepare.Elapsed.TotalSeconds:F3} s; identity={targetField?.Name ?? "XYZ"}; loading={(valueMode ? "per-row values" : textLoadError == null ? "text import" : "parameterized fallback: " + textLoadError)}");
         // The unique index rejects repeated staged keys and speeds the joins and per-batch
         // filters that follow.
         session.Execute("CREATE UNIQUE INDEX [rm_identity] ON " + stage + " ([rm_x],[rm_y],[rm_z])", cancellation);
         session.Execute("CREATE INDEX [rm_packages] ON " + stage + " ([rm_batch])", cancellation);
         if (targetField != null && !writeInOneStatement) {
            // The package table copies the stage's columns, empty, and is reused for each batch in
            // the identity-based write loop.
            session.Execute($"SELECT * INTO {packageTable} FROM {stage} WHERE 1=0", cancellation); packageCreated = true;
            session.Execute("CREATE UNIQUE INDEX [rm_target] ON " + packageTable + " ([rm_target_id])", cancellation);
         }
         session.Begin(); bool committed = false;
         try {
            Report("Comparing", 0, 70);
            string groupFields = string.Join(", ", stagedAxes.Select(Bracket));
            // Staged keys are unique, so any group with more than one joined row means several
            // table rows in scope share one idx/idy/idz, and the call fails with AmbiguousKeys.
            if (session!.First($"SELECT {groupFields} FROM {fullJoin} WHERE 1=1{scope} GROUP BY {groupFields} HAVING COUNT(*) > 1", cancellation) != null) {
               throw new ArgumentException("AmbiguousKeys");
            }
            string identityUpdate = targetField == null ? "" : $", {stage}.[rm_target_id] = {table}.{Quote(targetField.Name)}";
            string additionalUpdate = field == null ? "" : "," + string.Join(",", edits.Select((edit, i) => $"{stage}.[{OriginalField(i)}] = {table}.{Quote(edit.Column.Name)}"));
            // Marks found keys and, in the same pass, records each row's identity and current
            // values so later steps compare and write without rereading the table.
            session!.Execute($"UPDATE {fullJoin} SET {stage}.[rm_found] = 1{identityUpdate}{additionalUpdate} WHERE 1=1{scope}", cancellation);
            int found = Count("[rm_found] = 1", ref session);
            // With requireAll every requested key must exist in scope; otherwise the transaction
            // is rolled back.
            if (requireAll && found != keys.Count) throw new ArgumentException("DatabaseChanged");
            // Ceiling division: with a batch size of 1000, 2500 keys give (2499 + 1000) / 1000 = 3
            // batches.
            int equal = 0, batches = (int)((keys.Count - 1L + AccessWritePackageSize) / AccessWritePackageSize);
            if (field != null) {
               string sameEdits = string.Join(" AND ", edits.Select((_, i) => $"{stage}.{Quote(IndexField(i))}={stage}.[{OriginalField(i)}]"));
               for (int batch = 0; batch < batches; batch++) {
                  cancellation.ThrowIfCancellationRequested();
                  // Rows whose new values equal their originals become 2 and are skipped by the
                  // writes; since SQL equality with NULL is never true, NULL originals always
                  // count as changed.
                  string compare = $"UPDATE {stage} SET [rm_found] = 2 WHERE [rm_batch] = {batch.ToString(CultureInfo.InvariantCulture)} AND [rm_found] = 1 AND ({sameEdits})";
                  session!.Execute(compare, cancellation);
                  // The last batch may be partial, so processed is clamped to keys.Count.
                  int processed = (int)Math.Min(keys.Count, (batch + 1L) * AccessWritePackageSize);
                  Report("Comparing", processed, 70 + (int)(processed * 4L / keys.Count));
               }
               equal = Count("[rm_found] = 2", ref session);
            }
            // Only rows still marked 1 are written, so this is the exact affected count the write
            // must report.
            int expected = found - equal;
            Report("Writing", 0, 75);
            if (writeInOneStatement) {
               if (expected > 0) {
                  string stagedJoin = targetField == null ? fullJoin : $"{stage} INNER JOIN {table} ON {table}.{Quote(targetField.Name)} = {stage}.[rm_target_id]";
                  // The key predicate and the scope stay in the WHERE clause even when joining on
                  // the identity, so a row must still match its key and lie in scope.
                  string find = stage + ".[rm_found] = 1 AND " + joinPredicate + scope;
                  string sql = field != null ? $"UPDATE {stagedJoin} SET {Apply(stage)} WHERE {find}" : $"DELETE DISTINCTROW {table}.* FROM {stagedJoin} WHERE {find}";
                  deleted = session!.Execute(sql, cancellation);
               }
               Report("Writing", keys.Count, 99);
            } else {
               for (int batch = 0; batch < batches; batch++) {
                  cancellation.ThrowIfCancellationRequested();
                  string finds = "[rm_batch] = " + batch.ToString(CultureInfo.InvariantCulture) + " AND [rm_found] = 1";
                  int match = Count(finds, ref session);
                  if (match > 0) {
                     int affected;
                     if (targetField != null) {
                        // The package table is emptied and refilled with just this batch's found
                        // rows, so its unique rm_target index keeps each identity to one row per
                        // join.
                        session!.Execute("DELETE FROM " + packageTable, cancellation);
                        session!.Execute($"INSERT INTO {packageTable} SELECT * FROM {stage} WHERE {finds}", cancellation);
                        string sqlPackage = field != null
                           ? $"UPDATE {joinSource} SET {Apply(packageTable)} WHERE {packageJoinPredicate}{scope}"
                           : $"DELETE DISTINCTROW {table}.* FROM {joinSource} WHERE {packageJoinPredicate}{scope}";
                        affected = session!.Execute(sqlPackage, cancellation);
                     } else {
                        string keyScope = $"{stage}.[rm_batch] = {batch.ToString(CultureInfo.InvariantCulture)} AND {stage}.[rm_found] = 1";
                        string sql = field != null
                           ? $"UPDATE {fullJoin} SET {Apply(stage)} WHERE {keyScope}{scope}"
                           : $"DELETE DISTINCTROW {table}.* FROM {fullJoin} WHERE {keyScope}{scope}";
                        affected = session!.Execute(sql, cancellation);
                     }
                     // Each batch must affect exactly the rows the stage predicts; any difference
                     // aborts with DatabaseChanged and rolls back.
                     if (affected != match) {
                        throw new ArgumentException("DatabaseChanged");
                     }
                     deleted+=affected;
                  }
                  int processed = (int)Math.Min(keys.Count, (batch + 1L) * AccessWritePackageSize);
                  Report("Writing", processed, 75 + (int)(processed * 24L / keys.Count));
               }
            }
            // A final total check covers the single-statement path, which has no per-batch
            // comparison.
            if (deleted!=expected) {
               throw new ArgumentException("DatabaseChanged");
            }
            cancellation.ThrowIfCancellationRequested();
            Report("Committing", keys.Count,99);
            cancellation.ThrowIfCancellationRequested();
            // The flag is set before Commit, so a failure during or after the commit is wrapped in
            // BlockDatabaseDeleteException instead of being rethrown as is.
            committed = true;
            session.Commit(); Report("Completed", keys.Count, 100);
            // Returns the requested count, rows written or deleted, unchanged rows, keys not found
            // in scope, and the caller's repeated count.
            return new BlockDatabaseUpdateResult(keys.Count,deleted,equal,keys.Count-found,repeated);
         } catch (Exception error) {
            detailed?.Report(new BlockDatabaseDeleteProgress("RollingBack", 0, keys.Count,deleted));
            // A rollback failure is reported together with the original error; otherwise a pending
            // cancellation takes precedence over rethrowing the error.
            try {
               session.Rollback();
            } catch (Exception restore) {
               throw new BlockDatabaseDeleteException(new AggregateException(error, restore));
            }
            if (committed) throw new BlockDatabaseDeleteException(error);
            cancellation.ThrowIfCancellationRequested();
            throw;
         }
         } finally {
            session?.Dispose();
         }
      } finally {
         // Cleanup errors are swallowed so they never hide the result or the original exception.
         try { loadConnection?.Dispose(); } catch (Exception) { }
         if (stageCreated) {
            try {
               // Drops run on the reopened main connection, because by this point both the load
               // connection and the session are gone.
               connection.Close(); connection.Open();
               using OleDbCommand cleanup = connection.CreateCommand();
               cleanup.CommandTimeout = 0;
               if (packageCreated) {
                  cleanup.CommandText = "DROP TABLE "+packageTable;
                  cleanup.ExecuteNonQuery();
               }
               cleanup.CommandText = "DROP TABLE " + stage;
               cleanup.ExecuteNonQuery();
            } catch (Exception) { }
         }
         connection.Close();
         // Removes the CSV files and schema.ini, then the folder, which is deleted only if it is
         // empty.
         foreach (string file in bulkFiles) { try { File.Delete(file); } catch (Exception) { } }
         try { if (Directory.Exists(bulkPath)) Directory.Delete(bulkPath); } catch (Exception) { }
      }
   }

   /// <summary>
   /// Maps a column's CLR type to Access DDL: strings of 1 to 255 characters become TEXT(n), for
   /// example 50 gives TEXT(50), while 300 or no length gives MEMO. Long and decimal become
   /// DECIMAL, with precision 28 and scale 0 when unset, and any other type throws
   /// UnsupportedField.
   /// </summary>
   internal static string AccessType(DbColumnInfo c) => c.DataType == typeof(string)
      ? (c.MaxLength is > 0 and <= 255 ? $"TEXT({c.MaxLength})" : "MEMO")
      : c.DataType == typeof(short) ? "SHORT"
      : c.DataType == typeof(int) ? "LONG"
      : c.DataType == typeof(byte) ? "BYTE"
      : c.DataType == typeof(float) ? "SINGLE"
      : c.DataType == typeof(double) ? "DOUBLE"
      : c.DataType == typeof(bool) ? "BIT"
      : c.DataType == typeof(DateTime) ? "DATETIME"
      : c.DataType == typeof(Guid) ? "GUID"
      : c.DataType == typeof(decimal) || c.DataType == typeof(long) ? $"DECIMAL({c.NumericPrecision ?? 28},{c.NumericScale ?? 0})"
      : throw new ArgumentException("UnsupportedField");

   /// <summary>
   /// Index 0 is unsuffixed, so edits 0, 1 and 2 use rm_value, rm_value1 and rm_value2, paired with
   /// the matching rm_original names below.
   /// </summary>
   internal static string IndexField(int index) => index == 0 ? "rm_value" : "rm_value" + index;
   internal static string OriginalField(int index) => index == 0 ? "rm_original" : "rm_original" + index;
   private sealed record CalculationAccessValue(BlockDatabaseKey Key, object? Id, object? Value);
}
