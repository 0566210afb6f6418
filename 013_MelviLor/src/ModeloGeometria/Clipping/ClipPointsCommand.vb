' Swaps the project's points between before and after snapshots for a clipping edit through
' ApplyPoints. ApplyPoints installs a copy of the list, clears every group's range and rebuilds it
' from each point's GroupIndex in one pass. It then refreshes each group's display statistics and,
' last, recalculates the 3D bounds. Statistics run only after every range has been rebuilt and the
' new list is in place.
Imports GarmeRen

Namespace ModeloGeometria.Clipping
Public Class ClipPointsCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _before As List(Of PointEntity)
    Private ReadOnly _after As List(Of PointEntity)

    Private _Description As String
    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(project As ProyectoGeom,
                   beforePoints As IEnumerable(Of PointEntity),
                   afterPoints As IEnumerable(Of PointEntity),
                   description As String)
        _project = project
        _before = beforePoints.ToList()
        _after = afterPoints.ToList()
        _Description = description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        ApplyPoints(_after)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        ApplyPoints(_before)
    End Sub

    Private Sub ApplyPoints(source As List(Of PointEntity))
        Dim mgr = _project.Puntos
        mgr.Points = New List(Of PointEntity)(source)

        ' Clearing first means a group that lost all its points ends at 0/0 instead of keeping its
        ' old range.
        For Each g In mgr.Groups
            g.StartIndex = 0
            g.Count = 0
        Next

        For i As Integer = 0 To mgr.Points.Count - 1
            Dim p = mgr.Points(i)
            ' Points whose GroupIndex lies outside the group list are left out of every range.
            ' With GroupIndex [0, 0, 1], group 0 gets start 0, count 2 and group 1 gets start 2,
            ' count 1.
            If p.GroupIndex >= 0 AndAlso p.GroupIndex < mgr.Groups.Count Then
                Dim g = mgr.Groups(p.GroupIndex)
                If g.Count = 0 Then g.StartIndex = i
                g.Count += 1
            End If
        Next

        For i As Integer = 0 To mgr.Groups.Count - 1
            ' Statistics for group i are computed from mgr.GetPointsOfGroup(i), called only after
            ' all the ranges above are set.
            PointDisplay.Statistics(mgr.Groups(i), mgr.GetPointsOfGroup(i))
        Next

        _project.RecalcularLimites3D()
    End Sub

End Class
End Namespace
