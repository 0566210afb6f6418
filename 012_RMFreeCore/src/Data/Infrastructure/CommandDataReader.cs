/*
 * Wraps a provider data reader as a DbDataReader that, when closed or disposed, releases both the
 * reader and the command that produced it. Most members forward straight to the wrapped reader;
 * disposal, IsClosed, column schema, HasRows and enumeration add their own handling.
 */
using System.Collections.ObjectModel;
using System.Data;
using System.Data.Common;

namespace RMFreeCore.Data.Infrastructure;

/// Reader wrapper that owns and disposes the command that produced it.
internal sealed class CommandDataReader(IDataReader reader, IDbCommand command)
    : DbDataReader, IDbColumnSchemaGenerator
{
    private IDataReader reader = reader;
    private IDbCommand command = command;
    private bool _disposed;

    /// <summary>
    /// Close routes into the overridden Dispose(bool), which never calls back into Close, so the
    /// two do not recurse.
    /// </summary>
    public override void Close() => Dispose();

    protected override void Dispose(bool disposing)
    {
        // Finalizer-path calls with disposing false do nothing, and the flag turns repeat calls
        // into no-ops, so the reader and command are released at most once.
        if (!disposing || _disposed)
        {
            return;
        }

        _disposed = true;
        // The finally block disposes the command even when disposing the reader throws.
        try
        {
            reader.Dispose();
        }
        finally
        {
            command.Dispose();
        }
    }

    public ReadOnlyCollection<DbColumn> GetColumnSchema()
    {
        // Column schema and HasRows are available only when the wrapped reader is itself a
        // DbDataReader; otherwise both throw NotSupportedException.
        if (reader is not DbDataReader dbReader)
        {
            throw new NotSupportedException("Reader does not support column schema retrieval.");
        }

        return dbReader.GetColumnSchema();
    }

    public override DataTable? GetSchemaTable() => reader.GetSchemaTable();
    public override bool Read() => reader.Read();
    public override bool NextResult() => reader.NextResult();
    public override int Depth => reader.Depth;
    public override int FieldCount => reader.FieldCount;
    public override bool HasRows => reader is DbDataReader dbReader ? dbReader.HasRows : throw new NotSupportedException();
    /// <summary>
    /// Reports closed after disposal whatever the wrapped reader says.
    /// </summary>
    public override bool IsClosed => _disposed || reader.IsClosed;
    public override int RecordsAffected => reader.RecordsAffected;
    public override object this[int ordinal] => reader[ordinal];
    public override object this[string name] => reader[name];
    public override bool GetBoolean(int ordinal) => reader.GetBoolean(ordinal);
    public override byte GetByte(int ordinal) => reader.GetByte(ordinal);
    public override long GetBytes(int ordinal, long offset, byte[]? buffer, int bufferOffset, int length) => reader.GetBytes(ordinal, offset, buffer, bufferOffset, length);
    public override char GetChar(int ordinal) => reader.GetChar(ordinal);
    public override long GetChars(int ordinal, long offset, char[]? buffer, int bufferOffset, int length) => reader.GetChars(ordinal, offset, buffer, bufferOffset, length);
    public override string GetDataTypeName(int ordinal) => reader.GetDataTypeName(ordinal);
    public override DateTime GetDateTime(int ordinal) => reader.GetDateTime(ordinal);
    public override decimal GetDecimal(int ordinal) => reader.GetDecimal(ordinal);
    public override double GetDouble(int ordinal) => reader.GetDouble(ordinal);
    public override Type GetFieldType(int ordinal) => reader.GetFieldType(ordinal);
    public override float GetFloat(int ordinal) => reader.GetFloat(ordinal);
    public override Guid GetGuid(int ordinal) => reader.GetGuid(ordinal);
    public override short GetInt16(int ordinal) => reader.GetInt16(ordinal);
    public override int GetInt32(int ordinal) => reader.GetInt32(ordinal);
    public override long GetInt64(int ordinal) => reader.GetInt64(ordinal);
    public override string GetName(int ordinal) => reader.GetName(ordinal);
    public override int GetOrdinal(string name) => reader.GetOrdinal(name);
    public override string GetString(int ordinal) => reader.GetString(ordinal);
    public override object GetValue(int ordinal) => reader.GetValue(ordinal);
    public override int GetValues(object[] values) => reader.GetValues(values);
    public override bool IsDBNull(int ordinal) => reader.IsDBNull(ordinal);
    /// <summary>
    /// With closeReader false, finishing an enumeration neither closes this wrapper nor disposes
    /// its command.
    /// </summary>
    public override System.Collections.IEnumerator GetEnumerator() => new DbEnumerator(this, closeReader: false);
}
