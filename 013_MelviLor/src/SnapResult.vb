Imports GarmeRen

''' <summary>
''' Resultado de un intento de snap al dibujar una línea 3D.
''' </summary>
Public Class SnapResult
    Public Property IsValid As Boolean
    Public Property WorldPoint As Point3D
    Public Property DistancePx As Double
End Class
