/*
 * PostgreSQL version of the server schema helpers. It checks for a database and for a table, and
 * reads block table names from _blks_index. Each method opens its own Npgsql connection. Any
 * exception becomes false, or the list gathered so far.
 */
using Npgsql;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks.PostgreSql
{
    public static class PostgreSqlBlocksData
    {
        public static bool DatabaseExistsPostgres(
    ConnectionInfo connInfo,
    string database)
        {
            try
            {
                // Connects to the postgres maintenance database so pg_database can be queried
                // whether or not the target exists.
                string connectionString =
        $"Host={connInfo.Host};" +
        $"Port={connInfo.Port};" +
        $"Username={connInfo.User};" +
        $"Password={connInfo.Password};" +
        $"Database=postgres;";

                using NpgsqlConnection connection =
                    new NpgsqlConnection(connectionString);

                connection.Open();

                string query =
        @"SELECT 1 FROM pg_database WHERE datname = @db";

                using NpgsqlCommand command =
                    new NpgsqlCommand(query, connection);

                command.Parameters.AddWithValue("db", database);

                // SELECT 1 returns a value only when a row matches, so a non-null result means the
                // database exists.
                return command.ExecuteScalar() != null;
            }
            catch
            {
                return false;
            }
        }

        public static bool TableExistsPostgres(
            ConnectionInfo connInfo,
            string database,
            string table)
        {
            try
            {
                // Connecting to the target database means a missing database fails at Open and
                // returns false.
                string connectionString =

                  $"Host={connInfo.Host};" +
                  $"Port={connInfo.Port};" +
                  $"Username={connInfo.User};" +
                  $"Password={connInfo.Password};" +
                  $"Database={database};";

                using var connection =
                    new NpgsqlConnection(connectionString);

                connection.Open();

                // Only table_name is filtered, so a table of that name in any schema of the
                // connected database that information_schema shows counts as found.
                string query = @"SELECT 1 
              FROM information_schema.tables 
              WHERE table_name = @table";

                using var command =
                    new NpgsqlCommand(query, connection);

                command.Parameters.AddWithValue(
                    "table",
                    table);

                return command.ExecuteScalar() != null;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Names are returned in reader order.
        /// </summary>
        public static List<string> ReadBlksIndexPostgres(
            ConnectionInfo connInfo,
            string database)
        {
            List<string> tables = new List<string>();

            try
            {
                string connectionString =

                    $"Host={connInfo.Host};" +
                    $"Port={connInfo.Port};" +
                    $"Username={connInfo.User};" +
                    $"Password={connInfo.Password};" +
                    $"Database={database};";

                using NpgsqlConnection connection =
                    new NpgsqlConnection(connectionString);

                connection.Open();

                string query = "SELECT name_table FROM _blks_index;";

                using NpgsqlCommand command
                    = new NpgsqlCommand(query, connection);

                using NpgsqlDataReader reader
                    = command.ExecuteReader();

                while (reader.Read())
                {
                    // A NULL name_table is added as an empty string, because DBNull's ToString is
                    // empty.
                    tables.Add(
                        reader["name_table"].ToString()!);
                }
            }
            catch
            {
            }

            // After an error the list keeps whatever was read before it, which may be nothing.
            return tables;
        }
    }

}
