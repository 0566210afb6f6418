using System.Data;
using System.Data.OleDb;
using System.Globalization;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

/// <summary>The helpers the other pieces of BlockDatabaseUpdater call.</summary>
public sealed partial class BlockDatabaseUpdater
{
    /// <summary>Access identifier quoting: [name], with ] doubled.</summary>
    private static string Quote(string name) => "[" + name.Replace("]", "]]") + "]";
    private static string Quote(DbColumnInfo column) => Quote(column.Name);
    private static string Bracket(string name) => Quote(name);
    private static string Column(string table, DbColumnInfo column) => table + "." + Quote(column);
    /// <summary>An Access column declaration with the column's own storage type.</summary>
    private static string DeclarationSql(DbColumnInfo column) => Quote(column) + " " + BlockTableDefinition.StorageType(column, BlockDatabaseType.MDB);

    /// <summary>
    /// Access keeps no table statistics that OLE DB can refresh; the staged paths call this where
    /// the staged rows change, and a committed probe of the session is all there is to do.
    /// </summary>
    private static void RefreshStatistics(AccessBulkWriteSession session) => session.Note("Staged rows changed");

    private static int Execute(OleDbConnection connection, string sql)
    {
        using var command = connection.CreateCommand();
        command.CommandTimeout = 0;
        command.CommandText = sql;
        return command.ExecuteNonQuery();
    }

    /// <summary>A copy of a value that the caller can no longer change (arrays are cloned).</summary>
    private static object? Copy(object? value) => value is Array array ? array.Clone() : value;

    /// <summary>
    /// The stored data values (in dataColumns order) of the keys that exist, read inside the
    /// transaction, optionally only those inside the scope condition. A key read twice throws.
    /// </summary>
    private static Dictionary<BlockDatabaseKey, object[]> ExistingValues(DatabaseEngineBase engine, DatabaseWriteTransaction transaction,
        string table, DbColumnInfo[] keys, DbColumnInfo[] dataColumns, IEnumerable<BlockDatabaseKey> batch, string? scope, CancellationToken cancellation)
    {
        using DatabaseWriteCommand command = transaction.CreateCommand(cancellation);
        string predicate = KeyPredicate(engine, command, keys.Select(c => engine.EscapeIdentifier(c.Name)).ToArray(), batch, scope!);
        command.CommandText = $"SELECT {string.Join(", ", keys.Concat(dataColumns).Select(c => engine.EscapeIdentifier(c.Name)))} FROM {engine.EscapeIdentifier(table)} WHERE {predicate}";
        var result = new Dictionary<BlockDatabaseKey, object[]>();
        using IDataReader reader = command.ExecuteReader();
        while (reader.Read())
        {
            cancellation.ThrowIfCancellationRequested();
            var key = new BlockDatabaseKey(Convert.ToInt32(reader[0]), Convert.ToInt32(reader[1]), Convert.ToInt32(reader[2]));
            object[] values = new object[dataColumns.Length];
            for (int i = 0; i < values.Length; i++) values[i] = reader.IsDBNull(i + 3) ? null! : reader.GetValue(i + 3);
            if (!result.TryAdd(key, values)) throw new ArgumentException("AmbiguousKeys");
        }
        return result;
    }

    /// <summary>
    /// Every column of the rows with these keys, by key and column name; lockRows takes the rows
    /// for update on server engines.
    /// </summary>
    private static Dictionary<BlockDatabaseKey, Dictionary<string, object?>> LoadRowsByKeys(DatabaseEngineBase engine,
        DatabaseWriteTransaction transaction, BlockDataSourceContext context, BlockDatabaseKey[] keys, bool lockRows)
    {
        var schema = engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks);
        string[] axes = new[] { "idx", "idy", "idz" }.Select(n => engine.EscapeIdentifier(
            schema.FirstOrDefault(c => c.Name.Equals(n, StringComparison.OrdinalIgnoreCase))?.Name ?? throw new ArgumentException("InvalidKeyFields"))).ToArray();
        var result = new Dictionary<BlockDatabaseKey, Dictionary<string, object?>>();
        if (keys.Length == 0) return result;
        using DatabaseWriteCommand command = transaction.CreateCommand();
        string predicate = KeyPredicate(engine, command, axes, keys, null!);
        command.CommandText = $"SELECT {string.Join(",", schema.Select(c => engine.EscapeIdentifier(c.Name)))} FROM {engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks)} WHERE {predicate}"
            + (lockRows && engine is not AccessDatabaseEngine ? " FOR UPDATE" : "");
        using (IDataReader reader = command.ExecuteReader())
            while (reader.Read())
            {
                var row = new Dictionary<string, object?>(StringComparer.Ordinal);
                for (int i = 0; i < reader.FieldCount; i++) row[schema[i].Name] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                var key = new BlockDatabaseKey(Convert.ToInt32(row[schema.First(c => c.Name.Equals("idx", StringComparison.OrdinalIgnoreCase)).Name]),
                    Convert.ToInt32(row[schema.First(c => c.Name.Equals("idy", StringComparison.OrdinalIgnoreCase)).Name]),
                    Convert.ToInt32(row[schema.First(c => c.Name.Equals("idz", StringComparison.OrdinalIgnoreCase)).Name]));
                if (!result.TryAdd(key, row)) throw new ArgumentException("AmbiguousKeys");
            }
        return result;
    }
}

/// <summary>Column lookup by name: the exact spelling first, else the one match ignoring case.</summary>
internal static class DbColumnLookup
{
    public static DbColumnInfo? GetColumn(this IEnumerable<DbColumnInfo> columns, string name) =>
        columns.FirstOrDefault(c => c.Name.Equals(name, StringComparison.Ordinal))
        ?? columns.Where(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)).SingleOrDefault();
}
