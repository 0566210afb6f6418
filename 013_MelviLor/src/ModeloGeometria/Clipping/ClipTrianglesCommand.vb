' An undoable edit that swaps a project's triangle vertices and triangles between the state before
' a clip and the state after it. Execute installs the after pair and Undo the before pair.
' ApplyState replaces both lists, clears every group's range, bounds flag and mesh, and rebuilds
' the ranges from each triangle's GroupIndex. It then recomputes the project's 3D limits. Vertices
' and triangles always travel together because a triangle's V0..V2 are indices into the vertex
' list.
Imports System.Collections.Generic

Imports GarmeRen
Imports MelviLor.HistoryState
Imports MelviLor.ModeloGeometria

Namespace ModeloGeometria.Clipping

Public Class ClipTrianglesCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _beforeVertices As List(Of TriVertex)
    Private ReadOnly _beforeTriangles As List(Of Triangle)
    Private ReadOnly _afterVertices As List(Of TriVertex)
    Private ReadOnly _afterTriangles As List(Of Triangle)
    Private _Description As String

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(project As ProyectoGeom,
                   beforeVertices As IEnumerable(Of TriVertex),
                   beforeTriangles As IEnumerable(Of Triangle),
                   afterVertices As IEnumerable(Of TriVertex),
                   afterTriangles As IEnumerable(Of Triangle),
                   description As String)

        _project = project
        ' Snapshots are taken once at construction. Later changes to the passed collections don't
        ' alter what Execute or Undo installs.
        _beforeVertices = beforeVertices.ToList()
        _beforeTriangles = beforeTriangles.ToList()
        _afterVertices = afterVertices.ToList()
        _afterTriangles = afterTriangles.ToList()
        _Description = description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        ApplyState(_afterVertices, _afterTriangles)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        ApplyState(_beforeVertices, _beforeTriangles)
    End Sub

    Private Sub ApplyState(vertices As List(Of TriVertex), triangles As List(Of Triangle))
        Dim tm As TriangleManager = _project.Triangulos

        ' Sustituye vértices y triángulos.
        tm.Vertices = New List(Of TriVertex)(vertices)
        ' Both lists are handed over as new lists. Later edits the manager makes to its lists
        ' therefore leave the stored snapshots intact for repeated Execute and Undo.
        tm.Triangles = New List(Of Triangle)(triangles)

        ' Reconstruye rangos: resetear, agrupar por GroupIndex y marcar malla
        ' y bounds como obsoletos.
        For Each grp In tm.Groups
            grp.StartIndex = 0
            grp.Count = 0
            grp.HasBounds = False
            grp.InvalidateMesh()
        Next

        ' The first triangle of each group sets its StartIndex, and Count counts every triangle
        ' carrying that index. For example, indices [1,1,0] give group 0 StartIndex 2, Count 1 and
        ' group 1 StartIndex 0, Count 2. Triangles with a GroupIndex outside 0..Groups.Count-1
        ' stay in the list but belong to no group range.
        For i = 0 To tm.Triangles.Count - 1
            Dim g As Integer = tm.Triangles(i).GroupIndex
            If g >= 0 AndAlso g < tm.Groups.Count Then
                Dim grp = tm.Groups(g)
                If grp.Count = 0 Then grp.StartIndex = i
                grp.Count += 1
            End If
        Next

        _project.RecalcularLimites3D()
    End Sub
End Class

End Namespace
