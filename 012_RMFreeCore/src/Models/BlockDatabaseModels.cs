namespace RMFreeCore.Models;

/// <summary>
/// Kind of database that holds a deposit or a block model. The names of the first five are the
/// ones PROJECTS_data.xml stores in TIPO_DB (read by DepositsXmlReader.ReadDatabaseType).
/// MDB is the deposit's own Access file; MDBFREE a free-standing Access blocks file.
/// </summary>
public enum BlockDatabaseType
{
    MDB,
    MDBFREE,
    PostgreSql,
    MySql,
    MariaDb,
    Firebird,
    SQLite,
    Esri,
    DBase,
    None
}

/// <summary>Server connection stored in CONNECTIONS_SERVER_data.xml.</summary>
public sealed class ConnectionInfo
{
    public string Nombre { get; set; } = "";
    public string Host { get; set; } = "";
    public string Port { get; set; } = "";
    public string User { get; set; } = "";
    public string Password { get; set; } = "";
    /// <summary>"PostgreSQL", "MySQL", "MariaDb" or "MySQL (MariaDB)".</summary>
    public string Tipo { get; set; } = "";
    public string Database { get; set; } = "";
}

/// <summary>Deposit (project) read from PROJECTS_data.xml.</summary>
public sealed class DepositInfo
{
    public string Nombre { get; set; } = "";
    public int ZonaUtm { get; set; }
    public string Hemi { get; set; } = "";
    public int Codigo { get; set; }
    public int IdConnection { get; set; }
    public BlockDatabaseType TipoBd { get; set; }
    public string Directorio { get; set; } = "";
    /// <summary>Database name on the server, or the Access file's base name.</summary>
    public string BdGeodata { get; set; } = "";
    public double OrigenX { get; set; }
    public double OrigenY { get; set; }
    public string Descripcion { get; set; } = "";
    /// <summary>Full path of the deposit's Access file (Access deposits only).</summary>
    public string FileAccess { get; set; } = "";

    public bool IsAccess => TipoBd is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;

    public bool IsServer => TipoBd is BlockDatabaseType.PostgreSql or BlockDatabaseType.MySql or BlockDatabaseType.MariaDb;

    public override string ToString() => Nombre;
}

/// <summary>Where a block model table lives.</summary>
public sealed class DbBlkInfo
{
    public BlockDatabaseType TipoDb { get; set; }
    public ConnectionInfo? Conexion { get; set; }
    /// <summary>Server database name.</summary>
    public string GeodataDb { get; set; } = "";
    /// <summary>Folder of an Access blocks file.</summary>
    public string Directorio { get; set; } = "";
    /// <summary>Access blocks file name.</summary>
    public string NombreDbBlks { get; set; } = "";
    public string NombreTablaBlks { get; set; } = "";
    public string NombreProject { get; set; } = "";
    public bool Editable { get; set; }
    public bool Borrada { get; set; }

    public override string ToString() => NombreTablaBlks;
}

/// <summary>Geometry and field roles of a block model (its row of the _blks_index / indice table).</summary>
public sealed class BlockInfo
{
    public short Type { get; set; }
    public float OrigenX { get; set; }
    public float OrigenY { get; set; }
    public float OrigenZ { get; set; }
    public float SizeX { get; set; }
    public float SizeY { get; set; }
    public float SizeZ { get; set; }
    public float RotationX { get; set; }
    public float RotationY { get; set; }
    public float RotationZ { get; set; }
    public float GiroZ { get; set; }
    public double IniX { get; set; }
    public double IniY { get; set; }
    public double IniZ { get; set; }
    public double FinX { get; set; }
    public double FinY { get; set; }
    public double FinZ { get; set; }
    public int ZonaUtm { get; set; }
    public string Hemi { get; set; } = "";
    public string FieldWeight { get; set; } = "";
    public string FieldFactorVolume { get; set; } = "";
    public string FieldLithology { get; set; } = "";
}

/// <summary>The source of a loaded block group (stored as JSON in BlockGroup.DataSourceContext).</summary>
public sealed class BlockDataSourceContext
{
    public DbBlkInfo DatabaseInfo { get; set; } = new();
    public string WhereClause { get; set; } = "";
    public BlockInfo BlockInformation { get; set; } = new();
}
