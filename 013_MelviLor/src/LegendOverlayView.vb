''' <summary>Elección del overlay de leyenda según la vista activa.</summary>
Public Enum LegendOverlayView
    ''' <summary>
    ''' Exactly two choices, one for each kind of view.
    ''' </summary>
    View2D
    View3D
End Enum
