/*
 * Writes imported block rows, keyed by X, Y and Z, into the context's blocks table. Insert checks
 * the requested columns and folds duplicate keys. It then re-reads the live schema and validates
 * the key, legacy id and selected columns against it. Large batches go to the staged Access or
 * server routines. Otherwise a single transaction reads existing rows per key batch and runs one
 * parameterised INSERT or UPDATE per row. ConvertFor coerces each value to its column type, Value
 * reads row values for duplicate comparison, and Bind copies converted values onto the prepared
 * commands by position.
 */
using System.Data.Common;
using System.Globalization;
using System.Data;
using System.Data.OleDb;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Data.Infrastructure.MySql;
using RMFreeCore.Data.Infrastructure.PostgreSql;
using RMFreeCore.Models;
namespace RMFreeCore.Data.Blocks;

public sealed partial class BlockDatabaseUpdater
{
    /// <summary>
    /// Inserts imported block values by the canonical key and validated database columns only.
    /// </summary>
    public BlockDatabaseInsertResult Insert(
        BlockDataSourceContext context,
        IReadOnlyCollection<BlockDatabaseInsertRow> rows,
        IReadOnlyList<DbColumnInfo> selectedFields,
        bool overwrite = false,
        CancellationToken cancellation = default,
        IProgress<int>? progress = null,
        IProgress<BlockDatabaseInsertProgress>? detailedProgress = null)
    {
        ArgumentNullException.ThrowIfNull(context);
        ArgumentNullException.ThrowIfNull(rows);
        ArgumentNullException.ThrowIfNull(selectedFields);
        // A context without a database fails with NoDatabaseSource even when the row set is empty,
        // because this runs before any row is examined.
        if (!HasSource(context)) throw new ArgumentException("NoDatabaseSource");
        cancellation.ThrowIfCancellationRequested();
        bool legacy = IsRecMinFree(context);
        // Names are compared case-insensitively, so two selected columns differing only by case
        // count as a duplicate; duplicates and read-only columns both raise ReadOnlyField.
        if (
            selectedFields.Select(c => c.Name).Distinct(StringComparer.OrdinalIgnoreCase).Count() != selectedFields.Count
            || selectedFields.Any(c => c.IsReadOnly))
        {
            throw new ArgumentException("ReadOnlyField");
        }

        detailedProgress?.Report(new BlockDatabaseInsertProgress("Validating", 0, rows.Count, 0, 0));
        // Repeated keys are accepted only when every selected field matches, compared through
        // Value so DBNull and an absent field both count as null; the dropped repeats are reported
        // as rows.Count - values.Count.
        var values = new Dictionary<BlockDatabaseKey, BlockDatabaseInsertRow>(rows.Count);
        foreach (BlockDatabaseInsertRow row in rows)
        {
            cancellation.ThrowIfCancellationRequested();
            // In legacy mode RecMinFreeId runs on every incoming key before the database is
            // opened; its return value is not kept here.
            if (legacy) RecMinFreeId(row.Key);
            if (values.TryGetValue(row.Key, out BlockDatabaseInsertRow? previous))
            {
                if (selectedFields.Any(c => !Equals(Value(previous, c.Name), Value(row, c.Name))))
                    throw new ArgumentException("ConflictingBlocks");
            }
            else values.Add(row.Key, row);
        }
        // With nothing to write, all-zero counts are returned without opening the database.
        if (values.Count == 0) return new BlockDatabaseInsertResult(0, 0, 0, 0, 0, 0, 0);

        using DatabaseEngineBase engine = Open(context);
        // The schema is read fresh so the caller's column list can be compared against the table
        // as it is now.
        IReadOnlyList<DbColumnInfo> schema = engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks);
        DbColumnInfo Field(string name) => schema.GetColumn(name) ?? throw new ArgumentException("InvalidKeyFields");
        // A selected field must still exist with the same definition and be insertable.
        DbColumnInfo Editable(DbColumnInfo selected)
        {
            // A selected column that has vanished or changed definition raises FieldChanged; one
            // that exists but cannot be inserted raises ReadOnlyField.
            DbColumnInfo current = schema.GetColumn(selected.Name) ?? throw new ArgumentException("FieldChanged");
            if (!SameField(current, selected)) throw new ArgumentException("FieldChanged");
            if (!CanInsertField(context, current)) throw new ArgumentException("ReadOnlyField");
            return current;
        }
        // A non-blank prepared scope restricts which existing rows may be updated, both in the
        // UPDATE's WHERE and in the scoped read below.
        string scope = PostgreSqlSqlNames.Prepare(
            engine,
            context.DatabaseInfo.NombreTablaBlks,
            context.WhereClause,
            schema);
        // The coordinate columns must be writable, not auto-increment, and of integer or number
        // kind, otherwise InvalidKeyFields.
        DbColumnInfo[] keys = [Field("idx"), Field("idy"), Field("idz")];
        if (keys.Any(c => c.IsReadOnly || c.IsAutoIncrement || (
            DatabaseFieldValue.Kind(c) != DatabaseFieldKind.Integer
            && DatabaseFieldValue.Kind(c) != DatabaseFieldKind.Number))) throw new ArgumentException("InvalidKeyFields");
        DbColumnInfo[] selected = selectedFields.Select(Editable).ToArray();
        // SingleOrDefault throws if more than one column is named id when case is ignored.
        DbColumnInfo? id = legacy
            ? schema.SingleOrDefault(c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase))
            : null;
        if (legacy && (id == null || id.IsReadOnly || id.IsAutoIncrement || (
            DatabaseFieldValue.Kind(id) != DatabaseFieldKind.Integer
            && DatabaseFieldValue.Kind(id) != DatabaseFieldKind.Number
            && DatabaseFieldValue.Kind(id) != DatabaseFieldKind.Text)))
            throw new ArgumentException("InvalidLegacyId");
        // The legacy id column, when present, is always first among the data columns, which the id
        // check in the write loop relies on when it reads fieldValues[0].
        DbColumnInfo[] dataColumns = (id == null ? [] : new[] { id })
            .Concat(selected)
            .ToArray();
        DbColumnInfo[] columns = keys.Concat(dataColumns).ToArray();
        string table = engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks);
        string[] keyNames = keys.Select(c => c.Name).ToArray();
        // Parameters for the columns in order: key columns are @k0..@k2, the others @p0, @p1, ...
        void Command(DatabaseWriteCommand command, DbColumnInfo[] bound)
        {
            int data = 0;
            foreach (DbColumnInfo column in bound)
            {
                // Example: binding keys then two data columns yields @k0, @k1, @k2, @p0, @p1;
                // binding two data columns then keys yields @p0, @p1, @k0, @k1, @k2. Bind fills by
                // position, so values must follow the same order.
                int key = Array.IndexOf(keys, column);
                command.Parameters.Add(engine.CreateFieldParameter(key >= 0 ? "@k" + key : "@p" + data++, column, null));
            }
        }
        string Parameters(DatabaseWriteCommand command) =>
            string.Join(", ", command.Parameters.Cast<IDataParameter>().Select(p => engine.ParameterPlaceholder(p.ParameterName)));

        // Access over OleDb with at least 256 distinct keys tries the staged path first; a null
        // result means it declined, and control falls through to the server check and then the
        // per-row transaction.
        if (engine is AccessDatabaseEngine access && access.WriteConnection is OleDbConnection accessConnection
            && values.Count >= 256)
        {
            BlockDatabaseInsertResult? result = InsertAccessStaged(access, accessConnection, context, values,
                rows.Count - values.Count, keys, dataColumns,
                id, overwrite, cancellation, progress, detailedProgress);
            if (result != null) return result;
        }
        if (ServerBatch(engine, values.Count))
            return InsertServerStaged(engine, context, values, rows.Count - values.Count, keys, dataColumns,
                overwrite, scope, cancellation, progress, detailedProgress);

        using DatabaseWriteTransaction transaction = engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);
        // Set just before Commit so the catch block can tell a commit failure from an earlier one.
        bool committing = false;
        try
        {
            using DatabaseWriteCommand insert = transaction.CreateCommand(cancellation);
            Command(insert, columns);
            insert.CommandText =
                $"INSERT INTO {table} ({string.Join(", ", columns.Select(c => engine.EscapeIdentifier(c.Name)))}) VALUES ({Parameters(insert)})";
            using DatabaseWriteCommand update = transaction.CreateCommand(cancellation);
            // The update binds data columns before keys, so its values are passed as fieldValues
            // followed by keyValues.
            Command(update, dataColumns.Concat(keys).ToArray());
            // The SET placeholder index i lines up with the @p counter in Command because data
            // columns are bound in the same order.
            IEnumerable<string> setClauses = dataColumns.Select((c, i) =>
                $"{engine.EscapeIdentifier(c.Name)} = {engine.ParameterPlaceholder("@p" + i)}");
            string where = string.Join(" AND ", keyNames.Select((n, i) =>
                $"{engine.EscapeIdentifier(n)} = {engine.ParameterPlaceholder($"@k{i}")}"));
            // The scope is wrapped in parentheses so any OR inside it cannot loosen the key match.
            if (!string.IsNullOrWhiteSpace(scope)) where += " AND (" + scope + ")";
            update.CommandText = $"UPDATE {table} SET {string.Join(", ", setClauses)} WHERE {where}";

            int changed = 0, inserted = 0, skipped = 0, unchangedByValueComparison = 0,
                unchangedByScope = 0, processed = 0, reported = -1;
            if (engine.KeyBatchSize <= 0) throw new InvalidOperationException("Invalid database batch size.");
            foreach (BlockDatabaseKey[] keyBatch in values.Keys.Chunk(engine.KeyBatchSize))
            {
                cancellation.ThrowIfCancellationRequested();
                // existing holds every stored row for the batch; with overwrite and a scope,
                // unchanged holds only those inside the scope, otherwise it is the same
                // dictionary.
                Dictionary<BlockDatabaseKey, object[]> existing = ExistingValues(engine, transaction,
                    context.DatabaseInfo.NombreTablaBlks, keys, dataColumns, keyBatch, null, cancellation);
                Dictionary<BlockDatabaseKey, object[]> unchanged = overwrite && !string.IsNullOrWhiteSpace(scope)
                    ? ExistingValues(engine, transaction, context.DatabaseInfo.NombreTablaBlks,
                        keys, dataColumns, keyBatch, scope, cancellation)
                    : existing;
                foreach (BlockDatabaseKey key in keyBatch)
                {
                    cancellation.ThrowIfCancellationRequested();
                    bool exists = existing.TryGetValue(key, out object[]? old);
                    // Without overwrite an existing row is never touched and only counted as
                    // skipped.
                    if (exists && !overwrite) { skipped++; continue; }
                    // A row that exists but lies outside the scope is left alone and counted
                    // separately.
                    if (exists && !unchanged.ContainsKey(key)) { unchangedByScope++; continue; }
                    BlockDatabaseInsertRow row = values[key];
                    object[] keyValues =
                    [
                        ConvertFor(keys[0], key.X, key),
                        ConvertFor(keys[1], key.Y, key),
                        ConvertFor(keys[2], key.Z, key)
                    ];
                    // The key converted for its column must equal the original coordinate
                    // numerically, otherwise InvalidKeyFields.
                    for (int i = 0; i < 3; i++)
                        if (Convert.ToDecimal(keyValues[i], CultureInfo.InvariantCulture) != (i == 0 ? key.X : i == 1 ? key.Y : key.Z)) throw new ArgumentException("InvalidKeyFields");
                    // A data column with no entry in the row's values is written as null.
                    object[] fieldValues = dataColumns.Select(c => ConvertFor(c, row.Values.TryGetValue(c.Name, out object? value) ? value : null, key)).ToArray();
                    // For a non-text legacy id, the converted value must numerically equal the id
                    // RecMinFreeId builds for this key.
                    if (legacy && id!.DataType != typeof(string) && Convert.ToDecimal(fieldValues[0], CultureInfo.InvariantCulture) != decimal.Parse(RecMinFreeId(key), CultureInfo.InvariantCulture))
                        throw new ArgumentException("InvalidLegacyId");
                    // Equals on boxed values also compares their types, so a converted value
                    // counts as unchanged only when it matches the stored value's type as well as
                    // its value.
                    if (exists)
                    {
                        // Replaying the same mapped values is pointless, so rows whose
                        // values already match are counted and left untouched.
                        if (fieldValues.Length == 0 || fieldValues.Select((v, i) => Equals(v, old![i])).All(b => b))
                        {
                            unchangedByValueComparison++;
                            continue;
                        }
                        Bind(update, fieldValues.Concat(keyValues).ToArray());
                        // Each statement must touch exactly one row; any other count raises
                        // DatabaseChanged and rolls everything back.
                        if (update.ExecuteNonQuery() != 1) throw new ArgumentException("DatabaseChanged");
                        changed++;
                    }
                    else
                    {
                        Bind(insert, keyValues.Concat(fieldValues).ToArray());
                        if (insert.ExecuteNonQuery() != 1) throw new ArgumentException("DatabaseChanged");
                        inserted++;
                    }
                }
                // inserted is the running total across batches, so once any row is inserted this
                // read repeats for every later batch; its result is not used.
                if (inserted > 0)
                    ExistingValues(engine, transaction, context.DatabaseInfo.NombreTablaBlks, keys,
                        dataColumns, keyBatch, null, cancellation);
                processed += keyBatch.Length;
                // The multiplication is done in long so large counts cannot overflow; for example,
                // 3 of 8 keys gives 300 / 8 = 37 percent.
                int percent = (int)(processed * 100L / values.Count);
                detailedProgress?.Report(new BlockDatabaseInsertProgress(
                    "Writing",
                    processed,
                    values.Count,
                    inserted,
                    changed));
                // The simple progress only reports when the whole percent changes, while detailed
                // progress reports after every batch.
                if (percent != reported)
                {
                    progress?.Report(percent);
                    reported = percent;
                }
            }
            cancellation.ThrowIfCancellationRequested();
            committing = true;
            transaction.Commit();
            return new BlockDatabaseInsertResult(
                values.Count,
                inserted,
                changed,
                skipped,
                unchangedByScope,
                unchangedByValueComparison,
                rows.Count - values.Count);
        }
        catch (Exception ex)
        {
            // A failed rollback is wrapped together with the original error in one
            // AggregateException.
            try { transaction.Rollback(); }
            catch (Exception rollbackFailure) { throw new BlockDatabaseDeleteException(new AggregateException(ex, rollbackFailure)); }
            // A failure during Commit is wrapped; earlier failures are rethrown as they are.
            if (committing) throw new BlockDatabaseDeleteException(ex);
            // If cancellation was requested, the rollback is followed by an
            // OperationCanceledException instead of the original error.
            cancellation.ThrowIfCancellationRequested();
            throw;
        }
    }

    /// <summary>
    /// Column names are not compared because both columns were already matched by name; every other
    /// definition detail must be equal.
    /// </summary>
    private static bool SameField(DbColumnInfo a, DbColumnInfo b)
        => a.DataType == b.DataType
            && a.IsNullable == b.IsNullable
            && a.MaxLength == b.MaxLength
            && a.NumericPrecision == b.NumericPrecision
            && a.NumericScale == b.NumericScale
            && a.SqlTypeName == b.SqlTypeName;


    private static object? Value(BlockDatabaseInsertRow row, string field)
    {
        if (row.Values.TryGetValue(field, out object? exact))
            return exact is DBNull ? null : exact;
        // When no exact key exists, the first case-insensitive match is used; if none matches, the
        // default pair's null value is returned, so absent and DBNull both give null.
        KeyValuePair<string, object?>? value = row.Values.FirstOrDefault(p => p.Key.Equals(field, StringComparison.OrdinalIgnoreCase));
        return value?.Value is DBNull ? null : value?.Value;
    }

    private static object? ConvertFor(DbColumnInfo column, object? raw, BlockDatabaseKey key)
    {
        try
        {
            if (raw is DBNull) raw = null;
            object? result = raw;
            // Values already of the column's CLR type, and null, skip conversion but are still
            // validated.
            if (raw != null && raw.GetType() != column.DataType)
            {
                if (DatabaseFieldValue.Kind(column) == DatabaseFieldKind.Integer && raw is not string)
                {
                    decimal convertedNumber = System.Convert.ToDecimal(raw, CultureInfo.InvariantCulture);
                    // Non-text input to an integer column must be whole: 3.0 passes and becomes 3,
                    // while 3.5 raises InvalidFieldValue.
                    if (decimal.Truncate(convertedNumber) != convertedNumber)
                        throw new ArgumentException("InvalidFieldValue");
                }
                // Text is parsed with invariant culture; other values are converted with
                // Convert.ChangeType.
                result = raw is string text
                    ? DatabaseFieldValue.Parse(column, text, false, CultureInfo.InvariantCulture)
                    : System.Convert.ChangeType(raw, column.DataType, CultureInfo.InvariantCulture);
            }

            DatabaseFieldValue.Validate(column, result);
            return result;
        }
        catch (Exception ex) when (ex is ArgumentException or InvalidCastException or FormatException or OverflowException)
        {
            // Conversion errors are reported against the column and key; an ArgumentException
            // keeps its message as the reason, while other listed errors use InvalidFieldValue.
            throw new BlockDatabaseInsertValueException(
                column.Name,
                key,
                ex is ArgumentException ? ex.Message : "InvalidFieldValue",
                ex);
        }
    }

    private static void Bind(DatabaseWriteCommand command, object?[] values)
    {
        // The prepared commands are reused for every row, so each call overwrites all parameter
        // values, and string sizes, by position.
        for (int i = 0; i < values.Length; i++)
        {
            IDataParameter parameter = (IDataParameter)command.Parameters[i];
            object? value = values[i];
            if (value is char c) value = c.ToString();
            // The size follows the text length with a minimum of 1, so an empty string still gets
            // a size of 1.
            if (parameter is IDbDataParameter dbParameter && value is string text)
                dbParameter.Size = Math.Max(1, text.Length);
            parameter.Value = value ?? DBNull.Value;
        }
    }

}
