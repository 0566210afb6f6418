' Merges two or more entity groups of one kind (lines, surfaces, notes, points or triangles) into
' the first group of the list, as an undoable edit. The constructor checks the indices, records
' each group's deleted flag and captures every affected group's entities, then builds the merged
' list once. After that, Execute and Undo only switch between these two stored states. Both
' directions pass a dictionary of per-group lists to a Rebuild method, which rewrites the
' manager's flat entity list in group order and resets each group's StartIndex and Count. Execute
' then flags the source groups as deleted, Undo resets every flag from the stored values, and both
' recalculate the project's 3D limits last.
Imports RMFreeCore.Common
Imports RMFreeCore.IO.Xml

Public NotInheritable Class MergeEntityGroupsCommand
    Implements ModeloGeometria.IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _tipo As GarmeRen.TipoEntidad
    ''' <summary>
    ''' Index of the group that receives all entities, taken as the first distinct index passed to
    ''' the constructor.
    ''' </summary>
    Private ReadOnly _destinationIndex As Integer
    Private ReadOnly _sourceIndices As List(Of Integer)
    ''' <summary>
    ''' Holds the destination followed by the sources in caller order, and this order decides the
    ''' order of entities in the merged list.
    ''' </summary>
    Private ReadOnly _affectedIndices As List(Of Integer)
    Private ReadOnly _description As String

    ''' <summary>
    ''' Deleted flag of each affected group at construction time; since the constructor rejects
    ''' deleted groups, every stored value is False.
    ''' </summary>
    Private ReadOnly _oldDeleted As New Dictionary(Of Integer, Boolean)
    Private ReadOnly _oldNotes As New Dictionary(Of Integer, List(Of GarmeRen.NoteEntity))

    Private _mergedNotes As List(Of GarmeRen.NoteEntity)

    ''' <summary>
    ''' Closed flag of the destination line group, which Undo restores because Execute forces it to
    ''' False.
    ''' </summary>
    Private _oldLineClosed As Boolean
    Private ReadOnly _oldLines As New Dictionary(Of Integer, List(Of GarmeRen.LineSegment))
    Private ReadOnly _oldSurfaces As New Dictionary(Of Integer, List(Of GarmeRen.SurfaceSegment))
    Private ReadOnly _oldPoints As New Dictionary(Of Integer, List(Of GarmeRen.PointEntity))
    Private ReadOnly _oldTriangles As New Dictionary(Of Integer, List(Of GarmeRen.Triangle))

    Private _mergedLines As List(Of GarmeRen.LineSegment)
    Private _mergedSurfaces As List(Of GarmeRen.SurfaceSegment)
    Private _mergedPoints As List(Of GarmeRen.PointEntity)

    ''' <summary>
    ''' Union of field definitions across the affected point groups, with indices 0..n-1 in
    ''' first-seen order.
    ''' </summary>
    Private _mergedPointFields As List(Of GarmeRen.PointFieldDef)
    ''' <summary>
    ''' Copies of the destination's point field definitions before the merge; together with the
    ''' color field name below, Undo uses them to restore the destination group.
    ''' </summary>
    Private _oldPointFields As List(Of GarmeRen.PointFieldDef)
    Private _oldPointFieldName As String

    Private _mergedTriangles As List(Of GarmeRen.Triangle)

    Public Sub New(project As ProyectoGeom,
                   tipo As GarmeRen.TipoEntidad,
                   orderedGroupIndices As IEnumerable(Of Integer),
                   description As String)
        If project Is Nothing Then
            Throw New ArgumentNullException(NameOf(project))
        End If
        If orderedGroupIndices Is Nothing Then
            Throw New ArgumentNullException(NameOf(orderedGroupIndices))
        End If

        ' Only these five entity kinds have merge and rebuild code below, and any other kind is
        ' rejected before any state is stored.
        Select Case tipo
            Case GarmeRen.TipoEntidad.Linea, GarmeRen.TipoEntidad.Superficie, GarmeRen.TipoEntidad.Nota, GarmeRen.TipoEntidad.Punto, GarmeRen.TipoEntidad.Triangulo
            Case Else
                Throw New ArgumentException("Este tipo de entidad no se puede fusionar.", NameOf(tipo))
        End Select

        ' Distinct keeps the first occurrence, so [4, 2, 4, 7] becomes [4, 2, 7]; the minimum of
        ' two is checked after removing duplicates, so [3, 3] is rejected.
        Dim groupIndices As List(Of Integer) = orderedGroupIndices.Distinct().ToList()
        If groupIndices.Count < 2 Then
            Throw New ArgumentException("Se necesitan al menos dos grupos para fusionar.", NameOf(orderedGroupIndices))
        End If

        Dim groups As IList(Of GarmeRen.IEntityGroup) = project.GetGroups(tipo)

        ' Every index must exist and point to a non-deleted group, and this check finishes before
        ' any field is assigned.
        For Each groupIndex As Integer In groupIndices
            If groupIndex < 0 OrElse groupIndex >= groups.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(orderedGroupIndices))
            End If
            If groups(groupIndex) Is Nothing OrElse groups(groupIndex).Deleted Then
                Throw New InvalidOperationException("Uno de los grupos ya no está disponible.")
            End If
        Next

        _project = project
        _tipo = tipo
        _description = description

        ' With [4, 2, 7], group 4 is the destination and groups 2 and 7 are emptied into it.
        _destinationIndex = groupIndices(0)
        _sourceIndices = groupIndices.Skip(1).ToList()
        _affectedIndices = groupIndices

        For Each groupIndex As Integer In _affectedIndices
            _oldDeleted(groupIndex) = groups(groupIndex).Deleted
        Next

        ' Capture must run first, because BuildMergedGeometry reads the captured per-group lists
        ' (for points, also their old data) to assemble the merged list.
        CaptureOriginalGeometry()
        BuildMergedGeometry()
    End Sub

    Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    ''' <summary>
    ''' The merged lists were built in the constructor, so each Execute applies the same stored
    ''' lists; the Apply methods differ only in which manager and entity type they handle.
    ''' </summary>
    Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
        Select Case _tipo
            Case GarmeRen.TipoEntidad.Linea
                ApplyLinesMerged()
            Case GarmeRen.TipoEntidad.Superficie
                ApplySurfacesMerged()
            Case GarmeRen.TipoEntidad.Nota
                ApplyNotesMerged()
            Case GarmeRen.TipoEntidad.Punto
                ApplyPointsMerged()
            Case GarmeRen.TipoEntidad.Triangulo
                ApplyTrianglesMerged()
        End Select

        ' Source groups keep their slots and become deleted empty groups, so the indices of all
        ' other groups stay valid.
        SetMergedDeletedState()
        _project.RecalcularLimites3D()
    End Sub

    ''' <summary>
    ''' Restores every affected group's captured entities through the same rebuild path, then undoes
    ''' the per-kind extras that Execute changed.
    ''' </summary>
    Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
        Select Case _tipo
            Case GarmeRen.TipoEntidad.Linea
                RebuildLines(_oldLines)
                _project.Lineas.Groups(_destinationIndex).Closed = _oldLineClosed
            Case GarmeRen.TipoEntidad.Superficie
                RebuildSurfaces(_oldSurfaces)
            Case GarmeRen.TipoEntidad.Nota
                RebuildNotes(_oldNotes)
            Case GarmeRen.TipoEntidad.Punto
                RebuildPoints(_oldPoints)
                ' Field definitions are copied into new objects so the group never shares the
                ' stored list, and each later Execute/Undo cycle starts from the same definitions.
                Dim pg = _project.Puntos.Groups(_destinationIndex)
                pg.Fields = _oldPointFields.Select(Function(f) New GarmeRen.PointFieldDef With {
                    .Index = f.Index,
                    .Name = f.Name
                }).ToList()
                pg.ColorFieldName = _oldPointFieldName
                ' Statistics are recomputed for the destination and for every source, because each
                ' one gets its own points back.
                For Each gidx In _affectedIndices
                    GarmeRen.PointDisplay.Statistics(_project.Puntos.Groups(gidx), _project.Puntos.GetPointsOfGroup(gidx))
                Next
            Case GarmeRen.TipoEntidad.Triangulo
                RebuildTriangles(_oldTriangles)
        End Select

        ' Every affected group gets its stored flag back, which un-deletes the sources.
        For Each entry As KeyValuePair(Of Integer, Boolean) In _oldDeleted
            _project.GetGroups(_tipo)(entry.Key).Deleted = entry.Value
        Next

        _project.RecalcularLimites3D()
    End Sub

    ''' <summary>
    ''' Stores a separate list for each affected group, taken from the manager before anything is
    ''' rewritten; these lists are both the input to the merge and the state that Undo restores.
    ''' </summary>
    Private Sub CaptureOriginalGeometry()
        Select Case _tipo
            Case GarmeRen.TipoEntidad.Linea
                _oldLineClosed = _project.Lineas.Groups(_destinationIndex).Closed
                For Each groupIndex As Integer In _affectedIndices
                    _oldLines(groupIndex) = _project.Lineas.GetSegmentsSnapshot(groupIndex)
                Next
            Case GarmeRen.TipoEntidad.Superficie
                For Each groupIndex As Integer In _affectedIndices
                    _oldSurfaces(groupIndex) = _project.Superficies.GetSegmentsOfGroup(groupIndex).ToList()
                Next
            Case GarmeRen.TipoEntidad.Nota
                For Each groupIndex As Integer In _affectedIndices
                    _oldNotes(groupIndex) = _project.Notas.GetNotesOfGroup(groupIndex).ToList()
                Next
            Case GarmeRen.TipoEntidad.Punto
                For Each groupIndex As Integer In _affectedIndices
                    _oldPoints(groupIndex) = _project.Puntos.GetPointsOfGroup(groupIndex).ToList()
                Next
            Case GarmeRen.TipoEntidad.Triangulo
                For Each groupIndex As Integer In _affectedIndices
                    _oldTriangles(groupIndex) = _project.Triangulos.GetTrianglesOfGroup(groupIndex).ToList()
                Next
        End Select
    End Sub

    ''' <summary>
    ''' The destination gets the merged list and every source gets an empty list; groups not in the
    ''' dictionary are rebuilt from their current contents.
    ''' </summary>
    Private Sub ApplyLinesMerged()
        Dim replacements As New Dictionary(Of Integer, List(Of GarmeRen.LineSegment))
        replacements(_destinationIndex) = _mergedLines
        For Each sourceIndex As Integer In _sourceIndices
            replacements(sourceIndex) = New List(Of GarmeRen.LineSegment)()
        Next
        RebuildLines(replacements)
        ' The combined segments come from several groups, so the destination is marked open after
        ' the merge.
        _project.Lineas.Groups(_destinationIndex).Closed = False
    End Sub

    Private Sub ApplySurfacesMerged()
        Dim replacements As New Dictionary(Of Integer, List(Of GarmeRen.SurfaceSegment))
        replacements(_destinationIndex) = _mergedSurfaces
        For Each sourceIndex As Integer In _sourceIndices
            replacements(sourceIndex) = New List(Of GarmeRen.SurfaceSegment)()
        Next
        RebuildSurfaces(replacements)
    End Sub

    ''' <summary>
    ''' Uses the same replacement scheme as the other kinds, then updates the destination's fields,
    ''' statistics and legend appearance.
    ''' </summary>
    Private Sub ApplyPointsMerged()
        Dim replacements As New Dictionary(Of Integer, List(Of GarmeRen.PointEntity))
        replacements(_destinationIndex) = _mergedPoints
        For Each sourceIndex As Integer In _sourceIndices
            replacements(sourceIndex) = New List(Of GarmeRen.PointEntity)()
        Next
        RebuildPoints(replacements)

        ' The destination receives fresh copies of the merged fields, because its previous
        ' definitions no longer match the rebuilt value arrays.
        Dim pg = _project.Puntos.Groups(_destinationIndex)

        ' 1️⃣ Aplicamos los Fields fusionados
        pg.Fields = _mergedPointFields.Select(Function(f) New GarmeRen.PointFieldDef With {
            .Index = f.Index,
            .Name = f.Name
        }).ToList()

        ' 2️⃣ Fallback de colorFieldName (por seguridad)
        Dim colorField = pg.Fields.
        FirstOrDefault(Function(f) String.Equals(f.Name, pg.ColorFieldName, StringComparison.OrdinalIgnoreCase))
        ' If the previous color field is not among the merged names (compared ignoring case), the
        ' first merged field is used, or Nothing when the merged set has no fields.
        If colorField Is Nothing Then
            pg.ColorFieldName = pg.Fields.FirstOrDefault()?.Name
        End If

        ' 3️⃣ Estadísticas coherentes con Statistics()
        GarmeRen.PointDisplay.Statistics(pg, _project.Puntos.GetPointsOfGroup(_destinationIndex))
        ' 4️⃣ Reaplicar apariencia usando el mecanismo correcto

        If Not String.IsNullOrEmpty(pg.ColorLegendName) Then

            ' The legend definition is looked up by name under the application's drawing path, and
            ' when none is found the appearance is left as it is.
            Dim def = LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, pg.ColorLegendName)

            If def IsNot Nothing Then

                ' Ahora sí: recalcular y pintar usando STEP sobre valores

                Dim cmd As New PointAppearanceCommand(_project, _destinationIndex, pg, _description, def)

                ' The appearance command is created and run at once, so its effect is part of this
                ' Execute.
                cmd.Execute()

            End If

        End If


    End Sub

    ''' <summary>
    ''' Notes follow the same pattern, with the merged list going to the destination and empty lists
    ''' to the sources.
    ''' </summary>
    Private Sub ApplyNotesMerged()
        Dim replacements As New Dictionary(Of Integer, List(Of GarmeRen.NoteEntity))
        replacements(_destinationIndex) = _mergedNotes
        For Each sourceIndex As Integer In _sourceIndices
            replacements(sourceIndex) = New List(Of GarmeRen.NoteEntity)()
        Next
        RebuildNotes(replacements)
    End Sub

    ''' <summary>
    ''' Triangles follow the same pattern, and bounds and meshes are refreshed inside
    ''' RebuildTriangles.
    ''' </summary>
    Private Sub ApplyTrianglesMerged()
        Dim replacements As New Dictionary(Of Integer, List(Of GarmeRen.Triangle))
        replacements(_destinationIndex) = _mergedTriangles
        For Each sourceIndex As Integer In _sourceIndices
            replacements(sourceIndex) = New List(Of GarmeRen.Triangle)()
        Next
        RebuildTriangles(replacements)
    End Sub

    ''' <summary>
    ''' Rewrites the whole flat segment list so that each group's entities stay contiguous. Example:
    ''' groups 0, 1 and 2 hold 3, 2 and 4 segments, and we merge [1, 0]. Group 0 gets StartIndex 0
    ''' and Count 0, group 1 gets StartIndex 0 and Count 5, and group 2 gets StartIndex 5 and Count
    ''' 4.
    ''' </summary>
    Private Sub RebuildLines(replacements As Dictionary(Of Integer, List(Of GarmeRen.LineSegment)))
        Dim lineManager = _project.Lineas
        Dim orderedSnapshots As New List(Of List(Of GarmeRen.LineSegment))(lineManager.Groups.Count)

        ' All groups are read before the flat list is cleared, because groups without a
        ' replacement are taken from the manager's current contents.
        For groupIndex As Integer = 0 To lineManager.Groups.Count - 1
            Dim replacement As List(Of GarmeRen.LineSegment) = Nothing
            If replacements IsNot Nothing AndAlso replacements.TryGetValue(groupIndex, replacement) Then
                ' The replacement is copied into a new list, so the stored merged or old list is
                ' not the list placed in the snapshot.
                orderedSnapshots.Add(New List(Of GarmeRen.LineSegment)(replacement))
            Else
                orderedSnapshots.Add(lineManager.GetSegmentsSnapshot(groupIndex))
            End If
        Next

        lineManager.Segments.Clear()

        For groupIndex As Integer = 0 To lineManager.Groups.Count - 1
            Dim group = lineManager.Groups(groupIndex)
            ' StartIndex is the current length of the flat list, which equals the total count of
            ' all earlier groups.
            group.StartIndex = lineManager.Segments.Count

            Dim segments = orderedSnapshots(groupIndex)
            For Each segment As GarmeRen.LineSegment In segments
                ' GroupIndex is reset on every entity so it matches the group the entity now sits
                ' in.
                segment.GroupIndex = groupIndex
                lineManager.Segments.Add(segment)
            Next

            group.Count = segments.Count
        Next
    End Sub

    ''' <summary>
    ''' Same two-pass rebuild as RebuildLines, for surface segments.
    ''' </summary>
    Private Sub RebuildSurfaces(replacements As Dictionary(Of Integer, List(Of GarmeRen.SurfaceSegment)))
        Dim surfaceManager = _project.Superficies
        Dim orderedSnapshots As New List(Of List(Of GarmeRen.SurfaceSegment))(surfaceManager.Groups.Count)

        For groupIndex As Integer = 0 To surfaceManager.Groups.Count - 1
            Dim replacement As List(Of GarmeRen.SurfaceSegment) = Nothing
            If replacements IsNot Nothing AndAlso replacements.TryGetValue(groupIndex, replacement) Then
                orderedSnapshots.Add(New List(Of GarmeRen.SurfaceSegment)(replacement))
            Else
                orderedSnapshots.Add(surfaceManager.GetSegmentsOfGroup(groupIndex).ToList())
            End If
        Next

        surfaceManager.Segments.Clear()

        For groupIndex As Integer = 0 To surfaceManager.Groups.Count - 1
            Dim group = surfaceManager.Groups(groupIndex)
            group.StartIndex = surfaceManager.Segments.Count

            Dim segments = orderedSnapshots(groupIndex)
            For Each segment As GarmeRen.SurfaceSegment In segments
                segment.GroupIndex = groupIndex
                surfaceManager.Segments.Add(segment)
            Next

            group.Count = segments.Count
        Next
    End Sub

    ''' <summary>
    ''' Same two-pass rebuild for points; it changes only positions and GroupIndex, while field
    ''' definitions and statistics are handled by the callers.
    ''' </summary>
    Private Sub RebuildPoints(replacements As Dictionary(Of Integer, List(Of GarmeRen.PointEntity)))
        Dim pointsManager = _project.Puntos
        Dim orderedSnapshots As New List(Of List(Of GarmeRen.PointEntity))(pointsManager.Groups.Count)

        For groupIndex As Integer = 0 To pointsManager.Groups.Count - 1
            Dim replacement As List(Of GarmeRen.PointEntity) = Nothing
            If replacements IsNot Nothing AndAlso replacements.TryGetValue(groupIndex, replacement) Then
                orderedSnapshots.Add(New List(Of GarmeRen.PointEntity)(replacement))
            Else
                orderedSnapshots.Add(pointsManager.GetPointsOfGroup(groupIndex).ToList())
            End If
        Next

        pointsManager.Points.Clear()

        For groupIndex As Integer = 0 To pointsManager.Groups.Count - 1
            Dim group = pointsManager.Groups(groupIndex)
            group.StartIndex = pointsManager.Points.Count

            Dim points = orderedSnapshots(groupIndex)
            For Each point As GarmeRen.PointEntity In points
                point.GroupIndex = groupIndex
                pointsManager.Points.Add(point)
            Next

            group.Count = points.Count
        Next
    End Sub

    ''' <summary>
    ''' Same two-pass rebuild for notes.
    ''' </summary>
    Private Sub RebuildNotes(replacements As Dictionary(Of Integer, List(Of GarmeRen.NoteEntity)))
        Dim notesManager = _project.Notas
        Dim orderedSnapshots As New List(Of List(Of GarmeRen.NoteEntity))(notesManager.Groups.Count)

        For groupIndex As Integer = 0 To notesManager.Groups.Count - 1
            Dim replacement As List(Of GarmeRen.NoteEntity) = Nothing
            If replacements IsNot Nothing AndAlso replacements.TryGetValue(groupIndex, replacement) Then
                orderedSnapshots.Add(New List(Of GarmeRen.NoteEntity)(replacement))
            Else
                orderedSnapshots.Add(notesManager.GetNotesOfGroup(groupIndex).ToList())
            End If
        Next

        notesManager.Notes.Clear()

        For groupIndex As Integer = 0 To notesManager.Groups.Count - 1
            Dim group = notesManager.Groups(groupIndex)
            group.StartIndex = notesManager.Notes.Count

            Dim notes = orderedSnapshots(groupIndex)
            For Each note As GarmeRen.NoteEntity In notes
                note.GroupIndex = groupIndex
                notesManager.Notes.Add(note)
            Next

            group.Count = notes.Count
        Next
    End Sub

    ''' <summary>
    ''' Same two-pass rebuild for triangles, with extra order values and per-group refreshes.
    ''' </summary>
    Private Sub RebuildTriangles(replacements As Dictionary(Of Integer, List(Of GarmeRen.Triangle)))
        Dim triangleManager = _project.Triangulos
        Dim orderedSnapshots As New List(Of List(Of GarmeRen.Triangle))(triangleManager.Groups.Count)

        For groupIndex As Integer = 0 To triangleManager.Groups.Count - 1
            Dim replacement As List(Of GarmeRen.Triangle) = Nothing
            If replacements IsNot Nothing AndAlso replacements.TryGetValue(groupIndex, replacement) Then
                orderedSnapshots.Add(New List(Of GarmeRen.Triangle)(replacement))
            Else
                orderedSnapshots.Add(triangleManager.GetTrianglesOfGroup(groupIndex).ToList())
            End If
        Next

        triangleManager.Triangles.Clear()

        For groupIndex As Integer = 0 To triangleManager.Groups.Count - 1
            Dim group = triangleManager.Groups(groupIndex)
            group.StartIndex = triangleManager.Triangles.Count

            Dim triangles = orderedSnapshots(groupIndex)
            For Each triangle As GarmeRen.Triangle In triangles
                triangle.GroupIndex = groupIndex
                ' All four order values are set to the triangle's position in the new flat list,
                ' so after a rebuild they follow group order.
                triangle.OrderNE = triangleManager.Triangles.Count
                triangle.OrderZE = triangleManager.Triangles.Count
                triangle.OrderZN = triangleManager.Triangles.Count
                triangle.OrderVI = triangleManager.Triangles.Count
                triangleManager.Triangles.Add(triangle)
            Next

            group.Count = triangles.Count
        Next

        ' Only the affected groups get new bounds and a mesh invalidation; the bounds and meshes
        ' of other groups are left as they are.
        For Each groupIndex As Integer In _affectedIndices
            triangleManager.RecalculateGroupBounds(groupIndex)
            triangleManager.Groups(groupIndex).InvalidateMesh()
        Next
    End Sub

    ''' <summary>
    ''' Runs after the geometry swap, and Undo reverses it from the stored flags.
    ''' </summary>
    Private Sub SetMergedDeletedState()
        Dim groups = _project.GetGroups(_tipo)
        groups(_destinationIndex).Deleted = False
        For Each sourceIndex As Integer In _sourceIndices
            groups(sourceIndex).Deleted = True
        Next
    End Sub

    ''' <summary>
    ''' Concatenates the captured entities of every affected group in _affectedIndices order, so the
    ''' destination's own entities come first, and restyles each one with the destination's color
    ''' and other attributes.
    ''' </summary>
    Private Sub BuildMergedGeometry()
        Select Case _tipo
            Case GarmeRen.TipoEntidad.Linea
                Dim dstGroup = _project.Lineas.Groups(_destinationIndex)

                _mergedLines = New List(Of GarmeRen.LineSegment)

                ' Line segments take the destination's color, line type and width, so the merged
                ' group draws uniformly.
                For Each sourceIndex As Integer In _affectedIndices
                    For Each segment As GarmeRen.LineSegment In _oldLines(sourceIndex)
                        segment.GroupIndex = _destinationIndex
                        segment.ColorArgb = dstGroup.ColorArgb
                        segment.LineType = dstGroup.LineType
                        segment.LineWidth = dstGroup.LineWidth
                        _mergedLines.Add(segment)
                    Next
                Next

            Case GarmeRen.TipoEntidad.Superficie
                Dim dstGroup = _project.Superficies.Groups(_destinationIndex)
                _mergedSurfaces = New List(Of GarmeRen.SurfaceSegment)

                For Each sourceIndex As Integer In _affectedIndices
                    For Each segment As GarmeRen.SurfaceSegment In _oldSurfaces(sourceIndex)
                        segment.GroupIndex = _destinationIndex
                        segment.ColorArgb = dstGroup.ColorArgb
                        segment.LineType = dstGroup.LineType
                        segment.LineWidth = dstGroup.LineWidth
                        _mergedSurfaces.Add(segment)
                    Next
                Next

            Case GarmeRen.TipoEntidad.Nota
                Dim dstGroup = _project.Notas.Groups(_destinationIndex)
                _mergedNotes = New List(Of GarmeRen.NoteEntity)

                For Each sourceIndex As Integer In _affectedIndices
                    For Each note As GarmeRen.NoteEntity In _oldNotes(sourceIndex)
                        note.GroupIndex = _destinationIndex
                        note.ColorArgb = dstGroup.ColorArgb
                        _mergedNotes.Add(note)
                    Next
                Next

            Case GarmeRen.TipoEntidad.Punto
                Dim dstGroup = _project.Puntos.Groups(_destinationIndex)

                ' 1️⃣ Guardamos los Fields antiguos para reconstruir los newData correctamente.
                _oldPointFields = dstGroup.Fields.Select(Function(f) New GarmeRen.PointFieldDef With {
                    .Name = f.Name,
                    .Index = f.Index
                }).ToList()
                ' These saved values let Undo restore the destination's field list and color field
                ' name.
                _oldPointFieldName = dstGroup.ColorFieldName

                ' 2️⃣ Construimos la unión de campos (Fields)
                _mergedPointFields = New List(Of GarmeRen.PointFieldDef)()

                ' Example: destination fields [Au, Cu] and a source with [cu, Ag] give Au=0, Cu=1,
                ' Ag=2. Names are compared ignoring case, and the first spelling is kept.
                For Each src As Integer In _affectedIndices
                    Dim srcFields As List(Of GarmeRen.PointFieldDef) = _project.Puntos.Groups(src).Fields
                    Dim srcNames As List(Of String) = srcFields.Select(Function(f) f.Name).ToList()

                    ' Si el grupo origen no tiene campos, buscamos si tiene datos, y le damos "Dato"
                    If srcNames.Count = 0 Then
                        ' A group with no field definitions adds a single "Dato" field only if any
                        ' of its points has data; otherwise it adds no field.
                        Dim oldPoints As List(Of GarmeRen.PointEntity) = _oldPoints(src)
                        Dim hasData As Boolean = oldPoints.Any(Function(p As GarmeRen.PointEntity) p.HasData)
                        If hasData Then srcNames.Add("Dato")
                    End If

                    For Each name As String In srcNames
                        ' Si no existe este campo en la lista final, lo añadimos
                        If Not _mergedPointFields.Any(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                            ' Each Index equals its list position, so merged indices have no gaps
                            ' and match positions in the new value arrays.
                            _mergedPointFields.Add(New GarmeRen.PointFieldDef With {
                                .Name = name,
                                .Index = _mergedPointFields.Count
                            })
                        End If
                    Next
                Next

                ' 3️⃣ Generamos los puntos fusionados
                _mergedPoints = New List(Of GarmeRen.PointEntity)
                ' Each point's values are rebuilt into an array sized to the merged field count,
                ' and slots for fields its group lacked stay Nothing.
                For Each srcIndex As Integer In _affectedIndices
                    For Each p As GarmeRen.PointEntity In _oldPoints(srcIndex)
                        Dim newData As Double?() = New Double?(_mergedPointFields.Count - 1) {}

                        ' Vamos mapeando los datos antiguos a sus nuevos índices
                        Dim srcGroupForP = _project.Puntos.Groups(srcIndex)
                        ' Old values are read at the field's old index and written at the merged
                        ' index of the same name. In the example above, a source point's cu value
                        ' moves to index 1 and its Ag value to index 2. The First lookup always
                        ' finds a match, because every field name of a group with definitions was
                        ' added to the union.
                        For Each fDef As GarmeRen.PointFieldDef In srcGroupForP.Fields
                            Dim newIdx As Integer = _mergedPointFields.First(Function(f) String.Equals(f.Name, fDef.Name, StringComparison.OrdinalIgnoreCase)).Index
                            newData(newIdx) = GarmeRen.PointDisplay.Value(p, fDef.Index)
                        Next

                        ' Para puntos antiguos sin el concepto de Fields pero que tenían un dato (Lectura antigua)
                        If srcGroupForP.Fields.Count = 0 AndAlso p.HasData Then
                            Dim newIdx As Integer = _mergedPointFields.First(Function(f) String.Equals(f.Name, "Dato", StringComparison.OrdinalIgnoreCase)).Index
                            newData(newIdx) = New Double?(p.DataValue)
                        End If

                        ' Point size and color come from the destination group, matching how the
                        ' other kinds are restyled.
                        p.Values = newData
                        p.GroupIndex = _destinationIndex
                        p.PointSize = dstGroup.PointSize
                        p.ColorArgb = dstGroup.ColorArgb
                        p.PointSize = dstGroup.PointSize

                        _mergedPoints.Add(p)
                    Next
                Next

            Case GarmeRen.TipoEntidad.Triangulo
                Dim dstGroup = _project.Triangulos.Groups(_destinationIndex)
                _mergedTriangles = New List(Of GarmeRen.Triangle)

                ' Triangles take the destination color for both their stored color and their
                ' render color.
                For Each sourceIndex As Integer In _affectedIndices
                    For Each triangle As GarmeRen.Triangle In _oldTriangles(sourceIndex)
                        triangle.GroupIndex = _destinationIndex
                        triangle.ColorArgb = dstGroup.ColorArgb
                        triangle.RenderColorArgb = dstGroup.ColorArgb
                        _mergedTriangles.Add(triangle)
                    Next
                Next
        End Select
    End Sub
End Class
