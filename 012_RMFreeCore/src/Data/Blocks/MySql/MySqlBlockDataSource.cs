/*
 * Supplies only the MySQL database type. Reading and counting come from ServerBlockDataSourceBase.
 */
using MySqlConnector;
using RMFreeCore.Models;
using System.Data;

namespace RMFreeCore.Data.Blocks.MySql
{
    public sealed class MySqlBlockDataSource
: ServerBlockDataSourceBase
    {
        protected override BlockDatabaseType DbType => BlockDatabaseType.MySql;

    }
}
