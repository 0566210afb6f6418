' Swaps the project's sondeos between before and after snapshots for a clipping edit. Execute
' applies the after list and Undo the before list through ApplySondeos. ApplySondeos installs a
' copy, derives each group's start and count from the sondeos' GroupIndex, then recalculates the
' 3D bounds.
Imports GarmeRen

Namespace ModeloGeometria.Clipping
Public Class ClipSondeosCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _before As List(Of Sondeo)
    Private ReadOnly _after As List(Of Sondeo)

    Private _Description As String
    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(project As ProyectoGeom,
                   beforeSondeos As IEnumerable(Of Sondeo),
                   afterSondeos As IEnumerable(Of Sondeo),
                   description As String)
        _project = project
        _before = beforeSondeos.ToList()
        _after = afterSondeos.ToList()
        _Description = description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        ApplySondeos(_after)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        ApplySondeos(_before)
    End Sub

    Private Sub ApplySondeos(source As List(Of Sondeo))
        Dim mgr = _project.Sondeos
        ' Copying keeps the stored snapshot apart from the manager's live list.
        mgr.Sondeos = New List(Of Sondeo)(source)

        For g = 0 To mgr.Groups.Count - 1
            Dim grp = mgr.Groups(g)

            ' Each group rescans every sondeo. StartIndex is the first position tagged with g and
            ' Count the number tagged with g, so GroupIndex [1, 1, 0] gives group 0 start 2, count
            ' 1 and group 1 start 0, count 2.
            Dim indices = mgr.Sondeos _
            .Select(Function(s, i) New With {.Sondeo = s, .Index = i}) _
            .Where(Function(x) x.Sondeo.GroupIndex = g) _
            .Select(Function(x) x.Index) _
            .ToList()

            ' A group with no sondeos gets start 0 and count 0.
            If indices.Count = 0 Then
                grp.StartIndex = 0
                grp.Count = 0
            Else
                grp.StartIndex = indices(0)
                grp.Count = indices.Count
            End If

        Next

        _project.RecalcularLimites3D()
    End Sub

End Class
End Namespace
