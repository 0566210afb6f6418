''' <summary>
''' Esta es la acción de editado
''' </summary>
Public Enum GeometryEditAction
    ''' <summary>
    ''' None is the first value, so it is the default (0).
    ''' </summary>
    None
    Move
    Delete
End Enum
