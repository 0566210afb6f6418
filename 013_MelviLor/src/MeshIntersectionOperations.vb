' Copies one triangle group into a self-contained source for the intersection engine, then turns
' the engine's result into new triangle groups, one per surface part, and optionally one contact
' line group. Capture runs before the engine and Apply after it. Apply appends everything to the
' end of the model's lists and remembers the earlier counts, so a failure can cut the lists back.
' The work ends in one IntersectionCommand that hides the sources, selects the new groups and can
' be undone.
Imports System.Text.Json
Imports GalvaRo.Surfaces
Imports GarmeRen

''' <summary>
''' Boundary between the project's triangle mesh and <see cref="MeshIntersections"/>,
''' the intersection/subtraction engine of the algorithm library. It copies a
''' group's triangles and the vertices they use into a <see cref="MeshIntersections.Source"/>,
''' rebuilds the engine's output as new triangle groups -- one per surface piece --
''' and optionally adds the contact lines as a single new <see cref="LineGroup"/>.
''' </summary>
Public NotInheritable Class MeshIntersectionOperations

    ''' <summary>
    ''' Builds a compact vertex list holding only the vertices the group uses, in first-seen order,
    ''' and renumbers the triangles into it; for example triangles (7,3,9) and (3,9,12) become
    ''' vertices [7,3,9,12] and triangles (0,1,2) and (1,2,3).
    ''' </summary>
    Public Shared Function Capture(project As ProyectoGeom, index As Integer) As MeshIntersections.Source
        If project.IsDisposed OrElse index < 0 OrElse
           index >= project.Triangulos.Groups.Count OrElse
           project.Triangulos.Groups(index).Deleted Then
            Throw New ArgumentException("EmptySource")
        End If

        Dim vertices As New List(Of TriVertex)
        Dim triangles As New List(Of Triangle)
        Dim remap As New Dictionary(Of Integer, Integer)
        For Each source In project.Triangulos.GetTrianglesOfGroup(index)
            Dim old = {source.V0, source.V1, source.V2}
            For local = 0 To 2
                ' Any corner index outside the project's vertex list rejects the whole group
                ' before a source is built.
                If old(local) < 0 OrElse old(local) >= project.Triangulos.Vertices.Count Then
                    Throw New ArgumentException("InvalidGeometry")
                End If
                Dim mapped As Integer
                If Not remap.TryGetValue(old(local), mapped) Then
                    mapped = vertices.Count
                    vertices.Add(project.Triangulos.Vertices(old(local)))
                    remap.Add(old(local), mapped)
                End If
                old(local) = mapped
            Next
            Dim triangle = source
            triangle.V0 = old(0)
            triangle.V1 = old(1)
            triangle.V2 = old(2)
            triangles.Add(triangle)
        Next
        Return New MeshIntersections.Source(vertices.ToArray(), triangles.ToArray())
    End Function

    Public Shared Function Apply(project As ProyectoGeom, first As Integer, second As Integer,
                                 result As MeshIntersections.Result, hideOriginals As Boolean,
                                 generateLines As Boolean, description As String,
                                 partName As Func(Of String, Integer, String),
                                 lineName As String) As Integer()
        ' A result with no contact lines is rejected even when generateLines is False.
        If project.IsDisposed OrElse first = second OrElse result.Lines.Length = 0 Then
            Throw New ArgumentException("EmptySource")
        End If
        Dim triangles = project.Triangulos
        Dim lines = project.Lineas
        Dim groupCount = triangles.Groups.Count
        Dim vertexCount = triangles.Vertices.Count
        Dim triangleCount = triangles.Triangles.Count
        Dim lineGroupCount = lines.Groups.Count
        Dim segmentCount = lines.Segments.Count
        ' These counts mark where the appended data starts, so the Catch block can truncate every
        ' list back to them.
        Dim drawCount = project.DrawItemCount

        ' The reconstruction can fail after the model has been changed; restore
        ' the previous state before propagating the error.
        Dim sources = {triangles.Groups(first), triangles.Groups(second)}
        Dim visible = sources.Select(Function(g) g.Visible).ToArray()
        Dim previousSelection = project.SelectedEntities.ToArray()
        Dim added As New List(Of IEntityGroup)
        Dim addedIndices As New List(Of Integer)
        ' Case-insensitive, so a new part name that differs only in case from an existing group
        ' gets a numeric suffix.
        Dim names As New HashSet(Of String)(triangles.Groups.Select(Function(g) g.Name),
                                            StringComparer.OrdinalIgnoreCase)
        ' Seeding the set with both source colors keeps newly allocated colors from matching
        ' either source.
        Dim unavailableColor = New HashSet(Of Integer)(sources.Select(Function(g) g.ColorArgb))
        Dim nextColorNumber = 0
        ' Yields the palette entries for 0 to 7 first, then derived colors whose channels each
        ' fall in 40 to 231; number 8 gives mixed = 3579139, so RGB (107, 57, 137). A color
        ' already in the set makes HashSet.Add return False and the loop tries the next number.
        Dim allocateSurfaceColor As Func(Of Integer) =
            Function()
                Dim color As Integer
                Do
                    If nextColorNumber < 8 Then
                        color = TriangulationColors.ForGroup(nextColorNumber)
                    Else
                        Dim mixed = ((nextColorNumber - 8) * 104729L + 3579139L) Mod (192L * 192L * 192L)
                        color = Drawing.Color.FromArgb(
                            40 + CInt(mixed Mod 192L),
                            40 + CInt((mixed \ 192L) Mod 192L),
                            40 + CInt(mixed \ (192L * 192L))).ToArgb()
                    End If
                    nextColorNumber += 1
                Loop While Not unavailableColor.Add(color)
                Return color
            End Function
        Try
            Dim surfaces = {result.First, result.Second}
            For sourceIndex = 0 To 1
                For part = 0 To surfaces(sourceIndex).Parts.Length - 1
                    ' The serialize/deserialize round trip makes a new group object that starts
                    ' with the source's stored settings; the lines below then reset the state that
                    ' must not carry over.
                    Dim group = JsonSerializer.Deserialize(Of TriangleGroup)(
                        JsonSerializer.Serialize(sources(sourceIndex)))
                    ' partName receives the source group's name and the part number counted from
                    ' 1.
                    group.Name = UniqueName(names, partName(sources(sourceIndex).Name, part + 1))
                    group.Visible = True
                    group.Active = True
                    group.Deleted = False
                    group.HasBounds = False
                    ' The first part keeps its source's color; each later part, and the contact
                    ' group, takes a fresh color from the allocator.
                    group.ColorArgb = If(part = 0, sources(sourceIndex).ColorArgb, allocateSurfaceColor())
                    group.UsesTexture = False
                    group.TextureRasterPath = Nothing
                    group.TextureLayers.Clear()
                    ' The triangles of this part are appended right after this point, so
                    ' StartIndex and Count describe one contiguous run.
                    group.StartIndex = triangles.Triangles.Count
                    group.Count = 0
                    Dim groupIndex = triangles.Groups.Count
                    ' A new map for each part merges vertices with equal position and data value
                    ' inside the part, but never shares vertices between parts.
                    Dim remap As New Dictionary(Of (Double, Double, Double, Single), Integer)
                    triangles.Groups.Add(group)
                    added.Add(group)
                    addedIndices.Add(groupIndex)
                    For Each source In surfaces(sourceIndex).Parts(part)
                        Dim old = {source.V0, source.V1, source.V2}
                        For local = 0 To 2
                            Dim vertex = surfaces(sourceIndex).Vertices(old(local))
                            Dim key = (vertex.Position.X, vertex.Position.Y, vertex.Position.Z, vertex.DataValue)
                            Dim mapped As Integer
                            If Not remap.TryGetValue(key, mapped) Then
                                mapped = triangles.Vertices.Count
                                vertex.ColorArgb = group.ColorArgb
                                triangles.Vertices.Add(vertex)
                                remap.Add(key, mapped)
                            End If
                            old(local) = mapped
                        Next
                        Dim triangle = source
                        triangle.V0 = old(0)
                        triangle.V1 = old(1)
                        triangle.V2 = old(2)
                        triangle.GroupIndex = groupIndex
                        triangle.ColorArgb = group.ColorArgb
                        triangle.RenderColorArgb = group.ColorArgb
                        triangles.Triangles.Add(triangle)
                        group.Count += 1
                    Next
                    group.InvalidateMesh()
                    project.EnsureDrawItem(TipoEntidad.Triangulo, groupIndex)
                Next
            Next

            If generateLines Then
                ' Line group names are de-duplicated against the existing line groups only.
                Dim lineGroup = lines.AddGroup(UniqueName(lines.Groups.Select(Function(g) g.Name).ToHashSet(
                                                         StringComparer.OrdinalIgnoreCase), lineName))
                Dim contactGroup = lines.Groups(lineGroup)
                contactGroup.ColorArgb = allocateSurfaceColor()
                added.Add(contactGroup)
                For Each source In result.Lines
                    Dim segment = source
                    segment.ColorArgb = contactGroup.ColorArgb
                    segment.LineWidth = 2
                    lines.AddSegmentToGroup(lineGroup, segment)
                Next
                project.EnsureDrawItem(TipoEntidad.Linea, lineGroup)
            End If

            ' The groups are already in the model at this point; the command adds the visibility,
            ' selection and undo steps for the whole operation.
            Dim command = New IntersectionCommand(project, added, sources, hideOriginals,
                                                  addedIndices.ToArray(), description)
            project.EjecutarComando(command)
        Catch
            ' Visibility is restored first in case the command's Execute hid the sources before
            ' the error.
            For index = 0 To sources.Length - 1
                sources(index).Visible = visible(index)
            Next
            ' Truncating to the saved counts works because every change above only appended to
            ' these lists.
            triangles.Groups.RemoveRange(groupCount, triangles.Groups.Count - groupCount)
            triangles.Vertices.RemoveRange(vertexCount, triangles.Vertices.Count - vertexCount)
            triangles.Triangles.RemoveRange(triangleCount, triangles.Triangles.Count - triangleCount)
            lines.Groups.RemoveRange(lineGroupCount, lines.Groups.Count - lineGroupCount)
            lines.Segments.RemoveRange(segmentCount, lines.Segments.Count - segmentCount)
            project.RemoveDrawItemsFrom(drawCount)
            project.SetSelection(previousSelection)
            ' A bare Throw rethrows the original exception with its stack trace.
            Throw
        End Try
        Return addedIndices.ToArray()
    End Function

    ''' <summary>
    ''' Adds the returned name to the set, so later calls in the same batch avoid it; with "Part"
    ''' already taken it tries "Part (2)", then "Part (3)", and so on.
    ''' </summary>
    Private Shared Function UniqueName(names As HashSet(Of String), name As String) As String
        Dim result = name
        Dim suffix = 2
        Do While Not names.Add(result)
            result = name & " (" & suffix & ")"
            suffix += 1
        Loop
        Return result
    End Function

    ''' <summary>Adds the intersection groups, optionally hides the two sources,
    ''' and selects the new triangle groups. The contact line group is not
    ''' selected, but it is added and removed together with the triangle groups by
    ''' the inner <see cref="AddEntitiesCommand"/>.</summary>
    Private NotInheritable Class IntersectionCommand
        Implements ModeloGeometria.IEditCommand

        Private ReadOnly _project As ProyectoGeom
        Private ReadOnly _inner As AddEntitiesCommand
        Private ReadOnly _sources As TriangleGroup()
        Private ReadOnly _visibility As Boolean()
        Private ReadOnly _hide As Boolean
        Private ReadOnly _selection, _beforeSelection As EntityRef()

        Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description
        Public Sub New(project As ProyectoGeom, added As List(Of IEntityGroup),
                       sources As TriangleGroup(), hide As Boolean, indices As Integer(), description As String)
            _project = project
            _sources = sources
            _hide = hide
            _Description = description
            ' Visibility and selection are captured at construction, before Execute hides
            ' anything, so Undo returns to the state before the intersection.
            _visibility = sources.Select(Function(g) g.Visible).ToArray()
            _inner = New AddEntitiesCommand(project, added, description)
            _beforeSelection = project.SelectedEntities.ToArray()
            _selection = indices.Select(Function(i) New EntityRef With {
                .Tipo = TipoEntidad.Triangulo, .GroupIndex = i}).ToArray()
        End Sub

        Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
            ' The inner command runs first so the groups exist before the selection refers to
            ' them.
            _inner.Execute()
            If _hide Then
                For Each source In _sources
                    source.Visible = False
                Next
            End If
            _project.SetSelection(_selection)
            ' Bounds are recalculated because groups were added and visibility may have changed.
            _project.RecalcularLimites3D()
        End Sub

        Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
            ' Undo reverses Execute: the entities are removed first, then the source visibility
            ' and the earlier selection come back.
            _inner.Undo()
            For index = 0 To _sources.Length - 1
                _sources(index).Visible = _visibility(index)
            Next
            _project.SetSelection(_beforeSelection)
            _project.RecalcularLimites3D()
        End Sub
    End Class

End Class
