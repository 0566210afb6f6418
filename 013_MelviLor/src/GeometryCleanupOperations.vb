' Cleans the geometry groups of one kind (lines, points or triangles) in three steps that must
' share one snapshot: Capture, then Compute, then Apply. Capture copies the groups, their ranges
' and the primitive arrays under the project's geometry lock. Compute runs the cleaner on those
' copies without taking the lock and returns one result per node, in node order. Apply takes the
' lock again and checks that the live model still matches the snapshot, throwing "SourceChanged"
' if it does not. It then stages the results as one CleanGeometryCommand.
Imports GalvaRo.Cleanup
Imports GarmeRen
Imports MelviLor.ModeloGeometria

''' <summary>
''' One geometry cleanup target: a group plus a copy of its primitives, taken
''' from the model so the pipeline never touches the live geometry.
''' </summary>
Public NotInheritable Class GeometryCleanupNode

    ''' <summary>
    ''' Position of the group in the snapshot's Groups array; it is matched against each primitive's
    ''' GroupIndex.
    ''' </summary>
    Public Property Index As Integer
    Public Property Group As IEntityGroup
    ''' <summary>
    ''' Capture fills all three arrays for every node, so the arrays of the other two kinds stay
    ''' empty.
    ''' </summary>
    Public Property Lines As LineSegment() = {}
    Public Property Points As PointEntity() = {}
    Public Property Triangles As Triangle() = {}

    ''' <summary>
    ''' True when the source line group is closed.
    ''' </summary>
    Public Property Closed As Boolean

End Class

''' <summary>
''' Immutable inputs for one cleanup run. Captured under the geometry lock.
''' </summary>
Public NotInheritable Class GeometryCleanupSnapshot

    Public Property Kind As TipoEntidad
    Public Property Nodes As GeometryCleanupNode()
    ''' <summary>
    ''' Filled only for triangle runs; all mesh nodes share this one vertex array.
    ''' </summary>
    Public Property Vertices As TriVertex() = {}
    Friend Property Lines As LineSegment() = {}
    Friend Property Points As PointEntity() = {}
    Friend Property Triangles As Triangle() = {}
    Friend Property Groups As IEntityGroup()
    ''' <summary>
    ''' Index-aligned with Groups and recorded when the snapshot is captured.
    ''' </summary>
    Friend Property Ranges As (Index As Integer, Count As Integer)()

End Class

