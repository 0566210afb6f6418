/*
 * Wraps an OLE DB connection in DatabaseEngineBase and supplies the Access specifics: bracket
 * quoting of names, positional "?" placeholders, OleDbParameter values with null turned into
 * DBNull, and table and column discovery. The connection is either the one passed in or a new one
 * built for the ACE provider from the file path. TableExists reads the whole table list on every
 * call. GetTableSchema reads only column metadata, through a query that returns no rows.
 */
using System.Data;
using System.Data.OleDb;

namespace RMFreeCore.Data.Infrastructure.Access;

/// <summary>
/// Access (.mdb/.accdb) engine through the ACE OLE DB provider; it runs on Windows only.
/// </summary>
public sealed class AccessDatabaseEngine : DatabaseEngineBase
{
    public AccessDatabaseEngine(string mdbPath) : this(mdbPath, null) { }

    /// <summary>
    /// When a connection is passed, mdbPath is not used.
    /// </summary>
    public AccessDatabaseEngine(string mdbPath, IDbConnection? connection)
        : base(connection ?? new OleDbConnection(
            "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + mdbPath + ";Persist Security Info=False;"))
    {
    }

    /// <summary>Access allows some 2,000 parameters in one statement.</summary>
    public override int KeyBatchSize => 200;

    /// <summary>OLE DB parameters are positional.</summary>
    public override string ParameterPlaceholder(string name) => "?";

    protected override IsolationLevel WriteIsolation => IsolationLevel.ReadCommitted;

    /// <summary>
    /// A closing bracket is doubled, so "a]b" becomes "[a]]b]".
    /// </summary>
    public override string EscapeIdentifier(string name) => "[" + name.Replace("]", "]]") + "]";

    /// <summary>
    /// ADO.NET marks SQL NULL with DBNull.Value, so a null value becomes that. The name is kept,
    /// but values bind in the order the "?" marks appear.
    /// </summary>
    public override IDataParameter CreateParameter(string name, object? value) =>
        new OleDbParameter(name, value ?? DBNull.Value);

    public override List<string> ListTableNames()
    {
        // The restriction array is catalog, schema, table name and table type, so only rows of
        // type "TABLE" come back; views and system tables are left out.
        DataTable tables = ((OleDbConnection)Connection).GetOleDbSchemaTable(OleDbSchemaGuid.Tables, [null, null, null, "TABLE"])!;
        return tables.Rows.Cast<DataRow>().Select(r => Convert.ToString(r["TABLE_NAME"]) ?? "")
            .Where(n => n.Length > 0).ToList();
    }

    /// <summary>
    /// The match ignores case, so "Blocks" finds a table named "BLOCKS".
    /// </summary>
    public override bool TableExists(string tableName) =>
        ListTableNames().Contains(tableName, StringComparer.OrdinalIgnoreCase);

    public override List<DbColumnInfo> GetTableSchema(string tableName)
    {
        using IDbCommand command = Connection.CreateCommand();
        // WHERE 1=0 returns no rows. SchemaOnly with KeyInfo still fills the schema table,
        // including the key flags.
        command.CommandText = "SELECT * FROM " + EscapeIdentifier(tableName) + " WHERE 1=0";
        using IDataReader reader = command.ExecuteReader(CommandBehavior.SchemaOnly | CommandBehavior.KeyInfo);
        DataTable schema = reader.GetSchemaTable()!;
        static int? Number(object value) => value is DBNull or null ? null : Convert.ToInt32(value);
        static bool Flag(DataRow row, string name) => row.Table.Columns.Contains(name) && row[name] is bool b && b;
        // A column counts as nullable unless AllowDBNull is present and false. A missing DataType
        // becomes object, and a missing flag reads as false.
        return schema.Rows.Cast<DataRow>().Select(row => new DbColumnInfo
        {
            Name = Convert.ToString(row["ColumnName"]) ?? "",
            DataType = row["DataType"] as Type ?? typeof(object),
            IsNullable = !row.Table.Columns.Contains("AllowDBNull") || row["AllowDBNull"] is not false,
            MaxLength = Number(row["ColumnSize"]),
            IsKey = Flag(row, "IsKey"),
            IsReadOnly = Flag(row, "IsReadOnly"),
            IsAutoIncrement = Flag(row, "IsAutoIncrement"),
            NumericPrecision = Number(row["NumericPrecision"]),
            NumericScale = Number(row["NumericScale"])
        }).ToList();
    }
}
