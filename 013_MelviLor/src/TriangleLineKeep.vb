''' <summary>
''' Nos da el tipo de clipping sobre las líneas de triangulación
''' </summary>
Public Enum TriangleLineKeep
    ''' <summary>
    ''' Both keeps lines on either side, a choice ClipKeepMode lacks.
    ''' </summary>
    Inside
    Outside
    Both
End Enum
