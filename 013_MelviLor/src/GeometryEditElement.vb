Imports GarmeRen

''' <summary>
''' Elemento geométrico expuesto por el motor 3D para selección y arrastre en UI.
''' </summary>
Public Class GeometryEditElement

    ''' <summary>
    ''' Indica si el elemento representa bounds de una selección de grupos.
    ''' </summary>
    Public Property IsGroupBounds As Boolean

    ''' <summary>
    ''' Puntos geométricos asociados al elemento.
    ''' </summary>
    Public Property Points As Point3D()

    ''' <summary>
    ''' Fuentes geométricas asociadas a cada punto.
    ''' </summary>
    Public Property Sources As Integer()

End Class
