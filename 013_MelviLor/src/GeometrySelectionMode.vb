''' <summary>
''' Modo de selección usado en schematic.
''' Esto es de RMdraw no de la geometría/datos puro
''' </summary>
Public Enum GeometrySelectionMode
    ''' <summary>
    ''' An editor interaction choice, kept apart from the geometry data.
    ''' </summary>
    Pointer
    Rectangle
    Polygon
End Enum
