/*
 * Saves calculated values for one field into an Access block table by editing a copy of the
 * database file and swapping it in only after checks pass. The original path comes from Open, the
 * file is copied beside it, and the copy is opened through a context that points at it. The copy's
 * table and column are checked, rows are read to check expectations and skip values that are
 * already equal, changes are applied in batches, and every value is reread before File.Replace
 * swaps the copy in. Progress goes 0–10 while copying, 20–90 while updating, then 99 and 100.
 */
using System;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Data.Infrastructure.PostgreSql;
using RMFreeCore.Models;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.WebSockets;
using System.Runtime.Versioning;
using System.Text.Json;
using Npgsql;
using NpgsqlTypes;
using System.Threading;
using System.Security.Cryptography;
using MySqlConnector;
using System.Linq.Expressions;

namespace RMFreeCore.Data.Blocks
{
    public sealed partial class BlockDatabaseUpdater
    {
        private Func<DbBlkInfo, IDatabaseEngine> _engineFactory;
        private const int AccessWritePackageSize = 5000;
        private const int AccessInsertPackageSize = 5000;
        private const int AccessWriteLoadPackageSize = 50000;
        [SupportedOSPlatform("windows")]
        private BlockDatabaseUpdateResult WriteAccessCalculationCopy(BlockDataSourceContext context, IReadOnlyCollection<BlockDatabaseFieldRow> rows, DbColumnInfo field, IReadOnlyCollection<BlockDatabaseExpectedRow> expected, CancellationToken token, IProgress<int> progress)
        {
            token.ThrowIfCancellationRequested();
            // Empty input returns an all-zero result before any file is opened or copied.
            if (rows.Count == 0) return new BlockDatabaseUpdateResult(0, 0, 0, 0, 0);
            var map = new Dictionary<BlockDatabaseKey, object?>();
            // ConvertFor gives each key its stored form for the field. A key that appears twice
            // fails as ConflictingBlocks even when both values agree.
            foreach (var row in rows) if (!map.TryAdd(row.Key, ConvertFor(field, row.Value, row.Key))) throw new ArgumentException("ConflictingBlocks");
            // The original is opened only to resolve its full file path, and that connection is
            // disposed before copying starts.
            string fullPath; using (var connector = Open(context)) { if (!(connector is AccessDatabaseEngine engine) || !(engine.WriteConnection is OleDbConnection source)) throw new ArgumentException("NoDatabaseSource"); fullPath = Path.GetFullPath(source.DataSource); }
            // Releasing the OLE DB pool keeps pooled connections from still holding the file when
            // it is opened below.
            OleDbConnection.ReleaseObjectPool();
            // The copy sits in the same directory with a random name and the original extension.
            // The .previous path receives the original during File.Replace. The two flags tell the
            // handlers below whether a failure happened mid-swap.
            var directory = Path.GetDirectoryName(fullPath)!; var candidate = Path.Combine(directory, ".rm_pit_" + Guid.NewGuid().ToString("N") + Path.GetExtension(fullPath)); var previous = candidate + ".previous"; bool replaced = false, committed = false;
            try
            {
                FileStream original;
                // Other handles may read or delete the file but not write it, so this handle
                // blocks writers until the swap ends.
                try { original = new FileStream(fullPath, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Delete, 1048576, FileOptions.SequentialScan); }
                catch (IOException error) { throw new IOException("No se puede bloquear el archivo de bloques para guardar. Cierra las conexiones a este archivo en otras aplicaciones y reintenta el guardado; el resultado calculado se conserva.", error); }
                using (original)
                {
                    // Progress covers 0–10 by bytes copied, so halfway through the file reports 5.
                    // Flush(true) pushes the copy to disk before it is opened.
                    using (var copy = new FileStream(candidate, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1048576)) { var buffer = new byte[1048576]; int n; while ((n = original.Read(buffer, 0, buffer.Length)) > 0) { token.ThrowIfCancellationRequested(); copy.Write(buffer, 0, n); progress?.Report((int)(original.Position * 10L / Math.Max(1L, original.Length))); } copy.Flush(true); }
                    // The settings are copied from the original context, but the database now
                    // points at the copy file and is marked editable.
                    var candidateInfo = context.DatabaseInfo; var candidateContext = new BlockDataSourceContext { WhereClause = context.WhereClause, BlockInformation = context.BlockInformation, DatabaseInfo = new DbBlkInfo { TipoDb = candidateInfo.TipoDb, Directorio = directory, NombreDbBlks = Path.GetFileName(candidate), NombreTablaBlks = candidateInfo.NombreTablaBlks, GeodataDb = candidateInfo.GeodataDb, NombreProject = candidateInfo.NombreProject, Conexion = candidateInfo.Conexion, Editable = true } };
                    int updated = 0, unchanged = 0;
                    using (var connector = Open(candidateContext))
                    {
                        var access = (AccessDatabaseEngine)connector; var connection = (OleDbConnection)access.WriteConnection!;
                        var tableRows = connection.GetSchema("Tables").Rows.Cast<DataRow>().Where(r => string.Equals(Convert.ToString(r["TABLE_NAME"]), candidateInfo.NombreTablaBlks, StringComparison.OrdinalIgnoreCase)).ToArray();
                        // The name must match exactly one entry of type TABLE, so a linked table
                        // or a view is rejected.
                        if (tableRows.Length != 1 || !string.Equals(Convert.ToString(tableRows[0]["TABLE_TYPE"]), "TABLE", StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("El guardado de cálculos requiere una tabla local del archivo Access.");
                        // Any change in the column's type, SQL type, nullability, precision or
                        // scale since the field was described stops the save as FieldChanged.
                        var schema = access.GetTableSchema(candidateInfo.NombreTablaBlks); var column = schema.SingleOrDefault(c => c.Name.Equals(field.Name, StringComparison.OrdinalIgnoreCase)); if (column == null || !CanUpdateField(column) || column.DataType != field.DataType || column.SqlTypeName != field.SqlTypeName || column.IsNullable != field.IsNullable || column.NumericScale != field.NumericScale || column.NumericPrecision != field.NumericPrecision) throw new ArgumentException("FieldChanged");
                        // Reader columns 0–3 are idx, idy, idz and the target column. The identity
                        // column, when present, is at 4, so the checker's fields begin at offset 4
                        // or 5.
                        var checker = new BlockWriteExpectation(expected, schema, map.Keys.ToHashSet()); var identity = AccessWriteIdentity(access, connection, candidateInfo.NombreTablaBlks, column); string cq(string name) => "[" + name.Replace("]", "]]") + "]"; string table = cq(candidateInfo.NombreTablaBlks); string nativeWhere = Infrastructure.PostgreSql.PostgreSqlSqlNames.Prepare(access, candidateInfo.NombreTablaBlks, context.WhereClause, schema); string where = string.IsNullOrWhiteSpace(nativeWhere) ? "" : " WHERE (" + nativeWhere + ")"; int offset = identity == null ? 4 : 5;
                        var checkedKeys = new HashSet<BlockDatabaseKey>(); var verified = new List<CalculationAccessValue>(map.Count);
                        using (var command = connection.CreateCommand())
                        {
                            command.CommandTimeout = 300; command.CommandText = $"SELECT {string.Join(",", new[] { "idx", "idy", "idz", column.Name }.Concat(identity == null ? Array.Empty<string>() : new[] { identity.Name }).Concat(checker.Fields.Select(f => f.Name)).Select(cq))} FROM {table}{where}";
                            // Rows whose key is not in the map are skipped, and a key read twice
                            // is ambiguous. Object.Equals on boxed values needs the same runtime
                            // type, so a value counts as unchanged only when its converted type
                            // matches what the reader returns.
                            using var reader = command.ExecuteReader(); while (reader.Read()) { token.ThrowIfCancellationRequested(); var key = new BlockDatabaseKey(Convert.ToInt32(reader[0]), Convert.ToInt32(reader[1]), Convert.ToInt32(reader[2])); if (!map.TryGetValue(key, out var value)) continue; if (!checkedKeys.Add(key)) throw new ArgumentException("AmbiguousKeys"); checker.Verify(key, i => reader.IsDBNull(i + offset) ? null : reader.GetValue(i + offset)); if (Equals(reader.IsDBNull(3) ? null : reader.GetValue(3), value)) { unchanged++; continue; } var id = identity == null ? null : reader.GetValue(4); if (identity != null && id is DBNull) throw new ArgumentException("InvalidKeyFields"); verified.Add(new CalculationAccessValue(key, id, value)); }
                        }
                        // Every requested key must appear among the filtered rows, or the table no
                        // longer matches the calculation.
                        if (checkedKeys.Count != map.Count) throw new ArgumentException("DatabaseChanged");
                        // The coordinate descriptor is used only to format the integer key
                        // literals.
                        progress?.Report(20); var coordinate = new DbColumnInfo { DataType = typeof(int), IsNullable = false };
                        OleDbTransaction? tx = null; int pending = 0; var sw = Stopwatch.StartNew();
                        try
                        {
                            // Grouping by value lets a single UPDATE set one literal for a whole
                            // batch. Batches hold 128 identity values in an IN list, or 32
                            // idx/idy/idz triples joined by OR.
                            foreach (var byValue in verified.GroupBy(row => row.Value))
                            foreach (var batch in byValue.Chunk(identity == null ? 32 : 128))
                            {
                                token.ThrowIfCancellationRequested(); if (tx == null) tx = connection.BeginTransaction();
                                using var command = connection.CreateCommand(); command.Transaction = tx; command.CommandTimeout = 60; string literal = PostgreSqlDatabaseEngine.AccessLiteral(column, batch[0].Value);
                                string filter = identity != null ? cq(identity.Name) + " IN (" + string.Join(",", batch.Select(r => PostgreSqlDatabaseEngine.AccessLiteral(identity, r.Id))) + ")" : "(" + string.Join(" OR ", batch.Select(r => "(" + cq("idx") + "=" + PostgreSqlDatabaseEngine.AccessLiteral(coordinate, r.Key.X) + " AND " + cq("idy") + "=" + PostgreSqlDatabaseEngine.AccessLiteral(coordinate, r.Key.Y) + " AND " + cq("idz") + "=" + PostgreSqlDatabaseEngine.AccessLiteral(coordinate, r.Key.Z) + ")")) + ")"; command.CommandText = $"UPDATE {table} SET {cq(column.Name)}={literal} WHERE {filter}"; int rowsAffected = command.ExecuteNonQuery();
                                // A count other than the batch size means rows changed or a key
                                // matched more than one row. The transaction commits every 4096
                                // rows, so with 128-row batches that is every 32 batches.
                                if (rowsAffected != batch.Length) throw new ArgumentException("DatabaseChanged"); updated += rowsAffected; pending += rowsAffected; if (pending >= 4096) { tx.Commit(); tx.Dispose(); tx = null; pending = 0; }
                                // Progress is reported at most about every 250 ms and at the end.
                                // For example, 350 of 700 rows updated gives 20 + 35 = 55.
                                if (sw.ElapsedMilliseconds >= 250 || updated == verified.Count) { progress?.Report(20 + (int)(updated * 70L / Math.Max(1, verified.Count))); sw.Restart(); }
                            }
                            // Cancellation is checked once more before the final commit, and the
                            // finally below rolls back whatever transaction is still open.
                            token.ThrowIfCancellationRequested(); tx?.Commit(); tx?.Dispose(); tx = null;
                        }
                        finally { if (tx != null) { try { tx.Rollback(); } finally { tx.Dispose(); } } }
                        // A fresh read of the filtered rows must show every requested key holding
                        // its new value.
                        int verifiedCount = 0; using (var command = connection.CreateCommand()) { command.CommandTimeout = 300; command.CommandText = $"SELECT {cq("idx")},{cq("idy")},{cq("idz")},{cq(column.Name)} FROM {table}{where}"; using var reader = command.ExecuteReader(); while (reader.Read()) { token.ThrowIfCancellationRequested(); var key = new BlockDatabaseKey(Convert.ToInt32(reader[0]), Convert.ToInt32(reader[1]), Convert.ToInt32(reader[2])); if (map.TryGetValue(key, out var value)) { if (!Equals(reader.IsDBNull(3) ? null : reader.GetValue(3), value)) throw new ArgumentException("DatabaseChanged"); verifiedCount++; } } }
                        if (verifiedCount != map.Count) throw new ArgumentException("DatabaseChanged");
                    }
                    // Pooled connections are released again so the copy is not locked when it is
                    // swapped in.
                    OleDbConnection.ReleaseObjectPool(); token.ThrowIfCancellationRequested(); progress?.Report(99); token.ThrowIfCancellationRequested();
                    // The replaced flag is set before File.Replace, so a failure during the swap
                    // becomes BlockDatabaseDeleteException. The original is moved to the .previous
                    // path and deleted in the finally after success.
                    replaced = true; File.Replace(candidate, fullPath, previous); committed = true; progress?.Report(100); return new BlockDatabaseUpdateResult(map.Count, updated, unchanged, 0, 0);
                }
            }
            catch (Exception error) when (replaced && !committed) { throw new BlockDatabaseDeleteException(error); }
            finally { OleDbConnection.ReleaseObjectPool(); if (!replaced || committed) foreach (var path in new[] { candidate, previous }) try { if (File.Exists(path)) File.Delete(path); } catch (Exception error) when (error is IOException || error is UnauthorizedAccessException) { } }
        }
    }
}
