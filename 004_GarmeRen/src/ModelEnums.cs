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

/// <summary>Which result of a CAPA calculation a group holds; the values come from the calculation.</summary>
public enum CapaVariant
{
    Default = 0,
}

// Which side of a polyline benched surfaces and roads are generated on; BenchedSurfaceContinuationState stores
// it as an int (-1 for none). Callers that use other spellings are pointed at these members:
// External/Outside/Exterior -> Left (the side most engines give the sign +1), Internal -> Right.
public enum GenerationSide
{
    Left = 0,
    Right = 1,
}

// LineGroup.FillMode: the VB6 fill styles (default 1, transparent) plus 8 for the group's bitmap.
// Callers that use other spellings are pointed at these members: AllBlack -> Solid; BackwardDiagonal -> DiagonalUp;
// ForwardDiagonal -> DiagonalDown; HorizontalVertical -> Cross.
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
