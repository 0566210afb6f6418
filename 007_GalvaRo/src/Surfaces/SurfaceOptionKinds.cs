namespace GalvaRo.Surfaces;

/// <summary>Plane a contour set is cut parallel to.</summary>
public enum ContourPlane { XY, XZ, YZ }

/// <summary>Stage reported by the implicit model progress.</summary>
public enum ImplicitModelStage { PreparingField, FittingField, CheckingField, Triangulating, CheckingMesh }

/// <summary>Surface whose faces the volume result keeps (the dialog lists them in this order).</summary>
public enum SurfaceVolumeMeshSide { None, Lower, Upper }

/// <summary>Side of the lithology boundary a control lies on; the value is the sign of the field there.</summary>
public enum ImplicitControlKind { Exterior = -1, Contact = 0, Interior = 1 }
