namespace GarmeRen;

// Small enums of the project model. Where callers use other spellings, the comment above the enum says
// which member they are pointed at.

// Why a line group cannot be turned into an open or closed polyline. Callers that use other spellings are pointed
// at these members: InconsistentTopology (a missing group) -> InvalidGroup; NotEnoughSegments -> NoSegments;
// DiscontinuousSegment -> Discontinuous.
public enum LineGeometryValidationError
{
    None = 0,
    InvalidGroup,
    NoSegments,
    NotEnoughVertices,
    ZeroLengthSegment,
    Discontinuous,
}

// Faces of a block, one bit each (stored as bytes). MinX..MaxZ -> NegativeX..PositiveZ.
[Flags]
public enum BlockFaces : byte
{
    None = 0,
    NegativeX = 1,
    PositiveX = 2,
    NegativeY = 4,
    PositiveY = 8,
    NegativeZ = 16,
    PositiveZ = 32,
    All = 63,
}

// Which zones a drillhole group shows; 015's choice list maps 0 and 1 straight to None and All, any other
// choice to one zone. Specific, Single -> Selected.
public enum SondeoZoneSelection
{
    None = 0,
    All = 1,
    Selected = 2,
}

/// <summary>What the label of a point shows; other values give "number: value".</summary>
public enum PointLabelMode
{
    None = 0,
    Number,
    Value,
}

// The frame drawn around a note (013 NoteDrawing draws a rectangle for any other value). No -> None.
public enum NoteOutline
{
    None = 0,
    Rectangle,
    Circle,
    Rounded,
}

// Which result of a CAPA calculation a group holds: the "RR{n}-{name}" result tables that 012 CapaDataReader lists
// (n = 1 to 3), the interval categories of 007 PentahedralCalculation (1 geological, 2 minimum-mining, 3 diluted).
public enum CapaVariant
{
    Geological = 1,
    MinimumMining = 2,
    Diluted = 3,
}

// Which side of a polyline benched surfaces and roads are generated on; BenchedSurfaceContinuationState stores
// it as an int (-1 for none). Callers that use other spellings are pointed at these members:
// External/Outside/Exterior -> Left (the side most engines give the sign +1), Internal -> Right.
public enum GenerationSide
{
    Left = 0,
    Right = 1,
}

// LineGroup.FillMode codes, as 015's fill-style choices number them (0 Solid, 1 Transparent, 2 Horizontal,
// 3 Vertical, 4 Upward diagonal, 5 Downward diagonal, 6 Cross, 7 Diagonal cross), plus 8 for the group's bitmap.
// Callers that use other spellings are pointed at these members: LineFillMode -> LineFillStyle; AllBlack -> Solid;
// BackwardDiagonal -> DiagonalUp; ForwardDiagonal -> DiagonalDown; HorizontalVertical -> Cross.
public enum LineFillStyle
{
    Solid = 0,
    None = 1,
    Horizontal = 2,
    Vertical = 3,
    DiagonalUp = 4,
    DiagonalDown = 5,
    Cross = 6,
    DiagonalCross = 7,
    Raster = 8,
}

/// <summary>How black pixels of a draped raster are made transparent (015's choices Preserve, Border, All).</summary>
public enum TextureBlackTransparency
{
    Off = 0,
    BorderConnectedOnly = 1,
    All = 2,
}
