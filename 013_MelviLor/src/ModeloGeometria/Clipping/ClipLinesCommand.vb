' Swaps the project's line segments between before and after snapshots for a clipping edit.
' Execute and Undo share ApplySegments and differ only in the snapshot they pass. ApplySegments
' installs a copy of that snapshot, recomputes each line group's start and count from the
' segments' GroupIndex, then recalculates the 3D bounds.
Imports GarmeRen

Namespace ModeloGeometria.Clipping
Public Class ClipLinesCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _before As List(Of LineSegment)
    Private ReadOnly _after As List(Of LineSegment)

    Private _Description As String
    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(project As ProyectoGeom,
                   beforeSegments As IEnumerable(Of LineSegment),
                   afterSegments As IEnumerable(Of LineSegment),
                   description As String)
        _project = project
        _before = beforeSegments.ToList()
        _after = afterSegments.ToList()
        _Description = description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        ApplySegments(_after)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        ApplySegments(_before)
    End Sub

    Private Sub ApplySegments(source As List(Of LineSegment))
        Dim mgr = _project.Lineas
        mgr.Segments = New List(Of LineSegment)(source)

        For g = 0 To mgr.Groups.Count - 1
            Dim grp = mgr.Groups(g)

            ' Gathers the positions of every segment whose GroupIndex is g. For GroupIndex values
            ' [0, 1, 0], group 0 gets start 0, count 2 and group 1 gets start 1, count 1. Each
            ' group rescans the whole list, and a segment whose GroupIndex matches no group is
            ' counted nowhere.
            Dim segments = mgr.Segments _
            .Select(Function(s, i) New With {.Segment = s, .Index = i}) _
            .Where(Function(x) x.Segment.GroupIndex = g) _
            .Select(Function(x) x.Index) _
            .ToList()

            ' A group left with no segments is reset to 0/0 rather than keeping its former range.
            If segments.Count = 0 Then
                grp.StartIndex = 0
                grp.Count = 0
            Else
                grp.StartIndex = segments(0)
                grp.Count = segments.Count
            End If

        Next

        _project.RecalcularLimites3D()
    End Sub

End Class
End Namespace
