using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

/// <summary>
/// Describe la actualización de un campo en BlockDatabase.
/// </summary>
/// <param name="Column">
/// Objeto que hace referencia a la descripción de los campos de la tabla en la BD.
/// </param>
/// <param name="Value">
/// El valor a asignar al campo.
/// </param>
/// <param name="Expression">
/// Expresión opcional a asignar al campo.
/// </param>
public sealed record BlockDatabaseFieldUpdate(DbColumnInfo Column, object? Value, string? Expression = null) { public object? OldValue { get; init; } } // BlockDatabaseFieldUpdate

/// <summary>
/// Proporciona las claves (idx, idy, idz) de un bloque de BlockDatabase.
/// </summary>
/// <param name="X">Número de bloque en X.</param>
/// <param name="Y">Número de bloque en Y.</param>
/// <param name="Z">Número de bloque en Z.</param>
public readonly record struct BlockDatabaseKey(int X, int Y, int Z)
{
}

/// <summary>
/// Resultado estadístico de un borrado en BlockDatabase.
/// </summary>
/// <param name="Requested">
/// El número de bloques a borrar.
/// </param>
/// <param name="Deleted">
/// El número de bloques borrados.
/// </param>
/// <param name="NotFound">
/// El número de bloques no encontrados.
/// </param>
/// <param name="Repeated">
/// El número de bloques repetidos.
/// </param>
public sealed record BlockDatabaseDeleteResult(int Requested, int Deleted, int NotFound, int Repeated)
{
}

/// <summary>
/// Comunica el progreso en un borrado de BlockDatabase.
/// </summary>
/// <param name="Stage">
/// Fase de borrado.
/// </param>
/// <param name="Processed">
/// El número de bloques procesados.
/// </param>
/// <param name="Total">
/// El número de bloques.
/// </param>
/// <param name="Deleted">
/// El número de bloques borrados.
/// </param>
public readonly record struct BlockDatabaseDeleteProgress(string Stage, int Processed, int Total, int Deleted = 0)
{
}

/// <summary>
/// Resultado estadístico de una actualización en BlockDatabase.
/// </summary>
/// <param name="Requested">
/// El número de bloques a actualizar.
/// </param>
/// <param name="Updated">
/// El número de bloques actualizados.
/// </param>
/// <param name="AlreadyEqual">
/// El número de bloques que ya tenían el valor.
/// </param>
/// <param name="NotFound">
/// El número de bloques no encontrados.
/// </param>
/// <param name="Repeated">
/// El número de bloques repetidos.
/// </param>
public sealed record BlockDatabaseUpdateResult(
    int Requested,
    int Updated,
    int AlreadyEqual,
    int NotFound,
    int Repeated)
{
}

/// <summary>
/// Se produce cuando el resultado del borrado es desconocido.
/// </summary>
/// <param name="inner">
/// Excepción.
/// </param>
public sealed class BlockDatabaseDeleteException(Exception? inner) : Exception("UnknownOutcome", inner)
{
}
