/*
 * Reads and counts rows of a block table on a database server, using an engine the factory picks
 * from the table info. Both ReadBlocks overloads call ReadBlocksInternal. It prepares the optional
 * filter, builds an escaped column list, adds WHERE and LIMIT, and passes each row to the callback
 * while the reader is open. CountBlocks builds the same FROM and WHERE parts around COUNT(*).
 * Subclasses give the database type and may override identifier escaping. The engine is created
 * and disposed on every call.
 */
using System.Data;
using RMFreeCore.Data.Abstractions;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.PostgreSql;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks
{
    public abstract class ServerBlockDataSourceBase : IBlockDataSource
    {
        /// <summary>
        /// Each concrete source states its database type here.
        /// </summary>
        protected abstract BlockDatabaseType DbType { get; }

        /// <summary>
        /// The default asks the engine to escape the name. Table and column names in every query
        /// pass through this method, so an override changes both.
        /// </summary>
        protected virtual string EscapeIdentifier(
            IDatabaseEngine engine,
            string name)
        {
            return engine.EscapeIdentifier(name);
        }

        /// <summary>
        /// Passing no field list selects all columns with "*".
        /// </summary>
        public void ReadBlocks(
            DbBlkInfo tableInfo,
            Action<IDataRecord> onRow,
            string? whereClause = null,
            int? limit = null)
        {
            ReadBlocksInternal(tableInfo, null, onRow, whereClause, limit);
        }

        public void ReadBlocks(
            DbBlkInfo tableInfo,
            IEnumerable<string> fieldNames,
            Action<IDataRecord> onRow,
            string? whereClause = null,
            int? limit = null)
        {
            // Null is rejected here because, inside ReadBlocksInternal, null means all columns.
            ArgumentNullException.ThrowIfNull(fieldNames, nameof(fieldNames));
            ReadBlocksInternal(tableInfo, fieldNames, onRow, whereClause, limit);
        }

        private void ReadBlocksInternal(
            DbBlkInfo tableInfo,
            IEnumerable<string>? fieldNames,
            Action<IDataRecord> onRow,
            string? whereClause,
            int? limit)
        {
            ArgumentNullException.ThrowIfNull(
                tableInfo,
                nameof(tableInfo));

            ArgumentNullException.ThrowIfNull(
                onRow,
                nameof(onRow));

            // A zero or negative limit returns before any engine is created, so onRow is never
            // called. A null limit means no limit.
            if (limit.HasValue && limit.Value <= 0)
                return;

            using IDatabaseEngine engine =
                DatabaseEngineFactory.Create(tableInfo);

            // The caller's where clause is replaced by what PostgreSqlSqlNames.Prepare returns for
            // this engine and table.
            whereClause = PostgreSqlSqlNames.Prepare(
                engine,
                tableInfo.NombreTablaBlks,
                whereClause);

            string selectedFields = BuildSelectedFields(
                engine,
                tableInfo.NombreTablaBlks,
                fieldNames);

            string table = EscapeIdentifier(
                engine,
                tableInfo.NombreTablaBlks);

            string query =
                $"SELECT {selectedFields} " +
                $"FROM {table}";

            if (!string.IsNullOrWhiteSpace(whereClause))
                query += " WHERE " + whereClause;

            // For example, limit 10 with no filter gives "SELECT * FROM <escaped table> LIMIT 10".
            if (limit.HasValue)
                query += $" LIMIT {limit.Value}";

            using IDataReader reader =
                engine.ExecuteReader(query);

            while (reader.Read())
            {
                // onRow receives the live reader, which is only valid during the callback: the
                // next Read moves it on, and it is disposed after the loop.
                onRow(reader);
            }
        }

        private string BuildSelectedFields(
            IDatabaseEngine engine,
            string table,
            IEnumerable<string>? fieldNames)
        {
            if (fieldNames == null)
                return "*";

            // Blank names are dropped and duplicates removed ignoring case, keeping the first
            // spelling: ["Id", "ID", " "] becomes ["Id"]. If nothing remains, an ArgumentException
            // is thrown.
            var names = fieldNames
                .Where(name => !string.IsNullOrWhiteSpace(name))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            if (names.Count == 0)
                throw new ArgumentException(
                    "At least one field must be specified.",
                    nameof(fieldNames));

            // On PostgreSQL each name is changed to the schema's own spelling. An exact match
            // wins, then a single case-insensitive match, and otherwise the name is kept as given.
            // So "cu" becomes "CU" if the schema has only "CU". SingleOrDefault throws if two
            // columns differ only by case and neither matches exactly.
            if (engine is Infrastructure.PostgreSql.PostgreSqlDatabaseEngine)
            {
                var schema = engine.GetTableSchema(table);

                names = names.Select(name =>
                {
                    string? exact = schema.FirstOrDefault(c => c.Name.Equals(
                        name, StringComparison.Ordinal))?.Name;
                    return exact ?? schema.SingleOrDefault(c =>
                        c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))?.Name ?? name;
                }).ToList();
            }

            return string.Join(", ",
                names.Select(name => EscapeIdentifier(
                    engine,
                    name)));
        }

        public int CountBlocks(
            DbBlkInfo tableInfo,
            string? whereClause = null)
        {
            ArgumentNullException.ThrowIfNull(tableInfo, nameof(tableInfo));

            using IDatabaseEngine engine =
                DatabaseEngineFactory.Create(tableInfo);

            whereClause = PostgreSqlSqlNames.Prepare(
                engine,
                tableInfo.NombreTablaBlks,
                whereClause);

            string table = EscapeIdentifier(engine,
                tableInfo.NombreTablaBlks);
            // Uses the same escaping and prepared filter as the read path, so a count covers the
            // rows a read with the same where clause would return.
            string query = "SELECT COUNT(*) FROM " + table;
            if (!string.IsNullOrWhiteSpace(whereClause))
                query += " WHERE " + whereClause;

            object? result = engine.ExecuteScalar(query);
            // A null or DBNull result gives 0. A count outside the Int32 range makes
            // Convert.ToInt32 throw.
            return result != null && result != DBNull.Value
                ? Convert.ToInt32(result) : 0;
        }
    }
}
