' Carries a dragged set of entities along with their source project. EntityDragFormat is the
' format name under which this payload is stored.
Imports GarmeRen
Imports MelviLor

Public NotInheritable Class EntityDragData

    Public Const EntityDragFormat As String = "RMFree.EntityDragData"

    Private _Origen As ProyectoGeom
    Private _Entidades As List(Of EntityKey)

    ReadOnly Property Origen As ProyectoGeom
        Get
            Return Me._Origen
        End Get
    End Property

    ReadOnly Property Entidades As List(Of EntityKey)
        Get
            Return Me._Entidades
        End Get
    End Property

    Public Sub New(origen As ProyectoGeom, entidades As IEnumerable(Of EntityKey))
        _Origen = origen
        ' The keys are deduplicated into a new list, which Entidades hands to callers directly.
        _Entidades = entidades.Distinct().ToList()
    End Sub

End Class
