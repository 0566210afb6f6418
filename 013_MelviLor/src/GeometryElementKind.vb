''' <summary>
''' Tipo de elemento geométrico influido por selección.
''' Definitiva.
''' </summary>
Public Enum GeometryElementKind
    ''' <summary>
    ''' None is 0, the default when no element is affected.
    ''' </summary>
    None
    Vertex
    Edge
    ContinuousLine
    Face
End Enum
