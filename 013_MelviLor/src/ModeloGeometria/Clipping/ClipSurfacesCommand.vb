' An undoable edit that swaps the project's surface segment list between a snapshot taken before a
' clip and one taken after it. Execute installs the after list and Undo restores the before list.
' Both go through ApplySegments. It hands the manager its own copy of the list, recomputes each
' group's StartIndex and Count from the segments' GroupIndex, and then asks the project to
' recompute its 3D limits.
Imports System.Collections.Generic
Imports System.Linq

Imports GarmeRen
Imports MelviLor.HistoryState
Imports MelviLor.ModeloGeometria

Namespace ModeloGeometria.Clipping

Public Class ClipSurfacesCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _before As List(Of SurfaceSegment)
    Private ReadOnly _after As List(Of SurfaceSegment)
    Private _Description As String

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(project As ProyectoGeom,
                   beforeSegments As IEnumerable(Of SurfaceSegment),
                   afterSegments As IEnumerable(Of SurfaceSegment),
                   description As String)

        _project = project
        ' Both enumerables are read once, here. Later changes to the collections passed in don't
        ' affect what Execute or Undo apply.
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

    Private Sub ApplySegments(source As List(Of SurfaceSegment))
        Dim m As SurfaceManager = _project.Superficies

        ' El manager recibe una copia de la lista de segmentos.
        m.Segments = New List(Of SurfaceSegment)(source)

        ' A group's StartIndex becomes the position of the first segment carrying its index, and
        ' its Count becomes the number of such segments. A group with none gets 0 and 0. For
        ' example, GroupIndex values [1,1,0] give group 0 StartIndex 2, Count 1 and group 1
        ' StartIndex 0, Count 2. A segment whose GroupIndex matches no loop value counts toward no
        ' group.
        For g = 0 To m.Groups.Count - 1
            Dim grp = m.Groups(g)
            Dim sliceIndices As List(Of Integer) =
                (From item In m.Segments.Select(Function(s, i) New With {.Segment = s, .Index = i})
                 Where item.Segment.GroupIndex = g
                 Select item.Index).ToList()
            If sliceIndices.Count = 0 Then
                grp.StartIndex = 0
                grp.Count = 0
            Else
                grp.StartIndex = sliceIndices(0)
                grp.Count = sliceIndices.Count
            End If
        Next

        _project.RecalcularLimites3D()
    End Sub
End Class

End Namespace
