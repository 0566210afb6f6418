namespace GalvaRo.Lines;

/// <summary>Where a point lies relative to a closed mesh.</summary>
public enum VolumeLocation { Inside, Outside, Boundary, Uncertain }

/// <summary>Slope rule of a linear work (the dialog lists them in this order).</summary>
public enum LinearSlopeMode { Maximum, Minimum, Uniform }

/// <summary>Cross-section of a linear work (the dialog lists the first five in this order).</summary>
public enum LinearSectionKind { Line, Circular, Square, Gallery, Custom, Planned }

/// <summary>Side of a line offset: left/right for open lines, interior/exterior for closed ones.</summary>
public enum LineOffsetSide { Left, Right, Interior, Exterior }
