''' <summary>
''' Stroke of a line group (LineGroup.LineType, 0 to 6), numbered as the stored pen styles.
''' </summary>
Public Enum LineStrokeStyle
    Solid = 0
    DashLine = 1
    DotLine = 2
    DashDotLine = 3
    DashDotDotLine = 4
    None = 5
    InsideFrame = 6
End Enum
