''' <summary>
''' Resultado de un ajuste magnético sobre la geometría del proyecto.
''' </summary>
Public NotInheritable Class GeometryInsertionHit

    Public ReadOnly Property Source As Integer
    Public ReadOnly Property Point As GarmeRen.Point3D
    Public ReadOnly Property StartPoint As GarmeRen.Point3D
    Public ReadOnly Property EndPoint As GarmeRen.Point3D

    ''' <summary>
    ''' Friend, so hits are only created inside this assembly; a and b become StartPoint and
    ''' EndPoint.
    ''' </summary>
    Friend Sub New(
        source As Integer,
        point As GarmeRen.Point3D,
        a As GarmeRen.Point3D,
        b As GarmeRen.Point3D
    )

        Me.Source = source
        Me.Point = point
        StartPoint = a
        EndPoint = b

    End Sub

End Class