''' <summary>
''' The geometry cleanup pipeline: captures inputs, runs the cleaner, applies
''' the result as one edit command.
''' </summary>
Public NotInheritable Class GeometryCleanupOperations

    ''' <summary>
    ''' Start index and count of a group's primitive range.
    ''' </summary>
    Public Shared Function RangeOf(group As IEntityGroup) As (Index As Integer, Count As Integer)
        ' Any group that is not a line, point or surface group is cast to TriangleGroup, so any
        ' other type raises InvalidCastException.
        If TypeOf group Is LineGroup Then
            Dim lines = DirectCast(group, LineGroup)
            Return (lines.StartIndex, lines.Count)
        End If
        If TypeOf group Is PointGroup Then
            Dim points = DirectCast(group, PointGroup)
            Return (points.StartIndex, points.Count)
        End If
        If TypeOf group Is SurfaceGroup Then
            Dim surfaces = DirectCast(group, SurfaceGroup)
            Return (surfaces.StartIndex, surfaces.Count)
        End If

        Dim triangles = DirectCast(group, TriangleGroup)
        Return (triangles.StartIndex, triangles.Count)
    End Function

    ''' <summary>
    ''' Writes the range back; every group that is not a line or point group is cast to
    ''' TriangleGroup.
    ''' </summary>
    Friend Shared Sub SetRange(group As IEntityGroup, start As Integer, count As Integer)
        If TypeOf group Is LineGroup Then
            Dim lines = DirectCast(group, LineGroup)
            lines.StartIndex = start
            lines.Count = count
        ElseIf TypeOf group Is PointGroup Then
            Dim points = DirectCast(group, PointGroup)
            points.StartIndex = start
            points.Count = count
        Else
            Dim triangles = DirectCast(group, TriangleGroup)
            triangles.StartIndex = start
            triangles.Count = count
        End If
    End Sub

    ''' <summary>
    ''' Captures a cleanup snapshot of the groups of one kind.
    ''' </summary>
    Public Shared Function Capture(project As ProyectoGeom, kind As TipoEntidad, indices As IEnumerable(Of Integer)) As GeometryCleanupSnapshot
        ' Other kinds are rejected before the lock is taken.
        If kind <> TipoEntidad.Linea AndAlso kind <> TipoEntidad.Triangulo AndAlso kind <> TipoEntidad.Punto Then
            Throw New ArgumentException("InvalidGeometry")
        End If

        SyncLock project.SyncGeom
            Dim snapshot As New GeometryCleanupSnapshot With {
                .Kind = kind,
                .Groups = project.GetGroups(kind).ToArray()
            }

            ' The ranges are taken from the live groups while the lock is held, so they match the
            ' arrays copied below.
            snapshot.Ranges = snapshot.Groups.Select(AddressOf RangeOf).ToArray()

            Select Case kind
                Case TipoEntidad.Linea : snapshot.Lines = project.Lineas.Segments.ToArray()
                ' Each captured point goes through ClonePoint, which replaces its Values with a
                ' cloned array.
                Case TipoEntidad.Punto : snapshot.Points = project.Puntos.Points.Select(AddressOf ClonePoint).ToArray()
                Case TipoEntidad.Triangulo
                    snapshot.Vertices = project.Triangulos.Vertices.ToArray()
                    snapshot.Triangles = project.Triangulos.Triangles.ToArray()
            End Select

            ' Distinct drops repeated indices and keeps first-seen order, so {3, 1, 3} yields
            ' nodes for groups 3 and 1. Compute returns its results in this same order.
            snapshot.Nodes = indices.Distinct().Select(
                Function(i)
                    ' Out-of-range, deleted or hidden groups abort the whole capture rather than
                    ' being skipped.
                    If i < 0 OrElse i >= snapshot.Groups.Length OrElse snapshot.Groups(i).Deleted OrElse Not snapshot.Groups(i).Visible Then
                        Throw New ArgumentException("SourceChanged")
                    End If
                    ' Each filter scans the full primitive array, so capture time grows with nodes
                    ' times primitives.
                    Return New GeometryCleanupNode With {
                        .Index = i,
                        .Group = snapshot.Groups(i),
                        .Closed = kind = TipoEntidad.Linea AndAlso DirectCast(snapshot.Groups(i), LineGroup).Closed,
                        .Lines = snapshot.Lines.Where(Function(s) s.GroupIndex = i).ToArray(),
                        .Points = snapshot.Points.Where(Function(s) s.GroupIndex = i).ToArray(),
                        .Triangles = snapshot.Triangles.Where(Function(s) s.GroupIndex = i).ToArray()
                    }
                End Function).ToArray()

            Return snapshot
        End SyncLock
    End Function

    ''' <summary>
    ''' Copies the mutable Values buffer of a point.
    ''' </summary>
    Friend Shared Function ClonePoint(point As PointEntity) As PointEntity
        ' A Nothing buffer is left as it is.
        If point.Values IsNot Nothing Then point.Values = DirectCast(point.Values.Clone(), Double?())
        Return point
    End Function

    ''' <summary>
    ''' Runs the cleaner on every node.
    ''' </summary>
    Public Shared Function Compute(snapshot As GeometryCleanupSnapshot, options As CleanupOptions, token As Threading.CancellationToken) As CleanupResult()
        ' Results line up one-to-one with snapshot.Nodes, and Apply relies on that alignment.
        Return snapshot.Nodes.Select(
            Function(node)
                Select Case snapshot.Kind
                    Case TipoEntidad.Linea : Return GeometryCleanup.CleanLines(node.Lines, node.Closed, options, token)
                    Case TipoEntidad.Punto : Return GeometryCleanup.CleanPoints(node.Points, options, token)
                    ' Mesh nodes get the full shared vertex array but only their own triangles.
                    Case Else : Return GeometryCleanup.CleanMesh(snapshot.Vertices, node.Triangles, options, token)
                End Select
            End Function).ToArray()
    End Function

    ''' <summary>
    ''' Applies the results under the lock. Nothing is staged on a failure.
    ''' </summary>
    Public Shared Function Apply(project As ProyectoGeom, snapshot As GeometryCleanupSnapshot, results As CleanupResult(), description As String) As IEditCommand
        ' A result count that differs from the node count is rejected before any lock is taken.
        If results.Length <> snapshot.Nodes.Length Then Throw New ArgumentException("InvalidGeometry")

        SyncLock project.SyncGeom
            If project.IsDisposed Then Throw New ArgumentException("SourceChanged")

            'Between snapshot and run another operation may have removed a group or a
            'triangle mesh; a saved range would then silently align to the wrong one.
            If Not project.GetGroups(snapshot.Kind).ToArray().SequenceEqual(snapshot.Groups) OrElse
               snapshot.Nodes.Any(Function(n) n.Group.Deleted OrElse Not n.Group.Visible OrElse
                                              (snapshot.Kind = TipoEntidad.Linea AndAlso DirectCast(n.Group, LineGroup).Closed <> n.Closed)) Then
                Throw New ArgumentException("SourceChanged")
            End If

            Select Case snapshot.Kind
                Case TipoEntidad.Linea
                    ' Segments are compared in order using their default equality.
                    If Not project.Lineas.Segments.SequenceEqual(snapshot.Lines) Then Throw New ArgumentException("SourceChanged")
                Case TipoEntidad.Punto
                    Dim points = project.Puntos.Points
                    ' Points are compared field by field on position, group and point data, not as
                    ' whole objects.
                    If points.Count <> snapshot.Points.Length OrElse
                       Enumerable.Range(0, points.Count).Any(
                           Function(i)
                               Dim point As PointEntity = points(i)
                               Return Not point.Position.Equals(snapshot.Points(i).Position) OrElse
                                      points(i).GroupIndex <> snapshot.Points(i).GroupIndex OrElse
                                      Not GeometryCleanup.SamePointData(points(i), snapshot.Points(i))
                           End Function) Then
                        Throw New ArgumentException("SourceChanged")
                    End If
                Case Else
                    ' Both the triangle list and the vertex list must be unchanged, since mesh
                    ' results index into the captured vertices.
                    If Not project.Triangulos.Triangles.SequenceEqual(snapshot.Triangles) OrElse
                       Not project.Triangulos.Vertices.SequenceEqual(snapshot.Vertices) Then
                        Throw New ArgumentException("SourceChanged")
                    End If
            End Select

            ' When nothing changed and every range is already contiguous, no command is staged and
            ' Nothing is returned, so callers must handle a Nothing result.
            If Not results.Any(Function(r) r.Changed) AndAlso Not NeedsRegrouping(snapshot) Then Return Nothing

            ' The command is built and run while the lock is still held, so it edits exactly the
            ' state verified above.
            Dim command = New CleanGeometryCommand(project, snapshot, results, description)
            project.EjecutarComando(command)
            Return command
        End SyncLock
    End Function

    ''' <summary>
    ''' True when a node's primitives do not form exactly the contiguous range
    ''' recorded in its group.
    ''' </summary>
    Private Shared Function NeedsRegrouping(s As GeometryCleanupSnapshot) As Boolean
        ' Example: a group with range (4, 3) whose primitives sit at positions 4, 5 and 7. The
        ' count of 3 matches and the first index 4 matches, but the span is 7 - 4 + 1 = 4, not 3,
        ' so regrouping is needed.
        For Each node In s.Nodes
            Dim indices As Integer()
            Select Case s.Kind
                ' Positions come from the snapshot's whole arrays, not from the node's filtered
                ' copy, because the positions themselves are what gets checked.
                Case TipoEntidad.Linea : indices = Enumerable.Range(0, s.Lines.Length).Where(Function(i) s.Lines(i).GroupIndex = node.Index).ToArray()
                Case TipoEntidad.Punto : indices = Enumerable.Range(0, s.Points.Length).Where(Function(i) s.Points(i).GroupIndex = node.Index).ToArray()
                Case Else : indices = Enumerable.Range(0, s.Triangles.Length).Where(Function(i) s.Triangles(i).GroupIndex = node.Index).ToArray()
            End Select

            Dim range = RangeOf(node.Group)
            ' A node with no primitives and a count of 0 passes.
            If indices.Length <> range.Count OrElse
               (indices.Length > 0 AndAlso (indices(0) <> range.Index OrElse indices(indices.Length - 1) - indices(0) + 1 <> indices.Length)) Then
                Return True
            End If
        Next

        ' Every node already occupies exactly its recorded range.
        Return False
    End Function

End Class
