/*
 * Planning records: a sector id and name, a planned sondeo's placement and geometry, and a
 * duplicate-name exception carrying the clashing id.
 */
namespace RMFreeCore.Data.Factory;

public sealed record SondeoPlanningSector(int Id, string Name);
public sealed record PlannedSondeo(string Name, int Sector, double East, double North, double Elevation, double Azimuth, double Inclination, double Length, int Priority);
public sealed class SondeoNameExistsException(int id) : InvalidOperationException("Ya existe un sondeo con ese nombre.") { public int Id { get; } = id; }
