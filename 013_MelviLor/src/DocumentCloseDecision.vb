''' <summary>
''' Representa la decisión al cerrar un documento con cambios pendientes.
''' </summary>
Public Enum DocumentCloseDecision
    ''' <summary>
    ''' Save is 0, so an uninitialised decision means save, not cancel.
    ''' </summary>
    Save
    Discard
    Cancel
End Enum
