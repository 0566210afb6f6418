namespace RMFreeCore.Data.Infrastructure;

/// <summary>What kind of values a column holds (DatabaseFieldValue.Kind).</summary>
public enum DatabaseFieldKind { Unsupported, Integer, Number, Text, Boolean, DateTime, Unique, Duration }
