/*
 * Answers schema questions on a MySQL server from a host, port, user and password. It checks
 * whether a database exists, whether a table exists in it, and which block table names its
 * _blks_index table lists. Each call builds its own connection string and connection. Every
 * exception is swallowed, so a connection failure looks the same as "not found" or an empty list.
 */
using MySqlConnector;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks.MySql
{
    public static class MySqlBlocksData
    {
        public static bool DatabaseExists(
            ConnectionInfo connInfo,
            string database)
        {
            try
            {
                // Connects to information_schema instead of the target database, so the check
                // still works when the target does not exist.
                string connectionString =

                   $"Server={connInfo.Host};" +
                   $"Port={connInfo.Port};" +
                   $"User ID={connInfo.User};" +
                   $"Password={connInfo.Password};" +
                   $"Database=information_schema;";

                using var connection =
                    new MySqlConnection(connectionString);

                connection.Open();

                string query =
                    "SELECT SCHEMA_NAME FROM SCHEMATA WHERE SCHEMA_NAME = @db";

                using var command =
                    new MySqlCommand(query, connection);

                command.Parameters.AddWithValue("@db", database);

                // ExecuteScalar returns null when no row matches, so any returned schema name
                // means the database exists.
                return command.ExecuteScalar() != null;
            }
            catch
            {
                return false;
            }
        }

        public static bool TableExists(
            ConnectionInfo connInfo,
            string database,
            string table)
        {
            try
            {
                // This connects to the target database itself, so a missing database makes Open
                // throw, and the catch turns that into false.
                string connectionString =

                   $"Server={connInfo.Host};" +
                   $"Port={connInfo.Port};" +
                   $"User ID={connInfo.User};" +
                   $"Password={connInfo.Password};" +
                   $"Database={database};";

                using var connection =
                    new MySqlConnection(connectionString);

                connection.Open();

                string query = @"SELECT TABLE_NAME 
                  FROM information_schema.tables
                  WHERE table_schema = @db
                  AND table_name = @table";

                using var command =
                    new MySqlCommand(query, connection);

                // Schema and table name are both bound as parameters, and table_schema limits the
                // match to this database.
                command.Parameters.AddWithValue("@db", database);
                command.Parameters.AddWithValue("@table", table);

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
        public static List<string> ReadBlksIndex(
            ConnectionInfo connInfo,
            string database)
        {
            List<string> tables = new List<string>();

            try
            {
                string connectionString =

                   $"Server={connInfo.Host};" +
                   $"Port={connInfo.Port};" +
                   $"User ID={connInfo.User};" +
                   $"Password={connInfo.Password};" +
                   $"Database={database};";

                using MySqlConnection connection =
                    new MySqlConnection(connectionString);

                connection.Open();

                string query =
                    "SELECT name_table FROM `_blks_index`;";

                using MySqlCommand command =
                    new MySqlCommand(query, connection);

                using MySqlDataReader reader =
                    command.ExecuteReader();

                while (reader.Read())
                {
                    // A NULL name_table comes back as DBNull, whose ToString is an empty string,
                    // so it is added as "".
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
