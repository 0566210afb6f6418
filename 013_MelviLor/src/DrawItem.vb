' Pairs an entity key and a draw order with a project, and reads the group's name and flags from
' that project again on every property read. When the project returns no group for the key, the
' name comes back empty and every flag false.
Imports GarmeRen


Public Class DrawItem
    Public Property Key As EntityKey
    Public Property Order As Integer
    Private ReadOnly _proj As ProyectoGeom

    Public Sub New(proj As ProyectoGeom, ByVal key As EntityKey, order As Integer)
        If proj Is Nothing Then Throw New ArgumentNullException(NameOf(proj))
        _proj = proj
        Me.Key = key
        Me.Order = order
    End Sub

    ''' <summary>
    ''' Uses the current Key, which is settable, so a changed key shows on the next read.
    ''' </summary>
    Private Function GetGroup() As GarmeRen.IEntityGroup
        Return _proj.GetGroup(Key.Tipo, Key.GroupIndex)
    End Function

    Public ReadOnly Property Name As String
        Get
            Dim g = GetGroup()
            Return If(g Is Nothing, "", g.Name)
        End Get
    End Property

    Public ReadOnly Property Visible As Boolean
        Get
            Dim g = GetGroup()
            Return If(g Is Nothing, False, g.Visible)
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Dim g = GetGroup()
            Return If(g Is Nothing, False, g.Active)
        End Get
    End Property

    Public ReadOnly Property Deleted As Boolean
        Get
            Dim g = GetGroup()
            Return If(g Is Nothing, False, g.Deleted)
        End Get
    End Property
End Class
