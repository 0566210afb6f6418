' Holds a clipping region as its own list of at least three contour points and a direction vector
' scaled to unit length.
Imports System.Windows.Media.Media3D
Imports GarmeRen

Namespace ModeloGeometria.Clipping
Public Class ClipDefinition
    Public ReadOnly Property Contour As List(Of GarmeRen.Point3D)
    Public ReadOnly Property Direction As Vector3D

    Public Sub New(contour As IEnumerable(Of GarmeRen.Point3D), direction As Vector3D)
        If contour Is Nothing Then Throw New ArgumentNullException(NameOf(contour))

        Dim copy = contour.ToList()
        If copy.Count < 3 Then Throw New ArgumentException("El contorno debe contener al menos tres puntos.", NameOf(contour))
        ' A squared length under 1e-12 means a length under 1e-6, which is treated as zero.
        If direction.LengthSquared < 0.000000000001 Then Throw New ArgumentException("La dirección de recorte no puede ser nula.", NameOf(direction))

        direction.Normalize()
        _Contour = copy
        _Direction = direction
    End Sub
End Class
End Namespace
