/*
 * Saves a mesh as a new calculation in a block database. Save validates the name and then works
 * under a process-wide lock. It makes sure the schema exists and rejects names already used by a
 * "III-" table or an IDCALCULOS row. It derives the next mesh id and the first TV3 id from current
 * maxima and passes both to the caller's build delegate. Calculation tables are created first,
 * then all shared and calculation rows are inserted in one write transaction; on failure, the
 * tables it created are dropped.
 */
using System.Data;
using System.Data.Common;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Capas;

/// <summary>
/// Guarda una malla como un nuevo cálculo independiente.
/// </summary>
public static class CapaCalculationWriter
{
    /// <summary>
    /// Serializes saves within this process, so two saves cannot read the same maxima and pick the
    /// same mesh id.
    /// </summary>
    private static readonly object Gate = new();

    public sealed record Payload(
        DataTable[] SharedTables,
        DataTable[] CalculationTables);

    public sealed record Saved(int MeshId, int Triangles, string Name);

    /// <summary>
    /// Returns the trimmed name: 1–40 characters, at most 56 UTF-8 bytes, only letters, digits,
    /// space, hyphen or underscore. For example, "Malla ñ" is 7 characters and 8 bytes, so it
    /// passes.
    /// </summary>
    public static string ValidateName(string name)
    {
        name = name.Trim();
        if (name.Length is < 1 or > 40
            || System.Text.Encoding.UTF8.GetByteCount(name) > 56
            || name.Any(c => !char.IsLetterOrDigit(c) && c is not ' ' and not '-' and not '_'))
            throw new ArgumentException(
                "El nombre del cálculo debe tener de 1 a 40 caracteres: letras, números, espacios, guiones o guiones bajos.");
        return name;
    }

    /// <summary>
    /// Access-type databases use upper-case identifiers; the other types use lower-case ones.
    /// </summary>
    private static bool IsAccess(BlockDatabaseType t) => t is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;

