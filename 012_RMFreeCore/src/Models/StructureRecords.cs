/*
 * Plain rows pairing an integer id with a Nombre; every Nombre defaults to an empty string, not
 * null.
 */
using System;

namespace RMFreeCore.Models;

/// <summary>Spatial structure row.</summary>
public sealed class SectorInfo
{
    public int IdSector { get; set; }
    public string Nombre { get; set; } = "";
}

/// <summary>Project group row.</summary>
public sealed class GrupoInfo
{
    public int IdGrupo { get; set; }
    public string Nombre { get; set; } = "";
}

/// <summary>Attribute zone row.</summary>
public sealed class ZonaInfo
{
    public int IdZona { get; set; }
    public string Nombre { get; set; } = "";
}
