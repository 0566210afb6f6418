/*
 * Writes mining stope assignments and per-block field values into the block table, and checks
 * free-text SQL conditions for bulk count, delete and update operations. SaveMiningCore compares a
 * snapshot with the live schema and rows, adds the target column if it is missing, and then
 * updates or inserts each assigned block in batches inside one write transaction.
 * UpdateFieldValues and UpdateFieldValuesRequired convert the values for each block, check
 * duplicate keys, and pass the result to Execute. The SQL helpers join a multi-line condition into
 * one expression, scan it, and hand it to a COUNT query or to WriteSql. Rejections are raised as
 * ArgumentException whose message is a code, which ValidateValue and ValidateExpression return
 * instead of throwing.
 */
using System.Collections;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.MySql;
using RMFreeCore.Data.Infrastructure.PostgreSql;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

public sealed partial class BlockDatabaseUpdater
{
    /// <summary>
    /// Key, grade and weight columns are found by case-insensitive name, and First throws if one is
    /// absent. The target may not be the grade, the weight or any id column. Every assignment's
    /// current row must still match the snapshot before it is written. The result holds the
    /// created, changed and unchanged counts plus the final rows by key.
    /// </summary>
    private BlockMiningWriteResult SaveMiningCore(
        BlockMiningSnapshot snapshot,
        IReadOnlyList<BlockMiningAssignment> assignments,
        string targetName,
        string gradeName,
        string weightName,
        CancellationToken token,
        IProgress<int>? progress)
    {
        token.ThrowIfCancellationRequested();
        var context = snapshot.Context;
        using var engine = Open(context);
        var schema = engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks).ToList();
        DbColumnInfo Find(string name) => schema.First(column => column.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        var keys = new[] { "idx", "idy", "idz" }.Select(Find).ToArray();
        var grade = Find(gradeName);
        var weight = Find(weightName);
        if (targetName.Equals(gradeName, StringComparison.OrdinalIgnoreCase) ||
            targetName.Equals(weightName, StringComparison.OrdinalIgnoreCase) ||
            new[] { "id", "id1", "idx", "idy", "idz" }.Contains(targetName, StringComparer.OrdinalIgnoreCase))
        {
            throw new ArgumentException("MiningProtectedField");
        }
        // The limit is counted in UTF-8 bytes, not characters. For example, 32 letters that take
        // two bytes each make 64 bytes and are refused.
        if (string.IsNullOrWhiteSpace(targetName) || targetName.Any(char.IsControl) ||
            Encoding.UTF8.GetByteCount(targetName) > 63)
        {
            throw new ArgumentException("MiningInvalidField");
        }
        var existing = schema.FirstOrDefault(column => column.Name.Equals(targetName, StringComparison.OrdinalIgnoreCase));
        // A column that already exists is reused only when CanStoreMining accepts its definition.
        if (existing != null && !CanStoreMining(existing))
        {
            throw new ArgumentException("MiningInvalidField");
        }
        foreach (var field in snapshot.Fields)
        {
            // Each snapshot field must still exist with the exact same name and a definition that
            // SameField accepts; otherwise the save stops with FieldChanged.
            if (!schema.Any(column => column.Name == field.Name && SameField(column, field)))
            {
                throw new ArgumentException("FieldChanged");
            }
        }
        var postgres = context.DatabaseInfo.TipoDb == BlockDatabaseType.PostgreSql;
        var mysql = context.DatabaseInfo.TipoDb is BlockDatabaseType.MySql or BlockDatabaseType.MariaDb;
        var createdField = false;
        var changed = false;
        DatabaseWriteTransaction? transaction = null;
        var table = engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks);
        try
        {
            // On MySQL and MariaDB a write transaction is opened and rolled back at once. A
            // failure to open one therefore shows up before the column is added, since that ALTER
            // runs outside any transaction on these engines.
            if (mysql)
            {
                using var probe = engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);
                probe.Rollback();
            }
            // A missing target is described locally as a nullable int column. On PostgreSQL the
            // ALTER runs inside the transaction that later carries the writes, so a rollback
            // removes the column too. Other engines run the ALTER directly.
            if (existing == null)
            {
                existing = new DbColumnInfo { Name = targetName, DataType = typeof(int), IsNullable = true };
                if (postgres)
                {
                    transaction = engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);
                    using (var command = transaction.CreateCommand(token))
                    {
                        command.CommandText = $"ALTER TABLE {table} ADD COLUMN {engine.EscapeIdentifier(targetName)} INTEGER NULL";
                        command.ExecuteNonQuery();
                    }
                }
                else engine.ExecuteNonQuery($"ALTER TABLE {table} ADD {engine.EscapeIdentifier(targetName)} INTEGER NULL");
                createdField = true;
                schema.Add(existing);
            }
            // If PostgreSQL already opened a transaction for the ALTER, that same transaction is
            // kept.
            transaction ??= engine.BeginWriteTransaction(context.DatabaseInfo.NombreTablaBlks);
            if (postgres)
            {
                using var command = transaction.CreateCommand(token);
                // SHARE ROW EXCLUSIVE blocks other writers until commit but still allows reads, so
                // the rows checked below cannot change before the writes land.
                command.CommandText = $"LOCK TABLE {table} IN SHARE ROW EXCLUSIVE MODE";
                command.ExecuteNonQuery();
            }
            // Maps each processed key to its final row; this map is returned in the result.
            var current = new Dictionary<BlockDatabaseKey, Dictionary<string, object?>>();
            int changedRows = 0, createdRows = 0, unchanged = 0, processed = 0;
            // Math.Max keeps the chunk size at 1 or more even if KeyBatchSize is zero or negative.
            foreach (var batch in assignments.Chunk(Math.Max(1, engine.KeyBatchSize)))
            {
                token.ThrowIfCancellationRequested();
                var batchRows = LoadRowsByKeys(engine, transaction, context, batch.Select(item => item.Key).ToArray(), true);
                foreach (var assignment in batch)
                {
                    token.ThrowIfCancellationRequested();
                    // Whether the block exists must agree with the snapshot. A block that appeared
                    // or vanished, or any snapshot field whose value differs, aborts the whole
                    // save with DatabaseChanged.
                    var hasCurrent = batchRows.TryGetValue(assignment.Key, out var row);
                    var hadPrevious = snapshot.Rows.TryGetValue(assignment.Key, out var previous);
                    if (hasCurrent != hadPrevious) throw new ArgumentException("DatabaseChanged");
                    if (hasCurrent && snapshot.Fields.Any(field => !SameValue(row![field.Name], previous![field.Name])))
                    {
                        throw new ArgumentException("DatabaseChanged");
                    }
                    // A text column receives the stope as an invariant-culture string. Any other
                    // column receives it converted to the column's .NET type.
                    var value = DatabaseFieldValue.Kind(existing) == DatabaseFieldKind.Text
                        ? assignment.Stope.ToString(CultureInfo.InvariantCulture)
                        : Convert.ChangeType(assignment.Stope, existing.DataType, CultureInfo.InvariantCulture);
                    // The converted value must equal the stope exactly when read back as a double.
                    // For example, 2.5 converted to Int32 becomes 2, fails this test and is
                    // refused.
                    if (DatabaseFieldValue.Kind(existing) != DatabaseFieldKind.Text && Convert.ToDouble(value) != assignment.Stope)
                    {
                        throw new ArgumentException("MiningInvalidField");
                    }
                    DatabaseFieldValue.Validate(existing, value);
                    if (hasCurrent)
                    {
                        // When the stored value already matches under SameValue, no UPDATE is
                        // issued and the row is only counted as unchanged.
                        if (SameValue(row!.GetValueOrDefault(existing.Name), value))
                        {
                            unchanged++;
                            current[assignment.Key] = row;
                            continue;
                        }
                        // The UPDATE is addressed by the three key columns. Any affected-row count
                        // other than exactly 1 means the table changed underneath, and the row
                        // dictionary is updated in place only after success.
                        using var command = transaction.CreateCommand(token);
                        command.Parameters.Add(engine.CreateFieldParameter("@case", existing, value));
                        var predicate = KeyPredicate(engine, command, keys.Select(key => key.Name).ToArray(), [assignment.Key], null);
                        command.CommandText = $"UPDATE {table} SET {engine.EscapeIdentifier(existing.Name)}={engine.ParameterPlaceholder("@case")} WHERE {predicate}";
                        if (command.ExecuteNonQuery() != 1) throw new ArgumentException("DatabaseChanged");
                        changedRows++;
                        row[existing.Name] = value;
                        current[assignment.Key] = row;
                    }
                    else
                    {
                        // The insert path covers blocks missing from both the snapshot and the
                        // table. Columns start with idx, idy and idz. A RecMinFree layout also
                        // needs id, derived from the key. Grade, weight and the target column
                        // follow.
                        var columns = new List<DbColumnInfo>(keys);
                        var values = new List<object?> { assignment.Key.X, assignment.Key.Y, assignment.Key.Z };
                        if (IsRecMinFree(snapshot.Context))
                        {
                            var id = Find("id");
                            columns.Add(id);
                            values.Add(RecMinFreeId(assignment.Key));
                        }
                        columns.AddRange(new[] { grade, weight, existing });
                        values.AddRange(new object?[] { assignment.Grade, assignment.Tonnes, value });
                        if (assignment.InsertValues != null)
                        {
                            // Columns are compared by name only, so the target column, which was
                            // added to schema as a separate object, is not listed twice. Only
                            // names that InsertValues contains are added.
                            foreach (var column in schema.Where(column => !columns.Contains(column, EqualityComparer<DbColumnInfo>.Create((a, b) => a?.Name == b?.Name))))
                            {
                                if (assignment.InsertValues.TryGetValue(column.Name, out var inserted))
                                {
                                    columns.Add(column); values.Add(inserted);
                                }
                            }
                        }
                        using var command = transaction.CreateCommand(token);
                        for (var index = 0; index < columns.Count; index++)
                        {
                            // Parameters @v0, @v1 and so on follow the column order. Each value
                            // passes through ConvertFor together with the block key.
                            command.Parameters.Add(engine.CreateFieldParameter("@v" + index, columns[index], ConvertFor(columns[index], values[index], assignment.Key)));
                        }
                        command.CommandText = $"INSERT INTO {table} ({string.Join(",", columns.Select(column => engine.EscapeIdentifier(column.Name)))}) VALUES ({string.Join(",", Enumerable.Range(0, columns.Count).Select(index => engine.ParameterPlaceholder("@v" + index)))})";
                        if (command.ExecuteNonQuery() != 1) throw new ArgumentException("DatabaseChanged");
                        createdRows++;
                    }
                }
                // After each batch the rows are loaded again, so current holds what the table now
                // contains, including the newly inserted rows.
                foreach (var key in LoadRowsByKeys(engine, transaction, context, batch.Select(item => item.Key).ToArray(), false)) current[key.Key] = key.Value;
                processed += batch.Length;
                // The product uses long to avoid overflow, and integer division truncates. For
                // example, 250 of 1000 reports 25. With no assignments the loop never runs, so
                // there is no division by zero.
                progress?.Report((int)(processed * 100L / assignments.Count));
            }
            token.ThrowIfCancellationRequested();
            // Because changed is set just before Commit, a failure during Commit is wrapped in
            // BlockDatabaseDeleteException instead of being rethrown as it is.
            changed = true;
            transaction.Commit();
            return new BlockMiningWriteResult(createdRows, changedRows, unchanged, current);
        }
        catch (Exception ex)
        {
            // If the rollback also fails, both exceptions travel together in an
            // AggregateException. A column created on MySQL survives the rollback, so its name is
            // stored in the exception's Data for the caller.
            try { transaction?.Rollback(); }
            catch (Exception rollbackException) { throw new BlockDatabaseDeleteException(new AggregateException(ex, rollbackException)); }
            if (changed) throw new BlockDatabaseDeleteException(ex);
            if (createdField && mysql) ex.Data["MiningFieldCreated"] = targetName;
            throw;
        }
        finally { transaction?.Dispose(); }
    }

    /// <summary>
    /// DBNull counts as null, and byte arrays are compared element by element. Other convertible
    /// values are compared as decimals, so int 1, long 1, double 1.0 and true are all equal.
    /// Strings and DateTime are excluded, so "1" does not equal 1. If a value cannot be converted
    /// to decimal, for example a double NaN, the plain Equals comparison is used.
    /// </summary>
    private static bool SameValue(object? a, object? b)
    {
        a = a is DBNull ? null : a;
        b = b is DBNull ? null : b;
        if (a is byte[] left && b is byte[] right) return StructuralComparisons.StructuralEqualityComparer.Equals(left, right);
        if (a is IConvertible && b is IConvertible && a is not string and not DateTime && b is not string and not DateTime)
        {
            try { return Convert.ToDecimal(a, CultureInfo.InvariantCulture) == Convert.ToDecimal(b, CultureInfo.InvariantCulture); }
            catch { }
        }
        return Equals(a, b);
    }

    /// <summary>
    /// Same as the full overload, with no detailed progress reporting.
    /// </summary>
    public BlockDatabaseUpdateResult UpdateFieldValues(
        BlockDataSourceContext context,
        IReadOnlyCollection<BlockDatabaseFieldRow> rows,
        DbColumnInfo field,
        CancellationToken cancellation = default,
        IProgress<int>? progress = null)
        => UpdateFieldValues(context, rows, field, cancellation, progress, null);

    /// <summary>
    /// The field must pass CanUpdateField. A key may repeat only when its converted values are
    /// equal under Equals. Every key from rows, duplicates included, goes to Execute with the value
    /// map and false.
    /// </summary>
    public BlockDatabaseUpdateResult UpdateFieldValues(
        BlockDataSourceContext context,
        IReadOnlyCollection<BlockDatabaseFieldRow> rows,
        DbColumnInfo field,
        CancellationToken cancellation,
        IProgress<int>? progress,
        IProgress<BlockDatabaseDeleteProgress>? detailedProgress)
    {
        if (!CanUpdateField(field))
        {
            throw new ArgumentException("ReadOnlyField");
        }
        var values = new Dictionary<BlockDatabaseKey, object?>();
        foreach (var row in rows)
        {
            cancellation.ThrowIfCancellationRequested();
            var value = ConvertFor(field, row.Value, row.Key);
            if (values.TryGetValue(row.Key, out var existing) && !Equals(existing, value))
            {
                throw new ArgumentException("ConflictingBlocks");
            }
            values[row.Key] = value;
        }
        return Execute(
            context,
            rows.Select(row => row.Key).ToArray(),
            field,
            null,
            cancellation,
            progress,
            values,
            detailedProgress,
            false,
            null);
    }

    /// <summary>
    /// Unlike UpdateFieldValues, each value here is checked with Validate, and a repeated key is
    /// refused even when its value is the same.
    /// </summary>
    public BlockDatabaseUpdateResult UpdateFieldValuesRequired(
        BlockDataSourceContext context,
        IReadOnlyCollection<BlockDatabaseFieldRow> rows,
        DbColumnInfo field,
        CancellationToken cancellation = default,
        IProgress<int>? progress = null,
        IReadOnlyCollection<BlockDatabaseExpectedRow>? expectedRows = null)
    {
        if (!CanUpdateField(field))
            throw new ArgumentException("ReadOnlyField");

        // An Access database with expected rows is written through a separate copy routine that
        // runs only on Windows.
        if (expectedRows != null && context.DatabaseInfo.TipoDb is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE)
        {
            if (!OperatingSystem.IsWindows()) throw new PlatformNotSupportedException("Access calculation saving requires Windows.");
            return WriteAccessCalculationCopy(context, rows, field, expectedRows, cancellation, progress);
        }

        var values = new Dictionary<BlockDatabaseKey, object?>();
        foreach (var row in rows)
        {
            cancellation.ThrowIfCancellationRequested();
            var value = ConvertFor(field, row.Value, row.Key);
            DatabaseFieldValue.Validate(field, value);
            if (!values.TryAdd(row.Key, value))
                throw new ArgumentException("ConflictingBlocks");
        }

        // Passes true and the expected rows to Execute, which the UpdateFieldValues path leaves as
        // false and null.
        return Execute(
            context,
            rows.Select(row => row.Key).ToArray(),
            field,
            null,
            cancellation,
            progress,
            values,
            null,
            true,
            expectedRows);
    }

    public DbColumnInfo CreateNumericField(BlockDataSourceContext context, string name, CancellationToken cancellation = default)
    {
        // The name must start with an ASCII letter and have at most 63 letters, digits or
        // underscores. For example, Au_2 is accepted, while 2Au and Au-2 are refused. The reserved
        // key names are refused in any letter case.
        if (!Regex.IsMatch(name, "^[A-Za-z][A-Za-z0-9_]{0,62}$") ||
            new[] { "idx", "idy", "idz", "id" }.Contains(name, StringComparer.OrdinalIgnoreCase))
        {
            throw new ArgumentException("InvalidFieldName");
        }
        cancellation.ThrowIfCancellationRequested();
        using var engine = Open(context);
        if (engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks).Any(column =>
            column.Name.Equals(name, StringComparison.OrdinalIgnoreCase)))
        {
            throw new ArgumentException("FieldExists");
        }
        // PostgreSQL spells the double type DOUBLE PRECISION; every other engine gets DOUBLE.
        var type = context.DatabaseInfo.TipoDb == BlockDatabaseType.PostgreSql ? "DOUBLE PRECISION" : "DOUBLE";
        engine.ExecuteNonQuery(
            $"ALTER TABLE {engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks)} ADD COLUMN {engine.EscapeIdentifier(name)} {type} NULL");
        // The schema is read again after the ALTER, so the returned column describes the type as
        // the database reports it.
        return engine.GetTableSchema(context.DatabaseInfo.NombreTablaBlks)
            .Single(column => column.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
    }

    public static string SelectionCondition(string text)
    {
        // Each non-blank line is trimmed, wrapped in parentheses and joined with AND. For example,
        // "a>1\r\n\r\n b<2 " becomes "(a>1) AND (b<2)". Text that is empty or all blank yields an
        // empty string.
        return string.Join(" AND ", text.Replace("\r\n", "\n").Replace('\r', '\n')
            .Split('\n').Where(line => !string.IsNullOrWhiteSpace(line)).Select(line => "(" + line.Trim() + ")"));
    }

    public static bool CanUpdateSqlField(DbColumnInfo field)
    {
        return CanUpdateField(field);
    }

    public static string RequireSqlCondition(string text)
    {
        var condition = SelectionCondition(text);
        if (condition.Length == 0)
        {
            throw new ArgumentException("SqlConditionRequired");
        }

        // quote holds the character that closes the current quoted span, or \0 outside one. A
        // doubled closing character stays inside the span, as in 'it''s' or [a]]b].
        char quote = '\0';
        for (var index = 0; index < condition.Length; index++)
        {
            var character = condition[index];
            if (quote != '\0')
            {
                if (character == quote)
                {
                    if (index + 1 < condition.Length && condition[index + 1] == quote)
                    {
                        index++;
                    }
                    else
                    {
                        quote = '\0';
                    }
                }
                continue;
            }
            // A bracket opens a span that is closed by ], while the other three quote characters
            // close themselves.
            if (character is '\'' or '"' or '`' or '[')
            {
                quote = character == '[' ? ']' : character;
                continue;
            }
            if (character == ';' || index + 1 < condition.Length && condition.Substring(index, 2) is "--" or "/*")
            {
                throw new ArgumentException("SqlConditionInvalid");
            }
        }
        // A quote still open at the end also rejects the condition.
        return quote == '\0' ? condition : throw new ArgumentException("SqlConditionInvalid");
    }

    public long CountSqlMatches(BlockDataSourceContext context, string sqlText)
    {
        // The condition is checked and then passed through PostgreSqlSqlNames.Prepare before being
        // placed in the COUNT query.
        var condition = RequireSqlCondition(sqlText);
        using var engine = Open(context);
        condition = PostgreSqlSqlNames.Prepare(engine, context.DatabaseInfo.NombreTablaBlks, condition);
        return Convert.ToInt64(engine.ExecuteScalar(
            $"SELECT COUNT(*) FROM {engine.EscapeIdentifier(context.DatabaseInfo.NombreTablaBlks)} WHERE {condition}"));
    }

    /// <summary>
    /// Passing no field, value or expression to WriteSql makes this a delete.
    /// </summary>
    public BlockDatabaseSqlResult DeleteSql(BlockDataSourceContext context, string sqlText)
        => WriteSql(context, sqlText, null, null, null);

    public BlockDatabaseSqlResult UpdateSqlField(
        BlockDataSourceContext context,
        string sqlText,
        DbColumnInfo field,
        object? value)
    {
        if (!CanUpdateSqlField(field))
        {
            throw new ArgumentException("ReadOnlyField");
        }
        // The value is checked against the field before any SQL is built.
        DatabaseFieldValue.Validate(field, value);
        return WriteSql(context, sqlText, field, value, null);
    }

    /// <summary>The code UpdateSqlField would refuse the typed text with, or null when it can be written.</summary>
    public string? ValidateValue(DbColumnInfo field, string text)
    {
        try
        {
            // Mirrors the checks in UpdateSqlField; parsing uses the current culture, and its
            // failure code is returned as the result.
            if (!CanUpdateSqlField(field)) return "ReadOnlyField";
            DatabaseFieldValue.Parse(field, text, false, System.Globalization.CultureInfo.CurrentCulture);
            return null;
        }
        catch (ArgumentException ex) { return ex.Message; }
    }

    /// <summary>The code UpdateSqlFieldExpression would refuse an expression for the field with, or null.</summary>
    public string? ValidateExpression(DbColumnInfo field, string expression) =>
        !CanUpdateSqlField(field) ? "ReadOnlyField"
        : DatabaseFieldValue.Kind(field) is not DatabaseFieldKind.Number and not DatabaseFieldKind.Boolean ? "InvalidFieldValue"
        : string.IsNullOrWhiteSpace(expression) ? "InvalidFieldValue" : null;

    public BlockDatabaseSqlResult UpdateSqlFieldExpression(
        BlockDataSourceContext context,
        string sqlText,
        DbColumnInfo field,
        string expression)
    {
        if (!CanUpdateSqlField(field))
        {
            throw new ArgumentException("ReadOnlyField");
        }
        // Only number and boolean fields accept an expression; it goes to WriteSql in place of a
        // value.
        if (DatabaseFieldValue.Kind(field) is not DatabaseFieldKind.Number and not DatabaseFieldKind.Boolean)
        {
            throw new ArgumentException("InvalidFieldValue");
        }
        return WriteSql(context, sqlText, field, null, expression);
    }
}
