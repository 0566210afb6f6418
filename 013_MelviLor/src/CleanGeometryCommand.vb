' Builds the complete line, point or triangle lists that a geometry cleanup should leave in the
' project, then swaps between them and a saved snapshot so the edit can be executed and undone.
' The constructor pairs each cleanup result with its snapshot node and rebuilds every group's
' items in group order. It also records where each group's run starts and how long it is. Execute
' and Undo both go through Apply. Apply replaces the project's lists and resets every group's
' range under the project's geometry lock, and for triangles it also refreshes bounds, meshes and
' shading.
Imports System.Collections.Generic
Imports System.Linq
Imports GalvaRo
Imports GalvaRo.Cleanup
Imports GarmeRen
Imports MelviLor.ModeloGeometria

Friend NotInheritable Class CleanGeometryCommand
  Implements IEditCommand

  Private ReadOnly _project As ProyectoGeom
  Private ReadOnly _before As GeometryCleanupSnapshot
  ''' <summary>
  ''' Items are laid out group by group, so each group's items are contiguous in these lists.
  ''' </summary>
  Private ReadOnly _lines As New List(Of LineSegment)
  Private ReadOnly _points As New List(Of PointEntity)
  Private ReadOnly _vertices As New List(Of TriVertex)
  Private ReadOnly _triangles As New List(Of Triangle)
  ''' <summary>
  ''' Holds the (start, count) of each group in the built list; Execute hands these to SetRange,
  ''' while Undo uses the snapshot's own Ranges.
  ''' </summary>
  Private ReadOnly _ranges As (Integer, Integer)()
  ''' <summary>
  ''' Holds a Closed flag for each group, filled only for groups that got a cleanup result.
  ''' </summary>
  Private ReadOnly _closed As New Dictionary(Of Integer, Boolean)

  Public ReadOnly Property Description As String Implements IEditCommand.Description

  Public Sub New(project As ProyectoGeom, before As GeometryCleanupSnapshot, results As CleanupResult(), description As String)
    _project = project
    _before = before
    Me.Description = description
    _ranges = New (Integer, Integer)(before.Groups.Length - 1) {}
    ' Result i belongs to the group at Nodes(i).Index; ToDictionary throws if two nodes share an
    ' Index.
    Dim resultBySourceIndex = Enumerable.Range(0, results.Length).ToDictionary(Function(i) before.Nodes(i).Index, Function(i) results(i))
    Dim triangleRemap As New Dictionary(Of Integer, Integer)()
    ' True when a triangle lies outside every group, or sits in a group without a result with a
    ' vertex index out of range. In that case the snapshot vertices are kept whole at the front
    ' and untouched groups keep their indices; otherwise untouched groups get only the vertices
    ' they use.
    Dim triangleSelectionChanged = before.Triangles.Any(Function(t) t.GroupIndex < 0 OrElse t.GroupIndex >= before.Groups.Length OrElse
                                                                    (Not resultBySourceIndex.ContainsKey(t.GroupIndex) AndAlso (t.V0 < 0 OrElse t.V1 < 0 OrElse t.V2 < 0 OrElse t.V0 >= before.Vertices.Length OrElse t.V1 >= before.Vertices.Length OrElse t.V2 >= before.Vertices.Length)))
    If triangleSelectionChanged Then _vertices.AddRange(before.Vertices)
    For group As Integer = 0 To before.Groups.Length - 1
      Dim result As CleanupResult = Nothing
      resultBySourceIndex.TryGetValue(group, result)
      Select Case before.Kind
        Case TipoEntidad.Linea
          Dim start = _lines.Count
          ' Groups without a result keep their original items.
          _lines.AddRange(If(result Is Nothing, before.Lines.Where(Function(s) s.GroupIndex = group), result.Lines))
          _ranges(group) = (start, _lines.Count - start)
          If result IsNot Nothing Then _closed(group) = result.ClosedLine
        Case TipoEntidad.Punto
          Dim start = _points.Count
          _points.AddRange(If(result Is Nothing, before.Points.Where(Function(p) p.GroupIndex = group), result.Points))
          _ranges(group) = (start, _points.Count - start)
        Case Else
          Dim start = _triangles.Count
          If result IsNot Nothing Then
            ' Result triangles index their own vertex list, so they are shifted past the vertices
            ' already added: with 10 vertices so far, (0,1,2) becomes (10,11,12).
            Dim shift = _vertices.Count
            _vertices.AddRange(result.Vertices)
            For Each t In result.Triangles
              t.V0 += shift : t.V1 += shift : t.V2 += shift
              t.GroupIndex = group
              _triangles.Add(t)
            Next
          Else
            ' Copies each original vertex the first time a triangle of an untouched group uses it
            ' and reuses that slot afterwards, so shared vertices stay shared; out-of-range
            ' indices pass through unchanged.
            Dim remap As Func(Of Integer, Integer) = Function(index)
                                                       If triangleSelectionChanged OrElse index < 0 OrElse index >= before.Vertices.Length Then Return index
                                                       Dim mapped As Integer
                                                       If Not triangleRemap.TryGetValue(index, mapped) Then
                                                         mapped = _vertices.Count
                                                         _vertices.Add(before.Vertices(index))
                                                         triangleRemap(index) = mapped
                                                       End If
                                                       Return mapped
                                                     End Function
            For Each t In before.Triangles.Where(Function(s) s.GroupIndex = group)
              t.V0 = remap(t.V0) : t.V1 = remap(t.V1) : t.V2 = remap(t.V2)
              _triangles.Add(t)
            Next
          End If
          _ranges(group) = (start, _triangles.Count - start)
      End Select
    Next
    ' Items outside any group go at the end, past every recorded range.
    _lines.AddRange(before.Lines.Where(Function(s) s.GroupIndex < 0 OrElse s.GroupIndex >= before.Groups.Length))
    _points.AddRange(before.Points.Where(Function(s) s.GroupIndex < 0 OrElse s.GroupIndex >= before.Groups.Length))
    _triangles.AddRange(before.Triangles.Where(Function(s) s.GroupIndex < 0 OrElse s.GroupIndex >= before.Groups.Length))
  End Sub

  Public Sub Execute() Implements IEditCommand.Execute
    Apply(False)
  End Sub

  Public Sub Undo() Implements IEditCommand.Undo
    Apply(True)
  End Sub

  ''' <summary>
  ''' ToList gives the project fresh lists, so later changes to those lists leave this command's
  ''' lists intact for the next Execute or Undo.
  ''' </summary>
  Private Sub Apply(undo As Boolean)
    SyncLock _project.SyncGeom
      Select Case _before.Kind
        Case TipoEntidad.Linea
          _project.Lineas.Segments = If(undo, _before.Lines.ToList(), _lines.ToList())
          For Each n In _before.Nodes
            ' Execute reads _closed by node Index, so every node must have had a result or the
            ' lookup throws.
            CType(n.Group, GarmeRen.LineGroup).Closed = If(undo, n.Closed, _closed(n.Index))
          Next
        Case TipoEntidad.Punto
          ' Points are cloned on both paths, so the project never holds the stored point objects.
          _project.Puntos.Points = If(undo, CType(_before.Points, IEnumerable(Of PointEntity)), _points).Select(AddressOf GeometryCleanupOperations.ClonePoint).ToList()
        Case Else
          _project.Triangulos.Vertices = If(undo, _before.Vertices.ToList(), _vertices.ToList())
          _project.Triangulos.Triangles = If(undo, _before.Triangles.ToList(), _triangles.ToList())
      End Select
      For group As Integer = 0 To _before.Groups.Length - 1
        Dim r = If(undo, _before.Ranges(group), _ranges(group))
        Dim g = _before.Groups(group)
        GeometryCleanupOperations.SetRange(g, r.Item1, r.Item2)
        If _before.Kind = TipoEntidad.Triangulo Then
          ' After its range changes, each triangle group's bounds and mesh are rebuilt; shading is
          ' redone only on Execute and only for groups that were cleaned.
          _project.Triangulos.RecalculateGroupBounds(group)
          CType(g, TriangleGroup).InvalidateMesh()
          If Not undo AndAlso _before.Nodes.Any(Function(n) n.Index = group) Then
            _project.UpdateTriangleSunShading(group)
          End If
        End If
      Next
      ' Project-wide limits are recomputed once, after every group is updated.
      _project.RecalcularLimites3D()
    End SyncLock
  End Sub
End Class
