' Drives interactive geometry editing over a project. It turns either the single selected group or
' the tree-panel selection of several groups into a list of editable elements (vertices, edges,
' continuous surface lines or triangle faces), keeps a set of selected indices into that list, and
' converts pointer, region-selection and drag input into commands executed on the project.
' RefreshScope and RebuildElements derive the scope and the element list from the project
' selection. PointerDown and the Region methods fill the selected set. BeginElementDrag,
' UpdateDrag or UpdateDragWithSnapping, and EndDrag accumulate a delta that ApplyEdit or
' CommitInsertion turn into a command. Selected indices only mean something against the current
' element list, so most state changes clear them and then raise Changed for the views.
Imports MelviLor.ModeloGeometria
Imports RMFreeCore.Localization
Imports GarmeRen

''' <summary>
''' Instances hold mutable editing state. The public constructor subscribes the instance to project
''' events, while the private non-observing constructor backs the shared numeric coordinate edit.
''' </summary>
Public NotInheritable Class GeometryElementEditor

    ''' <summary>Comprueba si se puede aplicar una coordenada numérica al elemento del hit.</summary>
    Public Shared Function CanEditCoordinates(project As ProyectoGeom,
                                              hit As DynamicInformationHitTest.Result) As Boolean
        ' Same visibility rule that HasScope applies to the editor's own scope: a missing,
        ' deleted, hidden or inactive group cannot be edited.
        If project Is Nothing OrElse hit Is Nothing OrElse hit.Group Is Nothing OrElse
           hit.Group.Deleted OrElse Not hit.Group.Visible OrElse Not hit.Group.Active Then Return False
        ' Hits that carry a block value or a Capa are refused, so only plain element hits reach
        ' the per-kind checks below.
        If hit.Block.HasValue OrElse hit.Capa IsNot Nothing Then Return False
        ' The group is matched by reference against the project's current groups of that kind. A
        ' hit whose group object is no longer listed is stale and is refused.
        If Not project.GetGroups(hit.Kind).ToArray().Any(Function(g) g Is hit.Group) Then Return False
        Select Case hit.Kind
            Case TipoEntidad.Punto
                ' For points, the source index must be in range, the point must still belong to
                ' the hit group, and it must still sit exactly at the hit position. A point moved
                ' since the hit was taken fails the exact Equals.
                Return hit.SourceIndex >= 0 AndAlso hit.SourceIndex < project.Puntos.Points.Count AndAlso
                    project.GetGroup(hit.Kind, project.Puntos.Points(hit.SourceIndex).GroupIndex) Is hit.Group AndAlso
                    project.Puntos.Points(hit.SourceIndex).Position.Equals(hit.Position)
            Case TipoEntidad.Linea
                ' Range check before indexing, so a stale source index from an older segment list
                ' returns False instead of throwing.
                If hit.SourceIndex < 0 OrElse hit.SourceIndex >= project.Lineas.Segments.Count Then Return False
                Dim s = project.Lineas.Segments(hit.SourceIndex)
                ' Only a segment endpoint is editable, because the edit moves a vertex position. A
                ' hit inside the segment, away from both endpoints, returns False.
                Return project.GetGroup(hit.Kind, s.GroupIndex) Is hit.Group AndAlso
                    (s.StartPoint.Equals(hit.Position) OrElse s.EndPoint.Equals(hit.Position))
            Case TipoEntidad.Superficie
                ' Surfaces follow the same endpoint rule as lines, against the surface segment
                ' list.
                If hit.SourceIndex < 0 OrElse hit.SourceIndex >= project.Superficies.Segments.Count Then Return False
                Dim segment = project.Superficies.Segments(hit.SourceIndex)
                Return project.GetGroup(hit.Kind, segment.GroupIndex) Is hit.Group AndAlso
                    (segment.StartPoint.Equals(hit.Position) OrElse segment.EndPoint.Equals(hit.Position))
            Case TipoEntidad.Triangulo
                ' Triangles are checked through the shared vertex index, not a triangle index. The
                ' vertex must be in range, must sit at the hit position, and must be used by at
                ' least one triangle of the hit group.
                Return hit.VertexIndex >= 0 AndAlso hit.VertexIndex < project.Triangulos.Vertices.Count AndAlso
                    project.Triangulos.Vertices(hit.VertexIndex).Position.Equals(hit.Position) AndAlso
                    project.Triangulos.Triangles.Any(Function(t) project.GetGroup(hit.Kind, t.GroupIndex) Is hit.Group AndAlso
                        (t.V0 = hit.VertexIndex OrElse t.V1 = hit.VertexIndex OrElse t.V2 = hit.VertexIndex))
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>Mueve la entidad concreta del hit sin aplicar cambios globales de vértices.</summary>
    Public Shared Function TrySetCoordinates(project As ProyectoGeom,
                                             hit As DynamicInformationHitTest.Result,
                                             target As Point3D,
                                             ByRef errorMessage As String,
                                             Optional ByRef updated As DynamicInformationHitTest.Result = Nothing) As Boolean
        ' Both outputs are reset first, so every early return leaves an empty message and a
        ' Nothing result unless a branch sets them.
        errorMessage = ""
        updated = Nothing
        If Not CanEditCoordinates(project, hit) Then
            errorMessage = DynamicInformationWindow.T("EditUnavailable")
            Return False
        End If
        ' NaN or infinite target components are refused before any delta is computed.
        If Not IsFinite(target.X) OrElse Not IsFinite(target.Y) OrElse Not IsFinite(target.Z) Then
            errorMessage = DynamicInformationWindow.T("InvalidCoordinates")
            Return False
        End If
        ' An unchanged position succeeds with the original hit and executes no command.
        If target.Equals(hit.Position) Then
            updated = hit
            Return True
        End If

        ' Example: a hit at (1, 2, 3) with target (4, 2, 0) gives delta (3, 0, -3).
        Dim delta = New Point3D(target.X - hit.Position.X,
                                target.Y - hit.Position.Y,
                                target.Z - hit.Position.Z)
        ' Two finite values can still produce an infinite difference. For example, a target X of
        ' 1e308 against a hit X of -1e308 overflows, so the delta is checked again.
        If Not IsFinite(delta.X) OrElse Not IsFinite(delta.Y) OrElse Not IsFinite(delta.Z) Then
            errorMessage = DynamicInformationWindow.T("InvalidCoordinates")
            Return False
        End If

        ' CanEditCoordinates already confirmed the group is in this list by reference, so the
        ' index found here is the group's position for the scope.
        Dim groupIndex = Array.FindIndex(project.GetGroups(hit.Kind).ToArray(),
                                         Function(g) g Is hit.Group)
        ' The non-observing constructor subscribes to no project events and does not run
        ' RefreshScope. The scope, kind and element list of this temporary editor are therefore
        ' set by hand below.
        Dim editor As New GeometryElementEditor(project, False)
        editor._scope = New EntityRef With {
            .Tipo = hit.Kind,
            .GroupIndex = groupIndex
        }
        ' Vertex kind plus the numeric flag make ApplyEdit name the command for coordinate editing
        ' and reject edits that open a closed line group. The coordinate vertex index limits a
        ' triangle move to that one vertex index.
        editor._kind = GeometryElementKind.Vertex
        editor._numericCoordinateEdit = True
        editor._coordinateVertexIndex = hit.VertexIndex
        ' A single element holding the hit position is selected as index 0. For lines and
        ' surfaces, ApplyEdit matches by position, so every endpoint of the scope group equal to
        ' that position moves with it.
        editor._elements.Add(New GeometryEditElement With {
            .Points = New Point3D() {hit.Position},
            .Sources = New Integer() {hit.SourceIndex}
        })
        editor._selected.Add(0)
        ' Passing the hit position as anchor and the target as target makes ApplyEdit place that
        ' exact point on the target instead of adding the delta, so rounding cannot leave it
        ' slightly off.
        editor.MoveSelected(delta, hit.Position, target)
        ' Failures raised through RejectMove show up here as a non-empty LastError, and that is
        ' the only failure signal from the move.
        errorMessage = editor.LastError
        If errorMessage.Length > 0 Then Return False

        ' The returned hit describes the new position. For triangles, ApplyEdit appends the moved
        ' vertex to the end of the new vertex list instead of overwriting it, so after the command
        ' it is the last vertex.
        updated = New DynamicInformationHitTest.Result With {
            .Group = hit.Group,
            .Kind = hit.Kind,
            .Position = target,
            .SourceIndex = hit.SourceIndex,
            .PointNumber = hit.PointNumber,
            .VertexIndex = If(hit.Kind = TipoEntidad.Triangulo, project.Triangulos.Vertices.Count - 1, hit.VertexIndex)
        }
        ' For points, the point record is read back from the project after the command, so the
        ' result carries the updated entity.
        If hit.Kind = TipoEntidad.Punto Then updated.Point = project.Puntos.Points(hit.SourceIndex)
        Return True
    End Function

    ''' <summary>Indica si el editor trabaja directamente con los grupos del panel de árbol de proyecto.</summary>
    Public ReadOnly Property IsEditingGroups As Boolean
        Get
            ' Group mode is on exactly while the group scope array is non-empty. SetGroupAction
            ' fills it, and resets such as SetKind, Deactivate, Cancel and RefreshScope empty it.
            Return _groupScope.Length > 0
        End Get
    End Property

    ''' <summary>Grupos activos del panel de árbol de proyecto que forman el borrador del drag.</summary>
    Public ReadOnly Property GroupMoveSelection As IReadOnlyList(Of EntityRef)
        Get
            Return _groupScope
        End Get
    End Property

    ''' <summary>Desplazamiento temporal actual cuando el editor trabaja directamente sobre grupos.</summary>
    Public ReadOnly Property GroupMoveDelta As Point3D
        Get
            ' Returns Nothing outside a group drag, so callers can tell that there is no temporary
            ' offset to draw.
            If Not IsEditingGroups OrElse Not _dragging Then Return Nothing
            Return _delta
        End Get
    End Property

    ''' <summary> Indica si el conjunto actual del panel de árbol puede ejecutar una edición global. </summary>
    Public Function CanEditGroups(action As GeometryEditAction) As Boolean
        ' Checks the project's current tree selection rather than _groupScope, so it answers for
        ' the set that the next SetGroupAction would capture.
        Return GeometryGroupOperations.CanEdit(_project, _project.SelectedEntities, action)
    End Function

    ''' <summary>
    ''' In group mode the element list comes from the group operations and every element is
    ''' selected, so the whole draft moves together.
    ''' </summary>
    Private Sub RebuildGroupElements()
        _elements = GeometryGroupOperations.Elements(_project, _groupScope)
        _selected.Clear()
        For index = 0 To _elements.Count - 1
            _selected.Add(index)
        Next
    End Sub

    ''' <summary>
    ''' Every piece of element and drag state is reset first, so a refused action leaves the editor
    ''' idle and still raises Changed.
    ''' </summary>
    Private Sub SetGroupAction(action As GeometryEditAction)
        _groupScope = Array.Empty(Of EntityRef)()
        _action = GeometryEditAction.None
        _dragging = False
        _selected.Clear()
        _elements.Clear()
        _kind = GeometryElementKind.None
        _SelectionMode = GeometrySelectionMode.Pointer
        If Not CanEditGroups(action) Then
            RaiseEvent Changed()
            Return
        End If

        ' Delete is immediate: the command runs and the tree selection is cleared, so no draft is
        ' kept. Other actions capture the selection as the group scope and rebuild its elements.
        If action = GeometryEditAction.Delete Then
            Dim command = GeometryGroupOperations.Delete(_project, _project.SelectedEntities, LocalizationService.T("MainWindow", "Edit.Delete"))
            _project.EjecutarComando(command)
            _project.SetSelection(Array.Empty(Of EntityRef)())
        Else
            _groupScope = _project.SelectedEntities.ToArray()
            _action = action
            RebuildGroupElements()
        End If
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' An ArgumentException while building or executing the move becomes the standard invalid-move
    ''' error instead of propagating to the view.
    ''' </summary>
    Private Sub MoveGroups(delta As Point3D, anchor As Point3D?, target As Point3D?)
        Try
            Dim command = GeometryGroupOperations.Move(_project, _groupScope,
                                                       delta, LocalizationService.T("MainWindow", "Edit.Move"),
                                                       anchor, target)
            _project.EjecutarComando(command)
        Catch ex As ArgumentException
            RejectMove()
        End Try

    End Sub

    ''' <summary>Indica si el conjunto actual admite crear vértices arrastrándolo.</summary>
    Public ReadOnly Property CanInsertByDragging As Boolean
        Get
            ' Insertion is offered only while moving single vertices with the pointer tool and no
            ' drag in progress, with at most one vertex selected, on a line or surface scope.
            ' Reading _scope.Value is preceded by IsActive and Not IsEditingGroups, which together
            ' imply HasScope and therefore a scope value.
            Return IsActive AndAlso Not IsEditingGroups AndAlso Not _dragging AndAlso
                _kind = GeometryElementKind.Vertex AndAlso
                _action = GeometryEditAction.Move AndAlso
                SelectionMode = GeometrySelectionMode.Pointer AndAlso
                _selected.Count <= 1 AndAlso
                (_scope.Value.Tipo = TipoEntidad.Linea OrElse
                 _scope.Value.Tipo = TipoEntidad.Superficie)
        End Get
    End Property

    ''' <summary>Obtiene el punto de inserción más cercano dentro del grupo seleccionado.</summary>
    ''' <param name="depth">Profundidad de cada punto para resolver empates en vistas 3D.</param>
    Public Function HitTestInsertion(mouse As PointF,
                                     project As Func(Of Point3D, PointF),
                                     Optional tolerance As Double = 8,
                                     Optional depth As Func(Of Point3D, Double) = Nothing,
                                     Optional perspective As Boolean = False) As GeometryInsertionHit
        ' Existing vertices take priority. If HitTest finds any element within max(10, tolerance)
        ' pixels, no insertion is offered, so pressing near a vertex grabs the vertex itself.
        If Not CanInsertByDragging Then Return Nothing
        If HitTest(mouse, project, Math.Max(10.0, tolerance), depth, perspective) >= 0 Then Return Nothing

        Dim best As GeometryInsertionHit = Nothing
        ' Starting the best distance at the tolerance means only segments within tolerance pixels
        ' of the mouse can produce a hit.
        Dim bestDistance = tolerance
        Dim bestDepth = Double.PositiveInfinity
        ' For each candidate segment, the lambda projects both endpoints, finds the closest
        ' on-screen parameter t, converts it to a world parameter when the view is in perspective,
        ' and keeps the closest segment, with nearer depth winning a tie.
        Dim considerSegment =
            Sub(index As Integer, start As Point3D, finish As Point3D)
                Dim a = project(start)
                Dim b = project(finish)
                If Not IsFinite(a.X) OrElse Not IsFinite(a.Y) OrElse
                    Not IsFinite(b.X) OrElse Not IsFinite(b.Y) Then Return
                Dim dx = CDbl(b.X) - a.X
                Dim dy = CDbl(b.Y) - a.Y
                Dim lengthSquared = dx * dx + dy * dy
                ' Segments that collapse on screen (squared length up to 1e-12, for example seen
                ' end-on) are skipped, which also avoids dividing by zero below.
                If lengthSquared <= 0.000000000001 Then Return
                ' Example: a = (0, 0), b = (10, 0) and the mouse at (4, 3) give t = 40 / 100 = 0.4
                ' and a distance of 3 pixels.
                Dim t = Clamp(((mouse.X - a.X) * dx + (mouse.Y - a.Y) * dy) / lengthSquared,
                                   0.0, 1.0)
                ' Parameters at the very ends are skipped so the inserted point never coincides
                ' with an existing endpoint, which CommitInsertion would reject anyway.
                If t <= 0.00000001 OrElse t >= 0.99999999 Then Return
                Dim distance = Math.Sqrt((mouse.X - a.X - t * dx) ^ 2 +
                                         (mouse.Y - a.Y - t * dy) ^ 2)
                Dim enteringDepth = If(depth Is Nothing, 0.0, depth(start))
                Dim leavingDepth = If(depth Is Nothing, 0.0, depth(finish))
                ' In perspective, a point halfway along the segment on screen is not halfway in
                ' the world. Example: depths 1 and 3 with t = 0.5 give 0.5 / (0.5 × 3 + 0.5 × 1) =
                ' 0.25. A non-positive depth makes the correction meaningless, so the segment is
                ' skipped.
                If perspective Then
                    If enteringDepth <= 0 OrElse leavingDepth <= 0 Then Return
                    t = t * enteringDepth / ((1 - t) * leavingDepth + t * enteringDepth)
                End If
                ' Depth at the hit is interpolated with the corrected parameter and used only to
                ' break distance ties.
                Dim hitDepth = enteringDepth + t * (leavingDepth - enteringDepth)
                ' A farther segment is ignored, and so is one tied within 1e-6 pixels that is not
                ' strictly nearer in depth, so among equal distances the frontmost segment wins.
                If distance > bestDistance OrElse
                    (Math.Abs(distance - bestDistance) <= 0.000001 AndAlso hitDepth >= bestDepth) Then Return
                bestDistance = distance
                bestDepth = hitDepth
                ' The insertion point is interpolated on the 3D segment with the corrected t. The
                ' original endpoints are stored so BeginInsertionDrag can check that the segment
                ' has not changed since the hit.
                best = New GeometryInsertionHit(
                    index,
                    New Point3D(start.X + t * (finish.X - start.X),
                                start.Y + t * (finish.Y - start.Y),
                                start.Z + t * (finish.Z - start.Z)),
                    start,
                    finish)
            End Sub
        ' Only segments of the scope group are tested. The index passed on is the position in the
        ' project's full segment list, not in the element list.
        If _scope.Value.Tipo = TipoEntidad.Linea Then
            For i = 0 To _project.Lineas.Segments.Count - 1
                Dim s = _project.Lineas.Segments(i)
                If s.GroupIndex = _scope.Value.GroupIndex Then
                    considerSegment(i, s.StartPoint, s.EndPoint)
                End If
            Next
        Else
            For i = 0 To _project.Superficies.Segments.Count - 1
                Dim s = _project.Superficies.Segments(i)
                If s.GroupIndex = _scope.Value.GroupIndex Then
                    considerSegment(i, s.StartPoint, s.EndPoint)
                End If
            Next
        End If
        Return best
    End Function

    ''' <summary>Inicia un arrastre que insertará el vértice encontrado por <see cref="HitTestInsertion" />.</summary>
    Public Function BeginInsertionDrag(hit As GeometryInsertionHit,
                                       world As Point3D) As Boolean
        ' A Nothing hit or a state where insertion is not allowed starts no drag.
        If hit Is Nothing OrElse Not CanInsertByDragging Then Return False
        Dim start As Point3D, finish As Point3D, groupIndex As Integer
        If _scope.Value.Tipo = TipoEntidad.Linea Then
            If hit.Source < 0 OrElse hit.Source >= _project.Lineas.Segments.Count Then Return False
            Dim segment = _project.Lineas.Segments(hit.Source)
            start = segment.StartPoint
            finish = segment.EndPoint
            groupIndex = segment.GroupIndex
        Else
            If hit.Source < 0 OrElse hit.Source >= _project.Superficies.Segments.Count Then Return False
            Dim segment = _project.Superficies.Segments(hit.Source)
            start = segment.StartPoint
            finish = segment.EndPoint
            groupIndex = segment.GroupIndex
        End If
        ' Refuses a stale hit whose segment has since changed group or endpoints, because
        ' CommitInsertion splits the segment at hit.Source.
        If groupIndex <> _scope.Value.GroupIndex OrElse
            Not start.Equals(hit.StartPoint) OrElse
            Not finish.Equals(hit.EndPoint) Then Return False
        ' The selection is cleared before BeginElementDrag, so that routine computes no moving
        ' vertices and no connection sources. The insertion and its single moving point are set
        ' afterwards because BeginElementDrag resets _insertion.
        _selected.Clear()
        _LastError = ""
        BeginElementDrag(world)
        _insertion = hit
        _movingVertices = New HashSet(Of Point3D) From {hit.Point}
        RaiseEvent Changed()
        Return True
    End Function

    ''' <summary>Puntos A-P-B que se dibujarán durante la inserción arrastrada.</summary>
    Public ReadOnly Property InsertionPreview As Point3D()
        Get
            ' Outside an insertion drag the preview is empty. During one it is start, moved point,
            ' end, drawn as two segments.
            If Not _dragging OrElse _insertion Is Nothing Then Return Array.Empty(Of Point3D)()
            Return New Point3D() {_insertion.StartPoint, PreviewPoint(_insertion.Point), _insertion.EndPoint}
        End Get
    End Property

    Private Sub CommitInsertion(hit As GeometryInsertionHit)
        ' The snap target wins when present. Otherwise the inserted point is shifted by the drag
        ' delta.
        Dim target = If(_dragSnapTarget.HasValue, _dragSnapTarget.Value, Shift(hit.Point, _delta))
        ' A target equal to either endpoint would create a zero-length segment, and a non-finite
        ' one cannot be stored, so both are refused with the invalid-move error.
        If Not IsFinite(target.X) OrElse Not IsFinite(target.Y) OrElse
            Not IsFinite(target.Z) OrElse
            target.Equals(hit.StartPoint) OrElse target.Equals(hit.EndPoint) Then
            RejectMove()
            Return
        End If
        Dim name = LocalizationService.T("MainWindow", "Edit.Move")
        Dim command As IEditCommand
        ' The dragged segment is split in place. Example: segment (0,0,0)-(10,0,0) at index 4
        ' dragged to (5,2,0) becomes (0,0,0)-(5,2,0) at index 4 and (5,2,0)-(10,0,0) at index 5.
        ' Inserting directly after keeps the order of the list along the path, and the second part
        ' starts from the same segment data, so its group and other fields are kept.
        If _scope.Value.Tipo = TipoEntidad.Linea Then
            Dim before = _project.Lineas.Segments.ToArray()
            Dim after = before.ToList()
            Dim replacement = before(hit.Source)
            Dim inserted = replacement
            replacement.EndPoint = target
            inserted.StartPoint = target
            after(hit.Source) = replacement
            after.Insert(hit.Source + 1, inserted)
            command = New Clipping.ClipLinesCommand(_project, before, after, name)
        Else
            Dim before = _project.Superficies.Segments.ToArray()
            Dim after = before.ToList()
            Dim replacement = before(hit.Source)
            Dim inserted = replacement
            replacement.EndPoint = target
            inserted.StartPoint = target
            after(hit.Source) = replacement
            after.Insert(hit.Source + 1, inserted)
            command = New Clipping.ClipSurfacesCommand(_project, before, after, name)
        End If
        ' After the command, the element list is searched for the single-point element at the
        ' target, so the new vertex is selected when that list already reflects the split.
        _project.EjecutarComando(command)

        Dim index = _elements.FindIndex(Function(element) element.Points.Length = 1 AndAlso
            element.Points(0).Equals(target))
        If index >= 0 Then _selected.Add(index)
    End Sub

    ''' <summary>Medidas del punto seleccionado respecto a sus geometrías conectadas.</summary>
    ''' <param name="hoverIndex">Vértice actualmente bajo el cursor cuando no hay ninguno seleccionado.</param>
    Public Function GetVertexMeasurement(Optional hoverIndex As Integer = -1) As GeometryVertexMeasurement
        ' Measurements exist only for vertex editing on line or surface scopes. Every other state
        ' returns Nothing.
        If Not IsActive OrElse IsEditingGroups OrElse _kind <> GeometryElementKind.Vertex OrElse
            (_scope.Value.Tipo <> TipoEntidad.Linea AndAlso _scope.Value.Tipo <> TipoEntidad.Superficie) Then Return Nothing

        Dim vertex As Point3D
        Dim connections As New List(Of (Point3D, Boolean))
        ' During an insertion drag the moved point is measured against the split segment's
        ' endpoints. The start counts as the previous neighbour and the end as the next.
        If _dragging AndAlso _insertion IsNot Nothing Then
            vertex = PreviewPoint(_insertion.Point)
            connections.Add((_insertion.StartPoint, True))
            connections.Add((_insertion.EndPoint, False))
        Else
            Dim elementIndex = -1
            ' While dragging, the vertex is the reference that snapping chose. Without one, it is
            ' the selected vertex closest to the drag start point.
            If _dragging Then
                If _dragReference.HasValue Then
                    elementIndex = _elements.FindIndex(Function(element) element.Points(0).Equals(_dragReference.Value))
                End If
                If elementIndex < 0 AndAlso _selected.Count > 0 Then
                    elementIndex = _selected.OrderBy(Function(i) MeasurementLength(_elements(i).Points(0),
                                                                                   _dragStart)).First()
                End If
            ElseIf hoverIndex >= 0 AndAlso hoverIndex < _elements.Count Then
                elementIndex = hoverIndex
            ElseIf _selected.Count = 1 Then
                elementIndex = _selected.First()
            End If
            If elementIndex < 0 Then Return Nothing
            Dim original = _elements(elementIndex).Points(0)
            ' Neighbours that are also moving are shown at their previewed positions, so lengths
            ' and angles match what the drag draws.
            Dim preview = Function(p As Point3D) If(_dragging AndAlso _movingVertices.Contains(p), PreviewPoint(p), p)
            vertex = preview(original)
            Dim points As New HashSet(Of Point3D)
            ' Each source segment touching the vertex gives one neighbour: its other endpoint. The
            ' flag is True when the segment ends at the vertex, meaning the neighbour comes before
            ' it. Degenerate segments and neighbours repeated by position are skipped.
            For Each source In _elements(elementIndex).Sources
                Dim original_start As Point3D, original_end As Point3D
                If _scope.Value.Tipo = TipoEntidad.Linea Then
                    With _project.Lineas.Segments(source)
                        original_start = .StartPoint
                        original_end = .EndPoint
                    End With
                Else
                    With _project.Superficies.Segments(source)
                        original_start = .StartPoint
                        original_end = .EndPoint
                    End With
                End If
                Dim other = If(original_start.Equals(original), original_end, original_start)
                If other.Equals(original) OrElse Not points.Add(other) Then Continue For
                connections.Add((preview(other), original_end.Equals(original)))
            Next
        End If

        ' A vertex with no usable neighbours has nothing to measure.
        If connections.Count = 0 Then
            Return Nothing
        End If

        Dim result =
          New GeometryVertexMeasurement With {.Position = vertex}
        ' More than two neighbours is a junction: only the branch lengths are reported, with no
        ' previous or next length and no angle.
        If connections.Count > 2 Then
            result.BranchLengths =
            connections.Select(Function(n) MeasurementLength(vertex, n.Item1)).ToArray()
            Return result
        End If

        ' Sorting the Boolean flag in descending order puts True first, so an incoming neighbour,
        ' when present, becomes the previous one.
        connections = connections.OrderByDescending(Function(n) n.Item2).ToList()
        Dim firstLength = MeasurementLength(vertex, connections(0).Item1)
        ' A single neighbour fills either the previous or the next length according to its flag.
        If connections.Count = 1 Then
            If connections(0).Item2 Then
                result.PreviousLength = firstLength
            Else
                result.NextLength = firstLength
            End If
            Return result
        End If

        ' With two neighbours, the first is reported as previous and the second as next, even when
        ' both flags are equal.
        Dim secondLength = MeasurementLength(vertex, connections(1).Item1)
        result.PreviousLength = firstLength
        result.NextLength = secondLength
        ' The angle is the arccosine of the dot product of the two unit vectors, clamped to [-1,
        ' 1] because rounding can push the dot product just outside and Acos would return NaN.
        ' Example: neighbours (1,0,0) and (0,1,0) around the origin give cosine 0, which is 90
        ' degrees. A zero length skips the angle.
        If firstLength > 0 AndAlso secondLength > 0 Then
            Dim first = connections(0).Item1
            Dim second = connections(1).Item1
            Dim cosine = ((first.X - vertex.X) / firstLength) *
                ((second.X - vertex.X) / secondLength) +
                ((first.Y - vertex.Y) / firstLength) * ((second.Y - vertex.Y) / secondLength) +
                ((first.Z - vertex.Z) / firstLength) * ((second.Z - vertex.Z) / secondLength)
            result.AngleDegrees = Math.Acos(Clamp(cosine, -1.0, 1.0)) * 180.0 / Math.PI
        End If
        Return result
    End Function

    ''' <summary>
    ''' Dividing by the largest component before squaring keeps huge or tiny coordinates from
    ''' overflowing or underflowing. Example: dx = 3e200 and dy = 4e200 give scale 4e200 and
    ''' sqrt(0.5625 + 1) = 1.25, which is 5e200, where squaring directly would overflow.
    ''' </summary>
    Private Shared Function MeasurementLength(a As Point3D, b As Point3D) As Double
        Dim dx = Math.Abs(a.X - b.X), dy = Math.Abs(a.Y - b.Y), dz = Math.Abs(a.Z - b.Z)
        Dim scale = Math.Max(dx, Math.Max(dy, dz))
        If scale = 0 Then Return 0
        Return scale * Math.Sqrt((dx / scale) ^ 2 + (dy / scale) ^ 2 + (dz / scale) ^ 2)
    End Function

    ''' <summary>
    ''' Collects, at drag start, the source segments of every element with a moving vertex, so the
    ''' connection preview draws a fixed set even while positions change. Group mode, other element
    ''' kinds and other entity types leave the set empty.
    ''' </summary>
    Private Sub CaptureDragConnections()
        _dragConnectionSources = {}
        If IsEditingGroups OrElse Not HasScope OrElse
            (_kind <> GeometryElementKind.Vertex AndAlso _kind <> GeometryElementKind.Edge) OrElse
            (_scope.Value.Tipo <> TipoEntidad.Linea AndAlso
             _scope.Value.Tipo <> TipoEntidad.Superficie) Then Return
        _dragConnectionSources = _elements.Where(
            Function(element) element.Points.Any(
                Function(point) _movingVertices.Contains(point))).
            SelectMany(Function(element) element.Sources).Distinct().ToArray()
    End Sub

    ''' <summary>Vista previa temporal de los elementos conectados durante el arrastre.</summary>
    Public ReadOnly Property DragConnectionPreview As IReadOnlyList(Of LineSegment)
        Get
            Dim result As New List(Of LineSegment)
            ' No connection preview outside an element drag on a valid scope.
            If Not _dragging OrElse IsEditingGroups OrElse
                (_kind <> GeometryElementKind.Vertex AndAlso _kind <> GeometryElementKind.Edge) OrElse
                Not HasScope Then Return result
            ' An insertion drag previews the two segments formed by start, moved point and end,
            ' instead of existing connections.
            If _insertion IsNot Nothing Then
                Dim points = InsertionPreview
                For index = 1 To points.Length - 1
                    result.Add(New LineSegment With {
                        .StartPoint = points(index - 1),
                        .EndPoint = points(index)
                    })
                Next
                Return result
            End If
            ' Only endpoints that are moving are shifted, so a connected segment shows one fixed
            ' end and one moving end.
            Dim preview = Function(point As Point3D)
                              Return If(_movingVertices.Contains(point), PreviewPoint(point), point)
                          End Function
            ' Indexes the project's segment list with the captured sources. The group check skips
            ' any segment whose group differs from the scope.
            For Each source In _dragConnectionSources
                Select Case _scope.Value.Tipo
                    Case TipoEntidad.Linea
                        Dim segment = _project.Lineas.Segments(source)
                        If segment.GroupIndex = _scope.Value.GroupIndex Then
                            result.Add(New LineSegment With {
                                .StartPoint = preview(segment.StartPoint),
                                .EndPoint = preview(segment.EndPoint)
                            })
                        End If
                    Case TipoEntidad.Superficie
                        Dim segment = _project.Superficies.Segments(source)
                        If segment.GroupIndex = _scope.Value.GroupIndex Then
                            result.Add(New LineSegment With {
                                .StartPoint = preview(segment.StartPoint),
                                .EndPoint = preview(segment.EndPoint)
                            })
                        End If
                End Select
            Next
            Return result
        End Get
    End Property


    Public ReadOnly Property SelectionMode As GeometrySelectionMode
        Get
            Return _SelectionMode
        End Get
    End Property
    Public Function IsSelectingRectangle(view As Object) As Boolean
        ' A region belongs to one view at a time, compared by reference, so other views neither
        ' draw nor finish it.
        Return _region.Count > 0 AndAlso Object.ReferenceEquals(view, _regionOwner) AndAlso
            SelectionMode = GeometrySelectionMode.Rectangle
    End Function
    Public Function HasSelectionRegion(view As Object) As Boolean
        Return _region.Count > 0 AndAlso Object.ReferenceEquals(view, _regionOwner)
    End Function
    ''' <summary>Indica si la vista debe capturar el puntero.</summary>
    Public Function WantsPointerCapture(view As Object) As Boolean
        ' Views capture the pointer during any drag and during a rectangle selection, so releases
        ' outside the view still end them.
        Return IsDragging OrElse IsSelectingRectangle(view)
    End Function
    Public Sub SetSelectionMode(mode As GeometrySelectionMode)
        ' Switching tools ends any drag, action and region in progress without committing
        ' anything.
        If Not IsActive OrElse IsEditingGroups Then Return
        _dragging = False
        _action = GeometryEditAction.None
        _LastError = ""
        ClearRegion()
        _SelectionMode = mode
        RaiseEvent Changed()
    End Sub
    Public Sub ClearSelection()
        _selected.Clear()
        ClearRegion()
        _LastError = ""
        RaiseEvent Changed()
    End Sub
    Private Sub ClearRegion()
        ' Forgets the points and also the view and projector, so a new region must start with
        ' RegionPointerDown.
        _region.Clear()
        _regionOwner = Nothing
        _regionProjector = Nothing
    End Sub

    ''' <summary>Desactiva la edición geométrica y cancela operaciones temporales.</summary>
    Public Sub Deactivate()
        _project.EntitySelection.Cancel()
        ClearRegion()
        _groupScope = Array.Empty(Of EntityRef)()
        _dragging = False
        _kind = GeometryElementKind.None
        _action = GeometryEditAction.None
        _selected.Clear()
        _elements.Clear()
        _LastError = ""
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' The first press, or a press in another view, starts a region with two copies of the point:
    ''' the first stays fixed and the last follows the mouse. In polygon mode each later press fixes
    ''' the moving point and appends a new moving one. In rectangle mode later presses only raise
    ''' Changed, and the rectangle is completed by FinishSelectionRectangle.
    ''' </summary>
    Public Sub RegionPointerDown(point As PointF, projector As Func(Of Point3D, PointF), view As Object,
                                 add As Boolean, subtract As Boolean, Optional doubleClick As Boolean = False,
                                 Optional closeTolerance As Single = 8.0F)
        ' A double click with no region open is ignored, so it cannot start an empty polygon.
        If Not IsActive OrElse SelectionMode = GeometrySelectionMode.Pointer OrElse (doubleClick AndAlso _region.Count = 0) Then Return
        _LastError = ""
        If _region.Count = 0 OrElse Not Object.ReferenceEquals(_regionOwner, view) Then
            ClearRegion()
            _regionOwner = view
            _regionProjector = projector
            _regionAdd = add
            _regionSubtract = subtract
            _region.Add(point)
            _region.Add(point)
        ElseIf SelectionMode = GeometrySelectionMode.Polygon Then
            ' A double click, or a press close enough to the first point, closes the polygon
            ' instead of adding a vertex.
            If doubleClick OrElse CanCloseSelectionPolygon(point, view, closeTolerance) Then
                FinishSelectionPolygon(view)
                Return
            End If
            _region(_region.Count - 1) = point
            _region.Add(point)
        End If
        RaiseEvent Changed()
    End Sub
    Public Sub UpdateSelectionRegion(point As PointF, view As Object)
        If Not HasSelectionRegion(view) Then Return
        ' Within 8 pixels of the first point, the moving point snaps onto it, so the user sees
        ' when a click would close the polygon.
        If CanCloseSelectionPolygon(point, view, 8.0F) Then point = _region(0)
        _region(_region.Count - 1) = point
        RaiseEvent Changed()
    End Sub

    ''' <summary> Indica si el último vértice puede coincidir con el primero sin ignorar segmentos. </summary>
    Public Function CanCloseSelectionPolygon(point As PointF, view As Object, Optional tolerance As Single = 8) As Boolean
        ' At least four points are needed: three fixed vertices plus the moving one. Validity is
        ' checked without the moving point. Example: region [A, B, C, moving] tests [A, B, C].
        If Not HasSelectionRegion(view) OrElse SelectionMode <> GeometrySelectionMode.Polygon OrElse _region.Count < 4 Then Return False
        Dim dx = CDbl(point.X) - _region(0).X, dy = CDbl(point.Y) - _region(0).Y
        Return dx * dx + dy * dy <= CDbl(tolerance) * CDbl(tolerance) AndAlso
            GeometrySelectionRegion.Valid(_region.Take(_region.Count - 1).ToArray())
    End Function

    Public Function SelectionRegionPoints(view As Object) As PointF()
        If Not HasSelectionRegion(view) Then Return Array.Empty(Of PointF)()
        If SelectionMode = GeometrySelectionMode.Rectangle Then
            Dim a = _region(0), b = _region(1)
            ' The two stored corners are expanded into four corners in drawing order, whichever
            ' direction the rectangle was dragged.
            Return New PointF() {a, New PointF(b.X, a.Y), b, New PointF(a.X, b.Y)}
        End If
        Return _region.ToArray()
    End Function
    Public Function IsCrossingSelection(view As Object) As Boolean
        ' True whenever this view owns a region. FinishSelectionRectangle reads it before
        ' clearing, so rectangles select in crossing mode, while FinishSelectionPolygon passes
        ' False.
        Return HasSelectionRegion(view)
    End Function
    Public Sub FinishSelectionRectangle(point As PointF, view As Object)
        If Not IsSelectingRectangle(view) Then Return
        _region(1) = point
        Dim rectangle = SelectionRegionPoints(view)
        Dim crossing = IsCrossingSelection(view)
        ' Projector, modifiers and first corner are copied before ClearRegion wipes them, because
        ' the selection below still needs them.
        Dim projector = _regionProjector
        Dim add = _regionAdd
        Dim subtract = _regionSubtract
        Dim first = _region(0)
        ClearRegion()
        ' A press and release less than 3 pixels apart on both axes counts as a click. The element
        ' under the point is selected, and a click on empty space without modifiers clears the
        ' selection.
        If Math.Abs(point.X - first.X) < 3 AndAlso Math.Abs(point.Y - first.Y) < 3 Then
            Dim index = HitTest(point, projector)
            If index >= 0 Then
                SelectElement(index, add, subtract)
            ElseIf Not add AndAlso Not subtract Then
                _selected.Clear()
            End If
        Else
            SelectRegion(rectangle, projector, crossing, add, subtract)
        End If
        RaiseEvent Changed()
    End Sub

    Public Function FinishSelectionPolygon(view As Object) As Boolean
        If Not HasSelectionRegion(view) OrElse SelectionMode <> GeometrySelectionMode.Polygon Then Return False
        Dim polygon As New List(Of PointF)
        ' The moving point is dropped and consecutive duplicates are removed. A double click that
        ' added the same point twice therefore does not create a zero-length edge.
        For Each point In _region.Take(_region.Count - 1)
            If polygon.Count = 0 OrElse Not polygon.Last().Equals(point) Then polygon.Add(point)
        Next
        If Not GeometrySelectionRegion.Valid(polygon.ToArray()) Then Return False
        Dim projector = _regionProjector, add = _regionAdd, subtract = _regionSubtract
        ClearRegion()
        SelectRegion(polygon.ToArray(), projector, False, add, subtract)
        Return True
    End Function
    ''' <summary>
    ''' Replaces the selection unless add or subtract is set. With subtract, matching elements are
    ''' removed instead of added. Faces pass True to the matcher, and every other kind passes False.
    ''' </summary>
    Public Sub SelectRegion(region As PointF(), projector As Func(Of Point3D, PointF),
                            crossing As Boolean, Optional add As Boolean = False,
                            Optional subtract As Boolean = False)
        If Not IsActive OrElse Not GeometrySelectionRegion.Valid(region) Then Return
        If Not add AndAlso Not subtract Then _selected.Clear()
        For index = 0 To _elements.Count - 1
            If GeometrySelectionRegion.Matches(
                    region,
                    _elements(index).Points.Select(projector).ToArray(),
                    _kind = GeometryElementKind.Face) Then
                If subtract Then
                    _selected.Remove(index)
                Else
                    _selected.Add(index)
                End If
            End If
        Next
        RaiseEvent Changed()
    End Sub
    Public ReadOnly Property DragReference As Point3D?
        Get
            ' The reference point is reported at its snap target when one exists, otherwise
            ' shifted by the current delta. Outside a drag it is Nothing.
            If Not _dragging OrElse Not _dragReference.HasValue Then Return Nothing
            Return If(_dragSnapTarget.HasValue,
                      _dragSnapTarget,
                      Shift(_dragReference.Value, _delta))
        End Get
    End Property

    Public ReadOnly Property DragSnapTarget As Point3D?
        Get
            Return If(_dragging, _dragSnapTarget, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Starts an element drag from the given world point with a zero delta and no snap state. The
    ''' moving vertices are all points of the selected elements except group-bounds elements.
    ''' </summary>
    Private Sub BeginElementDrag(world As Point3D)
        _insertion = Nothing
        _dragStart = world
        _delta = New Point3D()
        _dragging = True
        _dragReference = Nothing
        _dragSnapTarget = Nothing
        _movingVertices = SelectedElements.
                Where(Function(e) Not e.IsGroupBounds).
                SelectMany(Function(e) e.Points).ToHashSet()
        ' A group drag with no moving vertices uses the press point itself, so snapping still has
        ' a reference to move.
        If IsEditingGroups AndAlso _movingVertices.Count = 0 Then
            _movingVertices.Add(world)
        End If
        CaptureDragConnections()
    End Sub
    ''' <summary>
    ''' Recomputes the raw delta from the world point, then picks as reference the moving vertex
    ''' whose moved screen position is closest to the mouse. It then asks the snap engine for a
    ''' target and, when one is found, replaces the delta so the reference lands exactly on it.
    ''' </summary>
    Public Sub UpdateDragWithSnapping(world As Point3D,
                                  mouse As PointF,
                                  project As Func(Of Point3D, PointF),
                                  tolerance As Double)
        If Not _dragging Then Return

        _delta = New Point3D(world.X - _dragStart.X,
                         world.Y - _dragStart.Y,
                         world.Z - _dragStart.Z)

        _dragReference = Nothing
        _dragSnapTarget = Nothing

        Dim bestDistance = Double.PositiveInfinity
        For Each moving In _movingVertices
            Dim moved = Shift(moving, _delta)
            Dim screen = project(moved)
            ' Vertices that project to a non-finite screen point, for example behind the camera,
            ' cannot become the reference.
            If Not IsFinite(screen.X) OrElse Not IsFinite(screen.Y) Then Continue For
            Dim distance = (CDbl(screen.X) - mouse.X) ^ 2 +
                         (CDbl(screen.Y) - mouse.Y) ^ 2
            If distance < bestDistance Then
                bestDistance = distance
                _dragReference = moving
            End If
        Next

        ' Without any reference vertex there is nothing to snap, so the raw delta stays.
        If Not _dragReference.HasValue Then
            RaiseEvent Changed()
            Return
        End If

        ' Created on first use and reused for later drags.
        If _editSnapEngine Is Nothing Then
            _editSnapEngine = New SnapEngine(_project)
        End If

        Dim snap = _editSnapEngine.FindSnap3D(
                      New System.Windows.Point(mouse.X, mouse.Y),
                      Function(p As Point3D) As System.Windows.Point
                          Dim v = project(p)
                          Return New System.Windows.Point(v.X, v.Y)
                      End Function,
                      tolerance,
                      Function(tipo As TipoEntidad, groupIndex As Integer, point As Point3D) As Boolean
                          ' The predicate is False for points of the dragged groups in group mode.
                          ' In element mode it is False only for moving vertices of the scope
                          ' group, so a dragged vertex is not offered as its own snap point.
                          If IsEditingGroups Then
                              Return Not _groupScope.Contains(New EntityRef With {
                            .Tipo = tipo,
                            .GroupIndex = groupIndex})
                          End If
                          Return tipo <> _scope.Value.Tipo OrElse
                              groupIndex <> _scope.Value.GroupIndex OrElse
                              Not _movingVertices.Contains(point)
                      End Function,
                      False,
                      If(IsEditingGroups,
                         _groupScope.ToHashSet(),
                         Nothing))

        ' Example: reference (1,1,0) snapping to (5,2,0) sets the delta to (4,1,0), whatever the
        ' mouse's own world offset was.
        If snap IsNot Nothing AndAlso snap.IsValid Then
            _dragSnapTarget = snap.WorldPoint
            Dim reference = _dragReference.Value
            _delta = New Point3D(snap.WorldPoint.X - reference.X,
                             snap.WorldPoint.Y - reference.Y,
                             snap.WorldPoint.Z - reference.Z)
        End If

        RaiseEvent Changed()
    End Sub

    Public ReadOnly Property LastError As String
        Get
            Return _LastError
        End Get
    End Property
    ''' <summary>
    ''' An empty string means the last operation raised no error. TrySetCoordinates reads this to
    ''' detect a refused move.
    ''' </summary>
    Private _LastError As String = ""
    ''' <summary>Proyecto sobre el que se edita.</summary>
    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' The single selected entity of a supported type. It is Nothing when zero or several entities
    ''' are selected.
    ''' </summary>
    Private _scope As EntityRef?
    ''' <summary>Entidades activas del panel de árbol que definen el borrador de edición.</summary>
    Private _groupScope() As EntityRef = Array.Empty(Of EntityRef)()
    ''' <summary>Última selección observada del panel de árbol.</summary>
    Private _treeSelection As New HashSet(Of EntityRef)
    ''' <summary>
    ''' Editable elements of the current scope and kind. Each element lists its points and the
    ''' indices of its sources in the project's full lists.
    ''' </summary>
    Private _elements As New List(Of GeometryEditElement)
    ''' <summary>
    ''' Indices into _elements. They are only meaningful until the next rebuild.
    ''' </summary>
    Private ReadOnly _selected As New HashSet(Of Integer)
    Private _kind As GeometryElementKind
    Private _action As GeometryEditAction
    ''' <summary>
    ''' World point of the press that started the drag. Every delta is measured from it.
    ''' </summary>
    Private _dragStart As Point3D
    Private _dragging As Boolean
    ''' <summary>Inserción en curso sobre un segmento.</summary>
    Private _insertion As GeometryInsertionHit
    ''' <summary>Vértices que se desplazan durante el arrastre.</summary>
    Private _movingVertices As New HashSet(Of Point3D)
    ''' <summary>Motor de snapping usado exclusivamente durante la edición geométrica.</summary>
    Private _editSnapEngine As SnapEngine
    ''' <summary>
    ''' Moving vertex chosen by snapping as the point that follows the mouse. The non-snapping
    ''' UpdateDrag clears it.
    ''' </summary>
    Private _dragReference As Point3D?
    Private _dragSnapTarget As Point3D?
    ''' <summary>Elementos conectados congelados durante el arrastre.</summary>
    Private _dragConnectionSources() As Integer = {}
    ''' <summary>
    ''' Offset applied to every moving vertex during the drag. After a snap it is snap target minus
    ''' reference.
    ''' </summary>
    Private _delta As Point3D
    Private _SelectionMode As GeometrySelectionMode = GeometrySelectionMode.Pointer
    ''' <summary>
    ''' Screen points of the selection region. The last entry is the moving rubber-band point.
    ''' </summary>
    Private ReadOnly _region As New List(Of PointF)
    Private _regionOwner As Object
    Private _regionProjector As Func(Of Point3D, PointF)
    Private _regionAdd As Boolean
    Private _regionSubtract As Boolean
    ''' <summary>
    ''' Raised after state changes so views redraw and refresh commands.
    ''' </summary>
    Public Event Changed()

    ''' <summary>Vértice que se está editando numéricamente.</summary>
    Private _coordinateVertexIndex As Integer = -1
    ''' <summary>
    ''' Set only on the temporary editor built by TrySetCoordinates.
    ''' </summary>
    Private _numericCoordinateEdit As Boolean

    Public ReadOnly Property Kind As GeometryElementKind
        Get
            Return _kind
        End Get
    End Property

    Public ReadOnly Property Action As GeometryEditAction
        Get
            Return _action
        End Get
    End Property

    Public ReadOnly Property HasScope As Boolean
        Get
            ' The scope counts only while its group still exists and is not deleted, hidden or
            ' inactive.
            If Not _scope.HasValue Then Return False
            Dim group = _project.GetGroup(_scope.Value.Tipo, _scope.Value.GroupIndex)
            Return group IsNot Nothing AndAlso Not group.Deleted AndAlso group.Visible AndAlso group.Active
        End Get
    End Property

    Public ReadOnly Property IsActive As Boolean
        Get
            ' Group mode is active while the captured draft could still be moved. Element mode
            ' needs a valid scope and a chosen kind.
            Return (IsEditingGroups AndAlso GeometryGroupOperations.CanEdit(_project, _groupScope, GeometryEditAction.Move)) OrElse
                (HasScope AndAlso _kind <> GeometryElementKind.None)
        End Get
    End Property

    Public ReadOnly Property IsDragging As Boolean
        Get
            Return _dragging
        End Get
    End Property

    Public ReadOnly Property SelectedCount As Integer
        Get
            ' An insertion drag counts as one selected vertex. Group mode counts the captured
            ' groups.
            If _dragging AndAlso _insertion IsNot Nothing Then Return 1
            Return If(IsEditingGroups, _groupScope.Length, _selected.Count)
        End Get
    End Property

    Public ReadOnly Property Elements As IReadOnlyList(Of GeometryEditElement)
        Get
            Return _elements
        End Get
    End Property

    Public ReadOnly Property SelectedElements As IEnumerable(Of GeometryEditElement)
        Get
            ' During an insertion the selection is reported as a synthetic element at the
            ' insertion point on its source segment.
            If _dragging AndAlso _insertion IsNot Nothing Then
                Return {New GeometryEditElement With {
                    .Points = New Point3D() {_insertion.Point},
                    .Sources = New Integer() {_insertion.Source}
                }}
            End If
            Return _selected.Select(Function(index) _elements(index)).ToArray()
        End Get
    End Property

    ''' <summary>
    ''' The reference vertex goes exactly to the snap target, avoiding rounding from adding the
    ''' delta. Every other point is shifted by the delta while dragging and left as is otherwise.
    ''' </summary>
    Public Function PreviewPoint(point As Point3D) As Point3D
        If _dragging AndAlso _dragSnapTarget.HasValue AndAlso
            _dragReference.HasValue AndAlso
            point.Equals(_dragReference.Value) Then
            Return _dragSnapTarget.Value
        End If

        Return If(_dragging, Shift(point, _delta), point)
    End Function

    Public Sub New(project As ProyectoGeom)
        Me.New(project, True)
    End Sub

    Private Sub New(project As ProyectoGeom, observeProject As Boolean)
        _project = project
        If observeProject Then
            ' A selection change refreshes the scope. A project modification also drops the
            ' region, stops the drag and clears the selection, because element indices may no
            ' longer match the rebuilt list.
            AddHandler project.SelectionChanged, Sub() RefreshScope()
            AddHandler project.ProyectoModificado, Sub()
                                                       ClearRegion()
                                                       _dragging = False
                                                       _selected.Clear()
                                                       RefreshScope()
                                                   End Sub
            RefreshScope()
        End If
    End Sub

    Private Sub RefreshScope()
        ' The tree selection is compared as a set, so the same entities in another order do not
        ' reset anything.
        Dim selection = _project.SelectedEntities.ToArray()
        ' A changed selection drops the group draft, any drag, the selection and the action.
        If Not _treeSelection.SetEquals(selection) Then
            _groupScope = Array.Empty(Of EntityRef)()
            _treeSelection = selection.ToHashSet()
            _dragging = False
            _selected.Clear()
            _action = GeometryEditAction.None
        End If
        ' A group draft is dropped once its selection can no longer be moved.
        If IsEditingGroups AndAlso Not CanEditGroups(GeometryEditAction.Move) Then
            _groupScope = Array.Empty(Of EntityRef)()
            _action = GeometryEditAction.None
        End If

        Dim newScope As EntityRef? = Nothing
        ' A scope exists only for exactly one selected entity whose type is supported.
        If selection.Length = 1 AndAlso IsSupportedType(selection(0).Tipo) Then
            newScope = selection(0)
        End If

        ' A different scope resets the region, selection, drag and action, because old indices
        ' refer to another group.
        If Not Nullable.Equals(_scope, newScope) Then
            ClearRegion()
            _scope = newScope
            _selected.Clear()
            _dragging = False
            _action = GeometryEditAction.None
        End If

        ' A kind that the new scope does not allow is dropped. Without a scope, CanEdit returns
        ' False, so the kind becomes None.
        If Not IsEditingGroups AndAlso Not CanEdit(_kind) Then
            _kind = GeometryElementKind.None
            _action = GeometryEditAction.None
        End If

        ' The element list is rebuilt on every refresh, even when nothing reset above.
        RebuildElements()
        RaiseEvent Changed()
    End Sub

    Private Shared Function IsSupportedType(tipo As TipoEntidad) As Boolean
        Return tipo = TipoEntidad.Nota OrElse
           tipo = TipoEntidad.Punto OrElse
           tipo = TipoEntidad.Linea OrElse
           tipo = TipoEntidad.Superficie OrElse
           tipo = TipoEntidad.Triangulo
    End Function
    ''' <summary>
    ''' Vertices work for every supported type. Edges exclude points and notes, continuous lines are
    ''' surface-only, and faces are triangle-only. Any other kind, or no scope, gives False.
    ''' </summary>
    Public Function CanEdit(kind As GeometryElementKind) As Boolean
        If Not HasScope Then Return False

        Select Case kind
            Case GeometryElementKind.Vertex
                Return True

            Case GeometryElementKind.Edge

                Return _scope.Value.Tipo <> TipoEntidad.Punto AndAlso
                   _scope.Value.Tipo <> TipoEntidad.Nota

            Case GeometryElementKind.ContinuousLine
                Return _scope.Value.Tipo = TipoEntidad.Superficie

            Case GeometryElementKind.Face
                Return _scope.Value.Tipo = TipoEntidad.Triangulo
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Choosing an element kind leaves group mode. A kind the scope does not allow falls back to
    ''' None.
    ''' </summary>
    Public Sub SetKind(kind As GeometryElementKind)
        _project.EntitySelection.Cancel()
        ClearRegion()
        _groupScope = Array.Empty(Of EntityRef)()
        _LastError = ""
        _kind = If(CanEdit(kind), kind, GeometryElementKind.None)
        _action = GeometryEditAction.None
        _dragging = False
        _selected.Clear()
        RebuildElements()
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' A non-None action switches back to the pointer tool. With no kind chosen, or while editing
    ''' groups, the action goes to the group draft instead.
    ''' </summary>
    Public Sub SetAction(action As GeometryEditAction)
        _project.EntitySelection.Cancel()
        ClearRegion()
        If action <> GeometryEditAction.None Then _SelectionMode = GeometrySelectionMode.Pointer
        _LastError = ""
        If _kind = GeometryElementKind.None OrElse IsEditingGroups Then
            SetGroupAction(action)
            Return
        End If
        If Not IsActive Then Return
        _dragging = False
        _action = action
        ' Delete with an existing selection takes effect at once. With nothing selected, it waits
        ' for clicks in PointerDown.
        If action = GeometryEditAction.Delete AndAlso _selected.Count > 0 Then DeleteSelected()
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Cancels one layer per call: first an open region, then a drag (its delta is discarded
    ''' without a command), and only then the whole editing mode.
    ''' </summary>
    Public Sub Cancel()
        If _region.Count > 0 Then
            ClearRegion()
        ElseIf _dragging Then
            _dragging = False
        Else
            _groupScope = Array.Empty(Of EntityRef)()
            _action = GeometryEditAction.None
            _kind = GeometryElementKind.None
            _selected.Clear()
            _elements.Clear()
        End If
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Returns the index of the element closest on screen within the tolerance, or -1. Ties within
    ''' 1e-6 pixels go to the element with the smaller depth.
    ''' </summary>
    Public Function HitTest(mouse As PointF,
                    project As Func(Of Point3D, PointF),
                    Optional tolerance As Double = 10,
                    Optional depth As Func(Of Point3D, Double) = Nothing,
                    Optional perspective As Boolean = False) As Integer
        Dim best = -1
        Dim bestDistance = tolerance
        Dim bestDepth = Double.PositiveInfinity

        For i = 0 To _elements.Count - 1
            Dim screenPoints = _elements(i).Points.Select(project).ToArray()
            ' Elements with any non-finite projected point are skipped entirely.
            If screenPoints.Any(Function(p) Not IsFinite(p.X) OrElse
                                       Not IsFinite(p.Y)) Then
                Continue For
            End If

            ' Average point depth is the default tie-break. For faces under the mouse it is
            ' refined below.
            Dim elementDepth = If(depth Is Nothing, 0.0,
                               _elements(i).Points.Average(depth))
            Dim distance As Double
            ' A single point is measured directly. Multi-point elements use the minimum distance
            ' to their consecutive screen segments.
            If screenPoints.Length = 1 Then
                distance = Math.Sqrt((screenPoints(0).X - mouse.X) ^ 2 +
                                  (screenPoints(0).Y - mouse.Y) ^ 2)
            Else
                distance = Double.PositiveInfinity
                For j = 0 To screenPoints.Length - 2
                    distance = Math.Min(distance,
                                    SegmentDistance(mouse,
                                                    screenPoints(j),
                                                    screenPoints(j + 1)))
                Next

                ' A face also gets its closing edge from the third point back to the first. The
                ' inside test uses the signs of three cross products: all positive or all negative
                ' means the mouse is inside, for either winding, and the distance becomes 0.
                If _kind = GeometryElementKind.Face Then
                    distance = Math.Min(distance,
                                     SegmentDistance(mouse,
                                                     screenPoints(2),
                                                     screenPoints(0)))
                    Dim signs = Enumerable.Range(0, 3).Select(
                    Function(j)
                        Return (screenPoints((j + 1) Mod 3).X - screenPoints(j).X) *
                               (mouse.Y - screenPoints(j).Y) -
                               (screenPoints((j + 1) Mod 3).Y - screenPoints(j).Y) *
                               (mouse.X - screenPoints(j).X)
                    End Function).ToArray()
                    If signs.All(Function(v) v > 0) OrElse
                       signs.All(Function(v) v < 0) Then
                        distance = 0
                        ' With depths available, the depth under the mouse is interpolated with
                        ' barycentric weights. wb is the sub-triangle area of (mouse, b, cc) over
                        ' the full area and weighs the first vertex, wc weighs the second, and the
                        ' remainder weighs the third.
                        If depth IsNot Nothing Then
                            Dim a = screenPoints(0), b = screenPoints(1), cc = screenPoints(2)
                            Dim area = (CDbl(b.X) - a.X) * (cc.Y - a.Y) -
                                       (CDbl(b.Y) - a.Y) * (cc.X - a.X)
                            Dim wb = ((CDbl(b.X) - mouse.X) * (cc.Y - mouse.Y) -
                                      (CDbl(b.Y) - mouse.Y) * (cc.X - mouse.X)) / area
                            Dim wc = ((CDbl(cc.X) - mouse.X) * (a.Y - mouse.Y) -
                                      (CDbl(cc.Y) - mouse.Y) * (a.X - mouse.X)) / area
                            Dim depths = _elements(i).Points.Select(depth).ToArray()
                            ' In perspective, 1/depth varies linearly on screen. Example: the
                            ' centroid with depths 1, 2 and 4 gives 1 / ((1 + 0.5 + 0.25) / 3) ≈
                            ' 1.71, against 2.33 linearly.
                            If perspective AndAlso depths.All(Function(z) z > 0) Then
                                elementDepth = 1 / (wb / depths(0) + wc / depths(1) +
                                                    (1 - wb - wc) / depths(2))
                            Else
                                elementDepth = wb * depths(0) + wc * depths(1) +
                                               (1 - wb - wc) * depths(2)
                            End If
                        End If
                    End If
                End If
            End If

            ' Strictly closer by more than 1e-6 wins. Otherwise an equal distance wins only with a
            ' smaller depth.
            If distance < bestDistance - 0.000001 OrElse
           (Math.Abs(distance - bestDistance) <= 0.000001 AndAlso
            elementDepth < bestDepth) Then
                best = i
                bestDistance = distance
                bestDepth = elementDepth
            End If
        Next

        Return best
    End Function

    Public Sub SelectElement(index As Integer,
                      Optional add As Boolean = False,
                      Optional subtract As Boolean = False)
        ' Out-of-range indices, including -1 from a missed HitTest, are ignored.
        If index < 0 OrElse index >= _elements.Count Then Return
        If subtract Then
            _selected.Remove(index)
        Else
            If Not add Then _selected.Clear()
            _selected.Add(index)
        End If
        RaiseEvent Changed()
    End Sub

    Public Sub PointerDown(index As Integer,
                    world As Point3D,
                    add As Boolean,
                    subtract As Boolean)
        If Not IsActive Then Return
        _LastError = ""
        If IsEditingGroups Then
            ' In group mode any press starts the draft drag when moving. Nothing is selected per
            ' element.
            If _action = GeometryEditAction.Move Then
                BeginElementDrag(world)
            End If
            RaiseEvent Changed()
            Return
        End If

        ' In move mode, pressing on empty space or on an already selected element drags the
        ' current selection as it is, without changing it.
        If _action = GeometryEditAction.Move AndAlso
       _selected.Count > 0 AndAlso
       Not add AndAlso
       Not subtract AndAlso
       (index < 0 OrElse _selected.Contains(index)) Then

            BeginElementDrag(world)
            RaiseEvent Changed()
            Return
        End If

        ' Outside that case, a press on empty space does nothing.
        If index < 0 Then Return

        SelectElement(index, add, subtract)

        ' Clicks with add or subtract only change the selection and never start a drag or delete.
        If add OrElse subtract Then Return

        ' In delete mode a plain click deletes the element it just selected.
        If _action = GeometryEditAction.Delete Then
            DeleteSelected()
            Return
        End If

        ' In move mode, a plain click on an unselected element selects it and starts dragging it
        ' in the same gesture.
        If _action = GeometryEditAction.Move Then
            BeginElementDrag(world)
            RaiseEvent Changed()
        End If
    End Sub
    Public Sub UpdateDrag(world As Point3D)
        If Not _dragging Then Return
        ' The plain drag clears snap state, so EndDrag commits the raw delta with no anchor.
        _dragReference = Nothing
        _dragSnapTarget = Nothing
        _delta = New Point3D(world.X - _dragStart.X, world.Y - _dragStart.Y, world.Z - _dragStart.Z)
        RaiseEvent Changed()
    End Sub
    Public Sub EndDrag()
        If Not _dragging Then Return
        ' The flag is cleared first. CommitInsertion and MoveSelected still read _delta,
        ' _dragReference and _dragSnapTarget, which keep their values.
        _dragging = False
        Dim insertion = _insertion
        _insertion = Nothing
        ' A zero delta means a click without movement, so no command is created.
        If _delta.X <> 0.0 OrElse _delta.Y <> 0.0 OrElse _delta.Z <> 0.0 Then
            If insertion IsNot Nothing Then
                CommitInsertion(insertion)
            Else
                MoveSelected(_delta, _dragReference, _dragSnapTarget)
            End If
        End If

        RaiseEvent Changed()
    End Sub
    Private Shared Function Shift(p As Point3D, delta As Point3D) As Point3D
        Return New Point3D(p.X + delta.X, p.Y + delta.Y, p.Z + delta.Z)
    End Function
    Private Shared Function SegmentDistance(p As PointF, a As PointF, b As PointF) As Double
        Dim dx = CDbl(b.X) - a.X, dy = CDbl(b.Y) - a.Y
        Dim length = dx * dx + dy * dy
        ' A zero-length segment measures the distance to its start point. Otherwise the projection
        ' is clamped to the segment.
        Dim t = If(length = 0, 0.0, Clamp(((p.X - a.X) * dx + (p.Y - a.Y) * dy) / length, 0.0, 1.0))
        Return Math.Sqrt((p.X - a.X - t * dx) ^ 2 + (p.Y - a.Y - t * dy) ^ 2)
    End Function
    ''' <summary>
    ''' First builds one raw element per source entity of the scope group, with its index in the
    ''' project's full list. It then regroups them according to the element kind.
    ''' </summary>
    Private Sub RebuildElements()
        _elements.Clear()
        If IsEditingGroups Then
            RebuildGroupElements()
            Return
        End If
        If Not IsActive Then Return

        Dim scope = _scope.Value
        Dim raw As New List(Of GeometryEditElement)
        Select Case scope.Tipo
            Case TipoEntidad.Nota
                Dim notes = _project.Notas.Notes.ToArray()
                For index = 0 To notes.Length - 1
                    Dim note = notes(index)
                    If note.GroupIndex = scope.GroupIndex Then raw.Add(New GeometryEditElement With {.Points = {note.Position}, .Sources = {index}})
                Next
            Case TipoEntidad.Punto
                Dim points = _project.Puntos.Points.ToArray()
                For index = 0 To points.Length - 1
                    Dim point = points(index)
                    If point.GroupIndex = scope.GroupIndex Then raw.Add(New GeometryEditElement With {.Points = {point.Position}, .Sources = {index}})
                Next
            Case TipoEntidad.Linea
                Dim lines = _project.Lineas.Segments.ToArray()
                For index = 0 To lines.Length - 1
                    Dim line = lines(index)
                    If line.GroupIndex = scope.GroupIndex Then raw.Add(New GeometryEditElement With {.Points = {line.StartPoint, line.EndPoint}, .Sources = {index}})
                Next
            Case TipoEntidad.Superficie
                Dim surfaces = _project.Superficies.Segments.ToArray()
                For index = 0 To surfaces.Length - 1
                    Dim surface = surfaces(index)
                    If surface.GroupIndex = scope.GroupIndex Then raw.Add(New GeometryEditElement With {.Points = {surface.StartPoint, surface.EndPoint}, .Sources = {index}})
                Next
            Case TipoEntidad.Triangulo
                Dim triangles = _project.Triangulos.Triangles.ToArray()
                For index = 0 To triangles.Length - 1
                    Dim triangle = triangles(index)
                    ' Triangle corners are stored as vertex indices and resolved here to
                    ' positions.
                    If triangle.GroupIndex = scope.GroupIndex Then raw.Add(New GeometryEditElement With {.Points = {triangle.V0, triangle.V1, triangle.V2}.Select(Function(v) _project.Triangulos.Vertices(v).Position).ToArray(), .Sources = {index}})
                Next
        End Select

        ' Vertex kind merges elements by exact position. Example: two segments sharing (1,1,0)
        ' give one vertex element listing both segment indices, so moving it moves both ends.
        If _kind = GeometryElementKind.Vertex Then
            Dim byVertex As New Dictionary(Of Point3D, List(Of Integer))
            For Each element In raw
                For Each vertex In element.Points
                    If Not byVertex.ContainsKey(vertex) Then byVertex(vertex) = New List(Of Integer)
                    byVertex(vertex).AddRange(element.Sources)
                Next
            Next
            For Each vertex In byVertex
                _elements.Add(New GeometryEditElement With {.Points = {vertex.Key}, .Sources = vertex.Value.Distinct().ToArray()})
            Next
        ElseIf _kind = GeometryElementKind.Face Then
            ' Faces use the raw triangles directly, one element per triangle.
            _elements = raw
        ElseIf _kind = GeometryElementKind.Edge Then
            ' Triangles contribute three edges and segments one: the loop runs only for index 0,
            ' and the modulo picks point 1. The lookup tries both directions, so an edge shared by
            ' two triangles becomes one element listing both.
            Dim byEdge As New Dictionary(Of (Point3D, Point3D), GeometryEditElement)
            For Each element In raw
                For index = 0 To If(element.Points.Length = 3, 2, 0)
                    Dim source = element.Points(index)
                    Dim target = element.Points((index + 1) Mod element.Points.Length)
                    Dim edge As GeometryEditElement = Nothing
                    If Not byEdge.TryGetValue((source, target), edge) AndAlso
                       Not byEdge.TryGetValue((target, source), edge) Then
                        edge = New GeometryEditElement With {
                            .Points = {source, target},
                            .Sources = {}
                        }
                        byEdge((source, target)) = edge
                    End If
                    edge.Sources = edge.Sources.Concat(element.Sources).Distinct().ToArray()
                Next
            Next
            _elements = byEdge.Values.ToList()
        ElseIf _kind = GeometryElementKind.ContinuousLine Then
            ' Endpoints are indexed by position and segment Id, so only segments with the same Id
            ' chain into one continuous line.
            Dim byEndpoint As New Dictionary(Of (Point3D, Integer), List(Of Integer))
            For index = 0 To raw.Count - 1
                Dim id = _project.Superficies.Segments(raw(index).Sources(0)).Id
                For Each point In raw(index).Points
                    If Not byEndpoint.ContainsKey((point, id)) Then
                        byEndpoint((point, id)) = New List(Of Integer)
                    End If
                    byEndpoint((point, id)).Add(index)
                Next
            Next
            Dim groups As New HashSet(Of Integer)(Enumerable.Range(0, raw.Count))
            ' Takes any unvisited segment and grows it, first at its end and then at its start.
            ' Growth continues while the current endpoint is shared by exactly two same-Id
            ' segments and exactly one of them is unvisited. Junctions, free ends and closed loops
            ' stop it. Example: A(P0-P1), B(P1-P2), C(P2-P3) started at B give points P0, P1, P2,
            ' P3.
            Do While groups.Count > 0
                Dim first = groups.First()
                Dim members As New List(Of Integer) From {first}
                groups.Remove(first)
                Dim points As New List(Of Point3D)(raw(first).Points)
                For Each atEnd In {True, False}
                    Do
                        Dim cursor = If(atEnd, points.Last(), points.First())
                        Dim id = _project.Superficies.Segments(raw(first).Sources(0)).Id
                        Dim neigh = byEndpoint((cursor, id))
                        If neigh.Count <> 2 Then Exit Do
                        Dim remaining = neigh.Where(Function(n) groups.Contains(n)).ToArray()
                        If remaining.Length <> 1 Then Exit Do
                        Dim next_index = remaining(0)
                        Dim next_element = raw(next_index)
                        Dim other = If(next_element.Points(0).Equals(cursor), next_element.Points(1), next_element.Points(0))
                        If atEnd Then points.Add(other) Else points.Insert(0, other)
                        members.Add(next_index)
                        groups.Remove(next_index)
                    Loop
                Next
                _elements.Add(New GeometryEditElement With {
                    .Points = points.ToArray(),
                    .Sources = members.SelectMany(Function(x) raw(x).Sources).ToArray()
                })
            Loop
        End If
    End Sub
    Public Sub MoveSelected(delta As Point3D,
                 Optional anchor As Point3D? = Nothing,
                 Optional target As Point3D? = Nothing)
        ' A zero delta creates no command.
        If delta.X = 0.0 AndAlso delta.Y = 0.0 AndAlso delta.Z = 0.0 Then Return
        ApplyEdit(False, delta, anchor, target)
    End Sub
    Public Sub DeleteSelected()
        ApplyEdit(True, New Point3D(), Nothing, Nothing)
    End Sub
    Public Function TryDeleteSelectionFromKeyboard() As Boolean
        ' Refused during a drag or while a region is open, so the key cannot interfere with them.
        If _dragging OrElse _region.Count > 0 Then Return False
        ' Group deletion checks the tree selection. Element deletion needs an active editor and at
        ' least one selected element.
        If _kind = GeometryElementKind.None OrElse IsEditingGroups Then
            If Not CanEditGroups(GeometryEditAction.Delete) Then Return False
        ElseIf Not IsActive OrElse _selected.Count = 0 Then
            Return False
        End If
        SetAction(GeometryEditAction.Delete)
        Return True
    End Function
    ''' <summary>Indica si el menú contextual del editor geométrico puede abrirse.</summary>
    Public ReadOnly Property CanOpenSelectionMenu As Boolean
        Get
            Return IsActive AndAlso Not IsEditingGroups AndAlso Not _dragging AndAlso
                   _region.Count = 0 AndAlso _selected.Count > 0
        End Get
    End Property
    ''' <summary>Indica si pueden invertirse las caras seleccionadas.</summary>
    Public ReadOnly Property CanInvertSelectedFaces As Boolean
        Get
            Return CanOpenSelectionMenu AndAlso _kind = GeometryElementKind.Face AndAlso
                   _scope.Value.Tipo = TipoEntidad.Triangulo
        End Get
    End Property
    ''' <summary>Invierte el orden de vértices de los triángulos seleccionados.</summary>
    Public Sub InvertSelectedFaces()
        ' Swapping V1 and V2 reverses the winding, which flips the facing of each selected
        ' triangle.
        If Not CanInvertSelectedFaces Then Return
        Dim changed = SelectedElements.SelectMany(Function(e) e.Sources).ToHashSet()
        Dim beforeTriangles = _project.Triangulos.Triangles.ToArray()
        Dim afterTriangles = beforeTriangles.ToArray()
        For Each index In changed
            Dim triangle = afterTriangles(index)
            Dim previousV1 = triangle.V1
            triangle.V1 = triangle.V2
            triangle.V2 = previousV1
            afterTriangles(index) = triangle
        Next

        ' Render colours are recomputed only for the changed triangles. A temporary manager shares
        ' the project's vertex list and holds those triangles in a single group, and the resulting
        ' colours are copied back in the same order.
        Dim ordered As New TriangleManager With {.Vertices = _project.Triangulos.Vertices}
        ordered.Groups.Add(New TriangleGroup())
        Dim changedIndices = changed.ToArray()
        For Each index In changedIndices
            Dim triangle = afterTriangles(index)
            triangle.GroupIndex = 0
            ordered.Triangles.Add(triangle)
        Next
        ordered.UpdateRenderColorsFromSun(220.0, 50.0, 0.6, True)
        For index = 0 To changedIndices.Length - 1
            Dim triangle = afterTriangles(changedIndices(index))
            triangle.RenderColorArgb = ordered.Triangles(index).RenderColorArgb
            afterTriangles(changedIndices(index)) = triangle
        Next

        _LastError = ""
        Dim command As New Clipping.ClipTrianglesCommand(
            _project, _project.Triangulos.Vertices, beforeTriangles,
            _project.Triangulos.Vertices, afterTriangles, LocalizationService.T("MainWindow", "Edit.InvertFaces"))
        _project.EjecutarComando(command)

        ' Elements built from the changed triangles are re-added to the selection, so the faces
        ' stay selected after the command.
        For index = 0 To _elements.Count - 1
            If _elements(index).Sources.Any(Function(source) changed.Contains(source)) Then
                _selected.Add(index)
            End If
        Next
        RaiseEvent Changed()
    End Sub
    Private Sub ApplyEdit(delete As Boolean,
                     delta As Point3D,
                     Optional anchor As Point3D? = Nothing,
                     Optional target As Point3D? = Nothing)
        ' Group mode hands deletion to SetGroupAction and moves to MoveGroups, bypassing the
        ' element rules below.
        If IsEditingGroups Then
            If delete Then
                SetGroupAction(GeometryEditAction.Delete)
            Else
                MoveGroups(delta, anchor, target)
            End If
            Return
        End If
        ' Requires an active editor, a selection and a finite delta. Otherwise nothing happens and
        ' no error is reported.
        If Not IsActive OrElse _selected.Count = 0 OrElse
       Not IsFinite(delta.X) OrElse
       Not IsFinite(delta.Y) OrElse
       Not IsFinite(delta.Z) Then Return
        Dim vertexGroup = _scope.Value.GroupIndex
        Dim selectedItems = SelectedElements.ToArray()
        Dim selectedIndices = _selected.ToArray()
        ' Points and sources of the selected elements are gathered into sets, so they can be
        ' checked quickly for every project entity below.
        Dim vertexContext = New With {
            .anchor = anchor,
            .target = target,
            .delta = delta,
            .delete = delete,
            .selected_points = selectedItems.SelectMany(Function(e) e.Points).ToHashSet(),
            .selected_sources = selectedItems.SelectMany(Function(e) e.Sources).ToHashSet(),
            .group = vertexGroup
        }
        ' The anchor goes exactly to the target, and every other point is shifted by the delta,
        ' matching PreviewPoint during the drag.
        Dim preview = Function(point As Point3D) As Point3D
                          Return If(vertexContext.anchor.HasValue AndAlso
                                    vertexContext.target.HasValue AndAlso
                                    point.Equals(vertexContext.anchor.Value),
                             vertexContext.target.Value,
                             Shift(point, vertexContext.delta))
                      End Function
        Dim name = LocalizationService.T("MainWindow", If(vertexContext.delete, "Edit.Delete", "Edit.Move"))
        If _numericCoordinateEdit Then name = DynamicInformationWindow.T("EditCoordinates")
        Dim command As IEditCommand = Nothing
        Select Case _scope.Value.Tipo
            ' Notes and points are edited by source index. Deletion drops the entry, moving
            ' applies the preview to its position, and all other entries are kept unchanged.
            Case TipoEntidad.Nota
                Dim before = _project.Notas.Notes.ToArray()
                Dim after As New List(Of NoteEntity)
                For index = 0 To before.Length - 1
                    Dim note = before(index)
                    If vertexContext.selected_sources.Contains(index) Then
                        If vertexContext.delete Then Continue For
                        note.Position = preview(note.Position)
                    End If
                    after.Add(note)
                Next
                command = New Clipping.ClipNotesCommand(_project, before, after, name)
            Case TipoEntidad.Punto
                Dim before = _project.Puntos.Points.ToArray()
                Dim after As New List(Of PointEntity)
                For index = 0 To before.Length - 1
                    Dim point = before(index)
                    If vertexContext.selected_sources.Contains(index) Then
                        If vertexContext.delete Then Continue For
                        point.Position = preview(point.Position)
                    End If
                    after.Add(point)
                Next
                command = New Clipping.ClipPointsCommand(_project, before, after, name)
            Case TipoEntidad.Linea
                Dim before = _project.Lineas.Segments.ToArray()
                ' Non-vertex deletion removes the selected source segments directly.
                Dim after = before.
                    Where(Function(segment, index) Not vertexContext.delete OrElse
                                                   Not vertexContext.selected_sources.Contains(index)).ToList()
                ' Vertex deletion instead removes every scope-group segment touching each selected
                ' point and joins the two neighbours where possible.
                If vertexContext.delete AndAlso _kind = GeometryElementKind.Vertex Then
                    after = RemoveVertices(before.ToList(),
                                           vertexContext.selected_points,
                                           Function(segment) segment.StartPoint,
                                           Function(segment) segment.EndPoint,
                                           Function(segment, start, finish)
                                               segment.StartPoint = start
                                               segment.EndPoint = finish
                                               Return segment
                                           End Function,
                                           Function(segment) segment.GroupIndex = vertexContext.group,
                                           Function(a, b) True)
                ElseIf Not vertexContext.delete Then
                    ' Moves match by position, so every scope-group endpoint equal to a selected
                    ' point moves, and coincident endpoints stay connected.
                    after = after.Select(Function(s)
                                             If s.GroupIndex = vertexContext.group Then
                                                 If vertexContext.selected_points.Contains(s.StartPoint) Then _
                                                    s.StartPoint = preview(s.StartPoint)
                                                 If vertexContext.selected_points.Contains(s.EndPoint) Then _
                                                    s.EndPoint = preview(s.EndPoint)
                                             End If
                                             Return s
                                         End Function).ToList()
                End If
                ' A move that makes any scope-group segment zero-length is refused without a
                ' command.
                If after.Any(Function(s) s.GroupIndex = vertexContext.group AndAlso
                             s.StartPoint.Equals(s.EndPoint)) Then
                    RejectMove()
                    Return
                End If
                Dim close = _project.Lineas.Groups(vertexContext.group).Closed
                Dim groupSegments = after.Where(
                    Function(s) s.GroupIndex = vertexContext.group).ToArray()
                ' A closed group counts as a closed drawing when it has at least three segments
                ' and each endpoint position occurs exactly twice. Example: a triangle outline of
                ' three segments qualifies.
                Dim closedDrawing =
                    close AndAlso groupSegments.Length >= 3 AndAlso
                    groupSegments.SelectMany(
                        Function(s) {s.StartPoint, s.EndPoint}).
                    GroupBy(Function(v) v).All(Function(g) g.Count() = 2)
                ' A numeric coordinate edit may not turn a closed group into an open figure.
                If _numericCoordinateEdit AndAlso close AndAlso Not closedDrawing Then
                    RejectMove()
                    Return
                End If
                ' Sorting by group index returns bridge segments added at the end by
                ' RemoveVertices to their group's place. OrderBy is stable, so the order within a
                ' group is kept.
                command = New ElementLineEditCommand(_project,
                    New Clipping.ClipLinesCommand(_project, before,
                        after.OrderBy(Function(s) s.GroupIndex), name),
                    vertexContext.group, close, closedDrawing, name)
            Case TipoEntidad.Superficie
                Dim before = _project.Superficies.Segments.ToArray()
                Dim after = before.
                    Where(Function(segment, index) Not vertexContext.delete OrElse
                                                   Not vertexContext.selected_sources.Contains(index)).ToList()
                If vertexContext.delete AndAlso _kind = GeometryElementKind.Vertex Then
                    after = RemoveVertices(before.ToList(),
                                           vertexContext.selected_points,
                                           Function(segment) segment.StartPoint,
                                           Function(segment) segment.EndPoint,
                                           Function(segment, start, finish)
                                               segment.StartPoint = start
                                               segment.EndPoint = finish
                                               Return segment
                                           End Function,
                                           Function(segment) segment.GroupIndex = vertexContext.group,
                                           Function(a, b) a.Id = b.Id)
                ElseIf Not vertexContext.delete Then
                    after = after.Select(Function(s)
                                             If s.GroupIndex = vertexContext.group Then
                                                 If vertexContext.selected_points.Contains(s.StartPoint) Then _
                                                    s.StartPoint = preview(s.StartPoint)
                                                 If vertexContext.selected_points.Contains(s.EndPoint) Then _
                                                    s.EndPoint = preview(s.EndPoint)
                                             End If
                                             Return s
                                         End Function).ToList()
                End If
                If after.Any(Function(s) s.GroupIndex = vertexContext.group AndAlso
                             s.StartPoint.Equals(s.EndPoint)) Then
                    RejectMove()
                    Return
                End If
                command = New Clipping.ClipSurfacesCommand(_project, before,
                    after.OrderBy(Function(s) s.GroupIndex), name)
            ' Moved triangle vertices are appended as new vertices rather than overwritten.
            ' Triangles of other groups that share the old vertex therefore stay in place, and the
            ' map makes one new copy per old vertex for all scope-group triangles that use it.
            Case TipoEntidad.Triangulo
                Dim oldPoints = _project.Triangulos.Vertices.ToArray()
                Dim oldTriangles = _project.Triangulos.Triangles.ToArray()
                Dim newPoints = oldPoints.ToList()
                Dim newTriangles As New List(Of Triangle)
                Dim pointMap As New Dictionary(Of Integer, Integer)
                For index = 0 To oldTriangles.Length - 1
                    Dim triangle = oldTriangles(index)
                    ' Deleting removes the selected triangles by source index. For the vertex kind
                    ' those are all triangles touching the vertex.
                    If vertexContext.delete AndAlso vertexContext.selected_sources.Contains(index) Then Continue For
                    If Not vertexContext.delete AndAlso triangle.GroupIndex = vertexContext.group Then
                        Dim indices = {triangle.V0, triangle.V1, triangle.V2}
                        For corner = 0 To 2
                            Dim vertex = indices(corner)
                            If vertexContext.selected_points.Contains(oldPoints(vertex).Position) AndAlso
                               (_coordinateVertexIndex < 0 OrElse vertex = _coordinateVertexIndex) Then
                                If Not pointMap.ContainsKey(vertex) Then
                                    Dim movedVertex = oldPoints(vertex)
                                    movedVertex.Position = preview(movedVertex.Position)
                                    pointMap(vertex) = newPoints.Count
                                    newPoints.Add(movedVertex)
                                End If
                                indices(corner) = pointMap(vertex)
                            End If
                        Next
                        triangle.V0 = indices(0)
                        triangle.V1 = indices(1)
                        triangle.V2 = indices(2)
                        ' Only triangles whose corner indices changed are checked. Untouched
                        ' triangles are kept as they are.
                        If triangle.V0 <> oldTriangles(index).V0 OrElse
                           triangle.V1 <> oldTriangles(index).V1 OrElse
                           triangle.V2 <> oldTriangles(index).V2 Then
                            If Not ValidTriangleMove(oldTriangles(index), triangle, oldPoints, newPoints) Then
                                RejectMove()
                                Return
                            End If
                        End If
                    End If
                    newTriangles.Add(triangle)
                Next
                command = New Clipping.ClipTrianglesCommand(_project, oldPoints, oldTriangles,
                                                            newPoints, newTriangles, name)
        End Select
        ' Nothing is executed if no branch produced a command.
        If command Is Nothing Then Return
        _project.EjecutarComando(command)
        ' After a move, each previously selected element is found again by its moved points: first
        ' at its old index, then anywhere in the list in forward or reversed order. This pairing
        ' relies on both arrays coming from the same unchanged selection set.
        If Not vertexContext.delete Then
            For index = 0 To selectedItems.Length - 1
                Dim movedPoints = selectedItems(index).Points.Select(preview).ToArray()
                Dim selectedIndex = selectedIndices(index)
                If selectedIndex >= _elements.Count OrElse
                   Not _elements(selectedIndex).Points.SequenceEqual(movedPoints) Then _
                    selectedIndex = _elements.FindIndex(
                        Function(element) element.Points.SequenceEqual(movedPoints) OrElse
                                          element.Points.Reverse().SequenceEqual(movedPoints))
                If selectedIndex >= 0 Then _selected.Add(selectedIndex)
            Next
            RaiseEvent Changed()
        End If
    End Sub
    Private Sub RejectMove()
        ' Sets the localized invalid-move message that TrySetCoordinates and the views read
        ' through LastError.
        _LastError = LocalizationService.T("MainWindow", "Edit.InvalidMove")
        RaiseEvent Changed()
    End Sub
    ''' <summary>
    ''' Processes each point in turn, on the list as modified by earlier points. All in-group
    ''' segments touching the point are removed. If exactly two were attached and may be joined, a
    ''' bridge between their far ends is added, built from the first segment's data. Example: A-P
    ''' and P-B with P deleted become A-B. A free end simply loses its segment, and a junction loses
    ''' all of its segments.
    ''' </summary>
    Private Shared Function RemoveVertices(Of T)(
    segments As List(Of T), points As HashSet(Of Point3D),
    start As Func(Of T, Point3D),
    finish As Func(Of T, Point3D),
    replace As Func(Of T, Point3D, Point3D, T),
    inGroup As Func(Of T, Boolean),
    canJoin As Func(Of T, T, Boolean)) As List(Of T)
        For Each point In points
            Dim attached = segments.Where(
            Function(s) inGroup(s) AndAlso (start(s).Equals(point) OrElse finish(s).Equals(point))).
            ToArray()
            segments.RemoveAll(
            Function(s) inGroup(s) AndAlso
                        (start(s).Equals(point) OrElse finish(s).Equals(point)))
            If attached.Length = 2 AndAlso canJoin(attached(0), attached(1)) Then
                Dim p = If(start(attached(0)).Equals(point),
                       finish(attached(0)), start(attached(0)))
                Dim q = If(start(attached(1)).Equals(point),
                       finish(attached(1)), start(attached(1)))
                ' If both far ends coincide, the bridge would be zero-length, so none is added.
                If Not p.Equals(q) Then segments.Add(replace(attached(0), p, q))
            End If
        Next
        Return segments
    End Function
    ''' <summary>
    ''' Compares cross-product normals before and after the move. The new triangle must be finite
    ''' and not degenerate (squared normal length above 1e-20), and it must face the same side as
    ''' before, with a positive dot product. Example: an old normal (0,0,1) against a new one
    ''' (0,0,-2) after dragging a vertex across the opposite edge is refused.
    ''' </summary>
    Private Shared Function ValidTriangleMove(old As Triangle, changed As Triangle, before() As TriVertex, after As List(Of TriVertex)) As Boolean
        Dim normal = Function(a As Point3D, b As Point3D, c As Point3D) As Point3D
                         Dim ux = b.X - a.X, uy = b.Y - a.Y, uz = b.Z - a.Z
                         Dim vx = c.X - a.X, vy = c.Y - a.Y, vz = c.Z - a.Z
                         Return New Point3D(uy * vz - uz * vy, uz * vx - ux * vz, ux * vy - uy * vx)
                     End Function
        Dim oldNormal = normal(before(old.V0).Position, before(old.V1).Position, before(old.V2).Position)
        Dim newNormal = normal(after(changed.V0).Position, after(changed.V1).Position, after(changed.V2).Position)
        Return IsFinite(newNormal.X) AndAlso IsFinite(newNormal.Y) AndAlso IsFinite(newNormal.Z) AndAlso
           newNormal.X * newNormal.X + newNormal.Y * newNormal.Y + newNormal.Z * newNormal.Z > 1.0E-20 AndAlso
           oldNormal.X * newNormal.X + oldNormal.Y * newNormal.Y + oldNormal.Z * newNormal.Z > 0.0
    End Function
End Class