    public static Saved Save(IDatabaseEngine engine, BlockDatabaseType type, string name,
        Func<int, int, Payload> build, CancellationToken token = default)
    {
        name = ValidateName(name);
        lock (Gate)
        {
        CapaDatabaseSchema.Ensure(engine, type, token);
        string t3 = engine.EscapeIdentifier(IsAccess(type) ? "IDT3" : "idt3");
        string tv = engine.EscapeIdentifier(IsAccess(type) ? "TV3" : "tv3");
        string id = engine.EscapeIdentifier(IsAccess(type) ? "ID" : "id");
        string idNombre = engine.EscapeIdentifier(IsAccess(type) ? "IDNOMBRE" : "idnombre");
        string idCalculos = engine.EscapeIdentifier(IsAccess(type) ? "IDCALCULOS" : "idcalculos");
        string nombre = engine.EscapeIdentifier(IsAccess(type) ? "NOMBRE" : "nombre");

        // Captured once, before any table is created, and reused below to reject calculation
        // tables whose names already exist.
        List<string> existing = engine.ListTableNames();
        if (existing.Any(t => t.Equals("III-" + name, StringComparison.OrdinalIgnoreCase)))
            throw new InvalidOperationException("Ya existe un cálculo con ese nombre. Utilice otro nombre.");
        using (IDataReader names = engine.ExecuteReader($"SELECT {nombre} FROM {idCalculos}"))
            while (names.Read())
                if (string.Equals(Convert.ToString(names.GetValue(0)), name, StringComparison.OrdinalIgnoreCase))
                    throw new InvalidOperationException("Ya existe un cálculo con ese nombre. Utilice otro nombre.");
        // One more than the larger of IDT3's maximum ID and maximum IDNOMBRE. With maxima of 12
        // and 15 the new id is 16, and an empty IDT3 gives 1. Checked arithmetic throws on
        // overflow instead of wrapping.
        int meshId = checked(Math.Max(
            Max(t3, id),
            Max(t3, idNombre)) + 1);
        if (meshId > 999)
            throw new InvalidOperationException(
                "Esta base de datos ha agotado los identificadores de malla compatibles (1–999).");
        // First free TV3 id, handed to build together with the mesh id.
        int previous = checked(Max(tv, id) + 1);

        var payload = build(meshId, previous);
        var created = new List<string>();
        // Shared rows may only target these four tables; the check runs before anything is
        // created, so nothing needs cleanup here.
        if (payload.SharedTables.Any(t =>
                !new[] { "IDT3", "TV3", "NPSID", "IDCALCULOS" }.Contains(t.TableName, StringComparer.OrdinalIgnoreCase)))
            throw new ArgumentException("Tabla compartida no válida.");
        try
        {
            foreach (var table in payload.CalculationTables)
            {
                token.ThrowIfCancellationRequested();
                if (existing.Any(n => n.Equals(table.TableName, StringComparison.OrdinalIgnoreCase)))
                    throw new InvalidOperationException("Ya existe la tabla " + table.TableName);
                // Maps .NET column types to schema type names: autoincrement becomes identity, int
                // becomes long, and unlisted types fall back to double. A length is passed only
                // for strings.
                var columns = table.Columns.Cast<DataColumn>().Select(c =>
                    new CapaDatabaseSchema.Column(c.ColumnName,
                        c.AutoIncrement ? "identity" : c.DataType == typeof(string) ? "text" :
                        c.DataType == typeof(short) ? "short" : c.DataType == typeof(int) ? "long" :
                        c.DataType == typeof(float) ? "single" : c.DataType == typeof(bool) ? "bool" : "double",
                        c.DataType == typeof(string) ? c.MaxLength : 0,
                        !c.AllowDBNull, table.PrimaryKey.Contains(c))).ToArray();
                foreach (var sql in CapaDatabaseSchema.CreationSql(new CapaDatabaseSchema.Table(table.TableName, columns, []),
                             type, engine.EscapeIdentifier))
                    engine.ExecuteNonQuery(sql);
                // Recorded for the catch block, which drops the tables listed here.
                created.Add(table.TableName);
            }

            var allTables = payload.SharedTables.Concat(payload.CalculationTables).ToList();
            using (var tx = engine.BeginWriteTransaction(IsAccess(type) ? "IDCALCULOS" : "idcalculos"))
            {
                foreach (DataTable table in allTables)
                {
                    // Autoincrement columns are left out, so the database assigns their values.
                    var columns = table.Columns.Cast<DataColumn>().Where(c => !c.AutoIncrement).ToArray();
                    using var cmd = tx.CreateCommand(token);
                    // Builds one command per table with parameters @p0, @p1… in column order; only
                    // their values change from row to row.
                    var parameters = columns.Select((c, i) =>
                    {
                        var p = engine.CreateParameter("@p" + i, DBNull.Value);
                        p.DbType = c.DataType == typeof(string) ? DbType.String : c.DataType == typeof(short)
                            ? DbType.Int16 : c.DataType == typeof(int) ? DbType.Int32 :
                            c.DataType == typeof(float) ? DbType.Single : c.DataType == typeof(bool)
                                ? DbType.Boolean : DbType.Double;
                        if (p is IDbDataParameter db && c.DataType == typeof(string)) db.Size = c.MaxLength;
                        cmd.Parameters.Add(p);
                        return p;
                    }).ToArray();
                    cmd.CommandText = $"INSERT INTO {Table(table.TableName)} ({string.Join(",", columns.Select(ColumnName))}) VALUES ({string.Join(",", parameters.Select(p => engine.ParameterPlaceholder(p.ParameterName)))})";
                    foreach (DataRow row in table.Rows)
                    {
                        token.ThrowIfCancellationRequested();
                        for (int i = 0; i < columns.Length; i++) parameters[i].Value = row[columns[i]];
                        cmd.ExecuteNonQuery();
                    }
                }

                // A cancellation that arrives after the last row still stops before Commit.
                token.ThrowIfCancellationRequested();
                tx.Commit();
            }

            // The triangle count is the row count of the shared table named exactly "TV3",
            // case-sensitively. Single throws unless exactly one such table is present.
            return new Saved(meshId,
                payload.SharedTables.Single(t => t.TableName == "TV3").Rows.Count,
                name);
        }
        catch (Exception ex)
        {
            // Drops the created tables newest first. Drop failures are collected rather than
            // thrown, so the original exception is not lost. If every drop succeeds, it is
            // rethrown unchanged; otherwise an AggregateException carries it first, followed by
            // the drop errors.
            var cleanup = new List<Exception>();
            foreach (string tableName in created.AsEnumerable().Reverse())
            {
                try { engine.ExecuteNonQuery("DROP TABLE " + Table(tableName)); }
                catch (Exception dropEx) { cleanup.Add(dropEx); }
            }
            if (cleanup.Count > 0)
                throw new AggregateException(
                    "No se completó el guardado y quedaron tablas nuevas pendientes de limpieza.",
                    new[] { ex }.Concat(cleanup));
            throw;
        }
        }

        // MAX over an empty table yields NULL, which is read as 0.
        int Max(string table, string column)
        {
            object value = engine.ExecuteScalar($"SELECT MAX({column}) FROM {table}");
            return Convert.ToInt32(value is null or DBNull ? 0 : value);
        }
        // Non-Access engines get lower-cased names before escaping; column names pass through the
        // same rule.
        string Table(string table) => engine.EscapeIdentifier(IsAccess(type) ? table : table.ToLowerInvariant());
        string ColumnName(DataColumn column) => Table(column.ColumnName);
    }
}
