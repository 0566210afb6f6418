''' <summary>
''' Fill of a closed line group (LineGroup.FillMode, 0 to 8; 1, no fill, is the default), numbered
''' as the fill choices the program offers; Raster fills with the group's bitmap.
''' </summary>
Public Enum LineFillStyle
    Solid = 0
    None = 1
    Horizontal = 2
    Vertical = 3
    BackwardDiagonal = 4
    ForwardDiagonal = 5
    Cross = 6
    DiagonalCross = 7
    Raster = 8
End Enum
