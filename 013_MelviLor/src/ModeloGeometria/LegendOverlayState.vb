Namespace ModeloGeometria

    ''' <summary>
    ''' Estado persistido del overlay de leyenda: visibilidad 2D/3D por separado,
    ''' posición y dimensiones en cada vista.
    ''' </summary>
    Public Class LegendOverlayState
        ''' <summary>Nombre de la leyenda visible. Se almacena por nombre (no por índice).
        ''' Vacío = sin leyenda mostrándose.</summary>
        Public Property LegendName As String = ""

        ''' <summary>
        ''' Visibility is stored per view, so hiding the legend in one view leaves the other view
        ''' unchanged.
        ''' </summary>
        Public Property Visible2D As Boolean = False
        Public Property Visible3D As Boolean = False

        ''' <summary>Última posición conocida del overlay en la vista 2D.</summary>
        Public Property Position2DX As Double = 0.02
        Public Property Position2DY As Double = 0.02

        ''' <summary>Última posición conocida del overlay en la vista 3D.</summary>
        Public Property Position3DX As Double = 0.02
        Public Property Position3DY As Double = 0.02

        ''' <summary>Dimensiones persistidas del overlay.</summary>
        Public Property Width2D As Double = 0
        Public Property Height2D As Double = 0
        Public Property Width3D As Double = 0
        Public Property Height3D As Double = 0

        ''' <summary>Indica si la leyenda está contraída.</summary>
        Public Property IsCollapsed As Boolean = False

        ''' <summary>Indica si la leyenda está bloqueada.</summary>
        Public Property IsLocked As Boolean = False
    End Class
End Namespace
