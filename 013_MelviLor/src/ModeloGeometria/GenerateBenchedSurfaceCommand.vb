' Writes a benched-surface result into the project as one undoable edit. The surface segments go
' into a new or reused surface group, the final polyline becomes a new line group, and any
' triangulation goes into a new or reused triangle group. All of these share one BenchedSurfaceId.
' The first Execute builds everything and stores before/after snapshots. Later Execute calls
' (redo) and Undo only replay those snapshots and flip Deleted flags. If the first Execute fails
' partway, it rolls the project back by truncating each collection to the counts taken on entry,
' then rethrows.
Imports GarmeRen

Namespace ModeloGeometria

    ''' <summary>Agrupa superficie, triangulacion y linea final para deshacer el cambio.</summary>
    Public NotInheritable Class GenerateBenchedSurfaceCommand
        Implements IEditCommand

        Private ReadOnly _project As ProyectoGeom
        Private ReadOnly _segments() As SurfaceSegment
        ''' <summary>
        ''' Copy of the result's final polyline. Execute turns it into line segments and a
        ''' continuity capture for the new line group.
        ''' </summary>
        Private ReadOnly _finalLine As GalvaRo.Earthworks.BenchedSurface.OrderedPolyline3D
        Private ReadOnly _surfaceName As String
        Private ReadOnly _lineName As String
        Private ReadOnly _description As String
        Private ReadOnly _color As Integer
        Private ReadOnly _lineType As Integer
        Private ReadOnly _lineWidth As Integer
        ''' <summary>
        ''' Stays Nothing until a first Execute completes. Execute and Undo test it to tell a redo
        ''' from a first run, and Undo does nothing while it is Nothing.
        ''' </summary>
        Private _surfaceGroup As SurfaceGroup
        Private _lineGroup As LineGroup
        ''' <summary>
        ''' Group indices are -1 until Execute assigns them, and are reset to -1 if the first
        ''' Execute fails.
        ''' </summary>
        Private _surfaceGroupIndex As Integer = -1
        Private _finalLineGroupIndex As Integer = -1

        ''' <summary>
        ''' A value of 0 or more means the edit merges into that existing group and restores it from
        ''' snapshots on undo. The default -1 means a new group is created and is only hidden on
        ''' undo.
        ''' </summary>
        Private ReadOnly _existingSurfaceIndex As Integer
        Private ReadOnly _existingTriangleIndex As Integer

        ' Datos de triangulacion
        Private ReadOnly _triangleVertices() As Point3D
        Private ReadOnly _triangles() As Triangle
        Private ReadOnly _triangleColor As Integer
        ''' <summary>
        ''' Colour, deleted flag and family id of the triangle group as they were before the edit.
        ''' Undo and the failure rollback restore these when an existing triangle group was reused.
        ''' </summary>
        Private _beforeTriangleColor As Integer

        Private _triangleGroup As TriangleGroup
        Private _triangleGroupIndex As Integer = -1
        ''' <summary>
        ''' Triangle lists of the group before and after the first Execute. Redo reapplies the after
        ''' list and undo reapplies the before list, so neither recomputes the mesh join.
        ''' </summary>
        Private _beforeTriangles() As Triangle
        Private _afterTriangles() As Triangle
        Private _triangleWasDeleted As Boolean

        ''' <summary>
        ''' Segment lists of the surface group before and after the merge, used the same way as the
        ''' triangle snapshots.
        ''' </summary>
        Private _beforeSurface() As SurfaceSegment
        Private _afterSurface() As SurfaceSegment
        Private _surfaceWasDeleted As Boolean

        ''' <summary>
        ''' Shared BenchedSurfaceId written to the surface, the final line and the triangle group.
        ''' </summary>
        Private _familyId As String
        Private _beforeSurfaceFamily As String
        Private _beforeTriangleFamily As String

        ' Linea sustituida por la nueva linea final: se oculta al ejecutar
        ' y se restaura su visibilidad al deshacer.
        Private ReadOnly _supersededLine As LineGroup
        ''' <summary>
        ''' Deleted state of the source line at construction time, so undo restores it exactly
        ''' rather than forcing it visible.
        ''' </summary>
        Private ReadOnly _supersededLineWasDeleted As Boolean

        ' En el caso de reemplazo, el histórico no añade la superficie (los
        ' segmentos se mutan vía ReplaceSegmentsOfGroup). La superficie se
        ' registra aparte en Execute y se revierte con ReplaceSegmentsOfGroup en Undo.
        Private _addedCommand As AddEntitiesCommand

        ''' <summary>
        ''' -1 when the result has no triangles, because then no triangle group is touched.
        ''' </summary>
        Public ReadOnly Property TriangleGroupIndex As Integer
            Get
                Return _triangleGroupIndex
            End Get
        End Property

        Public ReadOnly Property SurfaceGroupIndex As Integer
            Get
                Return _surfaceGroupIndex
            End Get
        End Property

        Public ReadOnly Property FinalLineGroupIndex As Integer
            Get
                Return _finalLineGroupIndex
            End Get
        End Property

        Public Sub New(project As ProyectoGeom,
                       result As GalvaRo.Earthworks.BenchedSurface.BenchedSurfaceResult,
                       sourceGroup As LineGroup,
                       surfaceName As String,
                       lineName As String,
                       description As String,
                       Optional existingSurfaceIndex As Integer = -1,
                       Optional existingTriangleIndex As Integer = -1,
                       Optional replaceSourceLine As Boolean = False)
            If project Is Nothing Then Throw New ArgumentNullException(NameOf(project))
            If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
            If sourceGroup Is Nothing Then Throw New ArgumentNullException(NameOf(sourceGroup))
            ' A closed final polyline needs at least 3 vertices and an open one at least 2 (one
            ' edge). For example, an open line with 1 vertex, or any result with no surface
            ' segments, is rejected before any state is stored.
            If result.FinalPolyline.Count < If(result.FinalPolyline.IsClosed, 3, 2) OrElse result.SurfaceSegments.Count = 0 Then
                Throw New ArgumentException("Resultado geométrico incompleto.")
            End If

            ' When the source line is being replaced, it is remembered so Execute can hide it and
            ' Undo can put its old visibility back.
            If replaceSourceLine Then
                _supersededLine = sourceGroup
                _supersededLineWasDeleted = sourceGroup.Deleted
            End If

            _project = project
            ' ToArray copies the result's lists, so later changes to those lists do not alter what
            ' Execute applies.
            _segments = result.SurfaceSegments.ToArray()
            _finalLine = result.FinalPolyline.Clone()
            _surfaceName = surfaceName
            _lineName = lineName
            _description = description
            ' Colour, line type and width come from the source line. They are applied to new
            ' groups, every added segment and the final line.
            _color = sourceGroup.ColorArgb
            _lineType = sourceGroup.LineType
            _lineWidth = sourceGroup.LineWidth

            _existingSurfaceIndex = existingSurfaceIndex
            _existingTriangleIndex = existingTriangleIndex

            ' La triangulacion se aplica en Execute.
            _triangleVertices = result.TriangleVertices.ToArray()
            _triangles = result.Triangles.ToArray()
            _triangleColor = result.TriangleColorArgb
        End Sub

        Public ReadOnly Property Description As String Implements IEditCommand.Description
            Get
                Return _description
            End Get
        End Property

        Public Sub Execute() Implements IEditCommand.Execute
            If _surfaceGroup IsNot Nothing Then
                ' Rehacer: se vuelven a aplicar los grupos añadidos y los
                ' segmentos y triangulos ya calculados.
                _addedCommand?.Execute()
                If _existingSurfaceIndex >= 0 Then
                    ' Only a reused surface group needs its segments rewritten on redo. A new
                    ' group keeps its segments, and only its Deleted flag was flipped by Undo.
                    _project.Superficies.ReplaceSegmentsOfGroup(SurfaceGroupIndex, _afterSurface)
                End If
                _surfaceGroup.Deleted = False
                _surfaceGroup.BenchedSurfaceId = _familyId
                _lineGroup.Deleted = False
                ' GUI: al restaurar la línea final, se oculta la línea sustituida
                If _supersededLine IsNot Nothing Then
                    _supersededLine.Deleted = True
                End If
                If _triangleGroup IsNot Nothing Then
                    If _existingTriangleIndex >= 0 Then
                        _project.Triangulos.ReplaceTrianglesOfGroup(TriangleGroupIndex, _afterTriangles)
                    End If
                    _triangleGroup.Deleted = False
                    _triangleGroup.ColorArgb = _triangleColor
                    _triangleGroup.BenchedSurfaceId = _familyId
                End If
                Return
            End If

            ' Counts taken before any change. The Catch block truncates each collection back to
            ' these sizes, discarding everything appended by a failed first run.
            Dim surfaceCount As Integer = _project.Superficies.Groups.Count
            Dim surfaceSegmentCount As Integer = _project.Superficies.Segments.Count
            Dim lineCount As Integer = _project.Lineas.Groups.Count
            Dim lineSegmentCount As Integer = _project.Lineas.Segments.Count
            Dim drawItemCount As Integer = _project.DrawItemCount
            Dim triangleGroupCount As Integer = _project.Triangulos.Groups.Count
            Dim triangleCount As Integer = _project.Triangulos.Triangles.Count
            Dim triangleVertexCount As Integer = _project.Triangulos.Vertices.Count

            Try
                ' Superficie existente: reutilizar grupo
                _surfaceGroupIndex = If(_existingSurfaceIndex >= 0, _existingSurfaceIndex, _project.Superficies.AddGroup(_surfaceName, 0L))
                Dim surfaceGroup As SurfaceGroup = _project.Superficies.Groups(SurfaceGroupIndex)
                _beforeSurfaceFamily = surfaceGroup.BenchedSurfaceId

                ' Family id already on the reused triangle group, if any. It is the fallback when
                ' the surface group has none.
                Dim beforeTriFamily As String = If(_existingTriangleIndex >= 0, _project.Triangulos.Groups(_existingTriangleIndex).BenchedSurfaceId, "")

                ' Precedence for the family id: the surface group's existing id, then the reused
                ' triangle group's id, and a fresh GUID only when both are empty. This keeps later
                ' edits of the same family under one id.
                _familyId = If(Not String.IsNullOrEmpty(surfaceGroup.BenchedSurfaceId), surfaceGroup.BenchedSurfaceId,
                               If(Not String.IsNullOrEmpty(beforeTriFamily), beforeTriFamily, Guid.NewGuid().ToString("D")))

                surfaceGroup.BenchedSurfaceId = _familyId
                ' Read before the group is forced visible below, so undo and rollback can restore
                ' the old value.
                _surfaceWasDeleted = surfaceGroup.Deleted
                ' Style is set only on a newly created group. A reused group keeps its own colour,
                ' line type and section flag.
                If _existingSurfaceIndex < 0 Then
                    surfaceGroup.ColorArgb = _color
                    surfaceGroup.LineType = _lineType
                    surfaceGroup.LineWidth = _lineWidth
                    surfaceGroup.IsSection = False
                End If
                _beforeSurface = _project.Superficies.GetSegmentsOfGroup(SurfaceGroupIndex).ToArray()
                ' A reused group that was deleted contributes no old segments, so the merged list
                ' then holds only the new ones.
                Dim beforeSurfaceSource() As SurfaceSegment = If(surfaceGroup.Deleted,
                                                                 Array.Empty(Of SurfaceSegment)(),
                                                                 _beforeSurface)
                Dim afterSurfaceSegments As New List(Of SurfaceSegment)(beforeSurfaceSource)
                ' Each old edge is stored in both directions, so a new segment matching an old one
                ' in reverse order is still found.
                Dim existingBoundary As New HashSet(Of (Point3D, Point3D))()
                Dim newSegmentOffset As Integer
                Dim finalLineGroup As LineGroup
                Dim triangleGroup As TriangleGroup
                Dim addedGroups As List(Of IEntityGroup)

                For Each oldSegment As SurfaceSegment In beforeSurfaceSource
                    existingBoundary.Add((oldSegment.StartPoint, oldSegment.EndPoint))
                    existingBoundary.Add((oldSegment.EndPoint, oldSegment.StartPoint))
                Next

                ' New segment Ids are shifted past the largest existing Id. For example, with old
                ' Ids 0 to 4 the offset is 5, so an incoming Id 2 becomes 7; Ids below 0 are left
                ' unchanged.
                newSegmentOffset = If(beforeSurfaceSource.Length > 0,
                                      beforeSurfaceSource.Max(Function(s As SurfaceSegment) s.Id) + 1,
                                      0)

                For Each segment As SurfaceSegment In _segments
                    ' When merging into an existing surface, incoming segments with Id 0 that lie
                    ' exactly on an old edge are dropped to avoid duplicate boundary edges.
                    If _existingSurfaceIndex >= 0 AndAlso
                       segment.Id = 0 AndAlso
                       existingBoundary.Contains((segment.StartPoint, segment.EndPoint)) Then
                        Continue For
                    End If

                    Dim newSegment As SurfaceSegment = segment
                    newSegment.ColorArgb = _color
                    newSegment.LineType = _lineType
                    newSegment.LineWidth = _lineWidth
                    If newSegment.Id >= 0 Then newSegment.Id += newSegmentOffset
                    afterSurfaceSegments.Add(newSegment)
                Next
                _afterSurface = afterSurfaceSegments.ToArray()
                _project.Superficies.ReplaceSegmentsOfGroup(SurfaceGroupIndex, _afterSurface)
                surfaceGroup.Deleted = False

                ' The final line always becomes a new group, even when the surface and triangle
                ' groups are reused.
                _finalLineGroupIndex = _project.Lineas.AddGroup(_lineName)
                finalLineGroup = _project.Lineas.Groups(FinalLineGroupIndex)
                finalLineGroup.ColorArgb = _color
                finalLineGroup.BenchedSurfaceId = _familyId
                finalLineGroup.BenchedContinuation = GalvaRo.Earthworks.BenchedSurface.BenchedSurfaceContinuity.Capture(_finalLine)
                finalLineGroup.LineType = _lineType
                finalLineGroup.LineWidth = _lineWidth
                finalLineGroup.Closed = _finalLine.IsClosed
                finalLineGroup.IsSection = False
                finalLineGroup.FillMode = LineFillStyle.None
                ' Each edge runs from vertex edge to vertex (edge + 1) Mod Count. With 4 vertices,
                ' edge 3 wraps back to vertex 0, which closes the ring when EdgeCount includes
                ' that last edge.
                For edge As Integer = 0 To _finalLine.EdgeCount - 1
                    _project.Lineas.AddSegmentToGroup(FinalLineGroupIndex,
                                                       New LineSegment() With {
                                                           .StartPoint = _finalLine.Vertices(edge),
                                                           .EndPoint = _finalLine.Vertices((edge + 1) Mod _finalLine.Count),
                                                           .ColorArgb = _color,
                                                           .LineType = _lineType,
                                                           .LineWidth = _lineWidth
                                                       })
                Next

                ' Also sets the triangle index and snapshots. Returns Nothing when the result has
                ' no triangles.
                triangleGroup = AppendTriangulation()

                _project.EnsureDrawItem(TipoEntidad.Superficie, SurfaceGroupIndex)
                _project.EnsureDrawItem(TipoEntidad.Linea, FinalLineGroupIndex)
                If triangleGroup IsNot Nothing Then _project.EnsureDrawItem(TipoEntidad.Triangulo, TriangleGroupIndex)

                ' These fields are assigned only after every step above has succeeded, so the redo
                ' branch and Undo act only on a completed execution.
                _surfaceGroup = surfaceGroup
                _lineGroup = finalLineGroup
                _triangleGroup = triangleGroup

                ' Only groups created here are handed to AddEntitiesCommand. Reused surface and
                ' triangle groups are restored from snapshots instead.
                addedGroups = New List(Of IEntityGroup) From {finalLineGroup}
                If _existingSurfaceIndex < 0 Then addedGroups.Add(surfaceGroup)
                If triangleGroup IsNot Nothing AndAlso _existingTriangleIndex < 0 Then
                    addedGroups.Add(triangleGroup)
                End If

                _addedCommand = New AddEntitiesCommand(_project, addedGroups, _description)
                ' Ocultar la línea sustituida
                If _supersededLine IsNot Nothing Then _supersededLine.Deleted = True
            Catch
                ' Restores a reused triangle group only if AppendTriangulation got far enough to
                ' snapshot it.
                If _existingTriangleIndex >= 0 AndAlso _beforeTriangles IsNot Nothing Then
                    _project.Triangulos.ReplaceTrianglesOfGroup(_existingTriangleIndex, _beforeTriangles)
                    _project.Triangulos.Groups(_existingTriangleIndex).Deleted = _triangleWasDeleted
                    _project.Triangulos.Groups(_existingTriangleIndex).ColorArgb = _beforeTriangleColor
                    _project.Triangulos.Groups(_existingTriangleIndex).BenchedSurfaceId = _beforeTriangleFamily
                End If
                ' Truncating to the saved counts removes vertices, triangles, segments, groups and
                ' draw items appended during the failed run.
                _project.Triangulos.Triangles.RemoveRange(triangleCount, _project.Triangulos.Triangles.Count - triangleCount)
                _project.Triangulos.Vertices.RemoveRange(triangleVertexCount, _project.Triangulos.Vertices.Count - triangleVertexCount)
                _project.Triangulos.Groups.RemoveRange(triangleGroupCount, _project.Triangulos.Groups.Count - triangleGroupCount)
                If _existingSurfaceIndex >= 0 AndAlso _beforeSurface IsNot Nothing Then
                    _project.Superficies.ReplaceSegmentsOfGroup(_existingSurfaceIndex, _beforeSurface)
                    _project.Superficies.Groups(_existingSurfaceIndex).Deleted = _surfaceWasDeleted
                    _project.Superficies.Groups(_existingSurfaceIndex).BenchedSurfaceId = _beforeSurfaceFamily
                End If

                _project.Superficies.Segments.RemoveRange(surfaceSegmentCount, _project.Superficies.Segments.Count - surfaceSegmentCount)
                _project.Superficies.Groups.RemoveRange(surfaceCount, _project.Superficies.Groups.Count - surfaceCount)
                _project.Lineas.Segments.RemoveRange(lineSegmentCount, _project.Lineas.Segments.Count - lineSegmentCount)
                _project.Lineas.Groups.RemoveRange(lineCount, _project.Lineas.Groups.Count - lineCount)
                _project.RemoveDrawItemsFrom(drawItemCount)
                ' Indices go back to -1 and _surfaceGroup is still Nothing, so a later Execute
                ' starts again from the first-run path.
                _surfaceGroupIndex = -1
                _finalLineGroupIndex = -1
                _triangleGroupIndex = -1
                Throw
            End Try
        End Sub

        ''' <summary>Añade la triangulacion al grupo de triangulos, reutilizando los
        ''' vertices que coinciden con los ya existentes en el grupo.</summary>
        Private Function AppendTriangulation() As TriangleGroup
            ' No triangles means no triangle group is created or modified, and the triangle index
            ' stays -1.
            If _triangles.Length = 0 Then Return Nothing

            Dim manager As TriangleManager = _project.Triangulos
            _triangleGroupIndex = If(_existingTriangleIndex >= 0, _existingTriangleIndex, manager.AddGroup(_surfaceName & "_TRI"))
            Dim triangleGroup As TriangleGroup = manager.Groups(TriangleGroupIndex)
            ' Family id, deleted flag and colour are captured before being overwritten, for undo
            ' and rollback.
            _beforeTriangleFamily = triangleGroup.BenchedSurfaceId
            triangleGroup.BenchedSurfaceId = _familyId
            _triangleWasDeleted = triangleGroup.Deleted
            _beforeTriangleColor = triangleGroup.ColorArgb
            ' Smoothing and section defaults are set only on a newly created triangle group.
            If _existingTriangleIndex < 0 Then
                triangleGroup.IsSection = False
                triangleGroup.Suavizado = True
                triangleGroup.SmoothingMode = GarmeRen.TriangleSmoothingMode.Vertex
            End If

            _beforeTriangles = manager.GetTrianglesOfGroup(TriangleGroupIndex).ToArray()
            ' Si el grupo ya fue borrado, partimos de array vacio: _afterTriangles
            ' tendra solo los triangulos nuevos.
            Dim triangles As New List(Of Triangle)(If(triangleGroup.Deleted,
                Array.Empty(Of Triangle)(),
                _beforeTriangles))
            ' Maps a position to a manager vertex index for vertices already used by the group's
            ' triangles. If a position appears twice, the last index seen wins.
            Dim vertexIndexByPosition As New Dictionary(Of Point3D, Integer)()

            For Each existingTriangle As Triangle In triangles
                For Each vertexIndex As Integer In {existingTriangle.V0, existingTriangle.V1, existingTriangle.V2}
                    vertexIndexByPosition(manager.Vertices(vertexIndex).Position) = vertexIndex
                Next
            Next

            ' Translates each result vertex index into a manager vertex index. A position already
            ' used maps to the existing vertex; otherwise one vertex is added and registered. For
            ' example, if result vertex 3 lies where manager vertex 120 is, vertexMap(3) is 120
            ' and nothing is added.
            Dim vertexMap(_triangleVertices.Length - 1) As Integer
            For index As Integer = 0 To _triangleVertices.Length - 1
                Dim mappedIndex As Integer
                If Not vertexIndexByPosition.TryGetValue(_triangleVertices(index), mappedIndex) Then
                    mappedIndex = manager.AddVertex(_triangleVertices(index), 0, 0.0F)
                    vertexIndexByPosition.Add(_triangleVertices(index), mappedIndex)
                End If
                vertexMap(index) = mappedIndex
            Next

            ' Result triangles index into _triangleVertices, so each corner is remapped through
            ' vertexMap before being appended with the result colour.
            For Each sourceTriangle As Triangle In _triangles
                Dim mappedTriangle As Triangle = sourceTriangle
                mappedTriangle.V0 = vertexMap(sourceTriangle.V0)
                mappedTriangle.V1 = vertexMap(sourceTriangle.V1)
                mappedTriangle.V2 = vertexMap(sourceTriangle.V2)
                mappedTriangle.ColorArgb = _triangleColor
                mappedTriangle.RenderColorArgb = _triangleColor
                triangles.Add(mappedTriangle)
            Next

            ' Triangulacion existente: unir la malla nueva con la previa
            If _existingTriangleIndex >= 0 Then
                triangles = GalvaRo.Earthworks.BenchedSurface.BenchedSurfaceMeshJoins.Conform(manager.Vertices, triangles, Threading.CancellationToken.None).ToList
            End If
            manager.ReplaceTrianglesOfGroup(TriangleGroupIndex, triangles)
            triangleGroup.ColorArgb = _triangleColor
            triangleGroup.Deleted = False

            ' Shading is updated after the group's triangles are replaced.
            _project.UpdateTriangleSunShading(TriangleGroupIndex)
            ' The after snapshot is read back from the manager, so redo reapplies exactly what was
            ' stored rather than the local list.
            _afterTriangles = manager.GetTrianglesOfGroup(TriangleGroupIndex).ToArray()
            Return triangleGroup
        End Function

        ''' <summary>
        ''' Does nothing unless a first Execute completed.
        ''' </summary>
        Public Sub Undo() Implements IEditCommand.Undo
            If _surfaceGroup IsNot Nothing Then
                ' Revertir los grupos añadidos y restaurar la superficie previa.
                _addedCommand?.Undo()
                ' A reused surface group gets its old segments, deleted flag and family id back. A
                ' new one is only hidden.
                If _existingSurfaceIndex >= 0 Then
                    _project.Superficies.ReplaceSegmentsOfGroup(SurfaceGroupIndex, _beforeSurface)
                    _surfaceGroup.Deleted = _surfaceWasDeleted
                    _surfaceGroup.BenchedSurfaceId = _beforeSurfaceFamily
                Else
                    _surfaceGroup.Deleted = True
                End If
                ' The final line is always new, so hiding it is enough.
                _lineGroup.Deleted = True
                ' GUI: restablecer visibilidad de la línea sustituida
                If _supersededLine IsNot Nothing Then
                    _supersededLine.Deleted = _supersededLineWasDeleted
                End If
                If _triangleGroup IsNot Nothing Then
                    ' The reused triangle group is restored from snapshots the same way as the
                    ' surface, while a new triangle group is only hidden.
                    If _existingTriangleIndex >= 0 Then
                        _project.Triangulos.ReplaceTrianglesOfGroup(TriangleGroupIndex, _beforeTriangles)
                        _triangleGroup.Deleted = _triangleWasDeleted
                        _triangleGroup.ColorArgb = _beforeTriangleColor
                        _triangleGroup.BenchedSurfaceId = _beforeTriangleFamily
                    Else
                        _triangleGroup.Deleted = True
                    End If
                End If
            End If
        End Sub

    End Class

End Namespace
