namespace GalvaRo.Boreholes;

/// <summary>Kind of a borehole import table.</summary>
public enum SondeoImportKind { Collar, Survey, Assays, Lithology, Zones }

/// <summary>Role of a borehole import column.</summary>
public enum SondeoImportRole { Ignore, Hole, X, Y, Z, Length, Depth, Azimuth, Dip, From, To, Name, Category, Element }

/// <summary>How a special assay value (below detection and the like) is read.</summary>
public enum SondeoAssayConversion { Null, Zero, HalfLimit, DetectionLimit, Exclude, Text }

/// <summary>Sign and origin of the dip column.</summary>
public enum SondeoDipConvention { Downward, Upward, PositiveDown, FromDownwardVertical, FromUpwardVertical }

/// <summary>Unit of the azimuth and dip columns.</summary>
public enum SondeoAngleUnit { Degrees, Grads, Radians }

/// <summary>Layout of a planned drill grid (the window lists them in this order).</summary>
public enum DrillGridMode { Rectangular, Sections }

/// <summary>Angle that varies along a planned section (the window lists them in this order).</summary>
public enum DrillGridAngle { Inclination, Azimuth }

/// <summary>Half-step shift of every other grid row (the window lists them in this order).</summary>
public enum DrillGridStagger { None, East, North }

/// <summary>Naming of planned holes (the window lists them in this order).</summary>
public enum DrillGridNaming { Sequence, Coordinates, Combined }
