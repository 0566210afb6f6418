Imports GarmeRen
Imports MelviLor.ModeloGeometria
Imports MelviLor.ModeloGeometria.Clipping

''' <summary>
''' Resultado del cálculo de recorte de triángulos por un volumen prismático.
''' Los vértices incluyen los puntos de intersección generados; Inside/Outside
''' referencian triángulos que pueden atravesar el lado opuesto si el recorte
''' no fue por particiones.
''' </summary>
Public Class TriangleLineClipResult
    ''' <summary>
    ''' Starts as a copy of the input vertices, so original indices stay valid and new
    ''' intersection points are appended after them.
    ''' </summary>
    Public Vertices As List(Of TriVertex)
    Public Inside As New List(Of Triangle)
    Public Outside As New List(Of Triangle)
End Class

''' <summary>
''' Operaciones de dominio para recortar una triangulación por un volumen
''' prismático. El cálculo produce un resultado sobre triángulos; aplicarlo
''' enruta cada triángulo (dentro/fuera del volumen), creando un grupo para
''' los exteriores si se conservan ambos, con deshacer/rehacer completo.
''' </summary>
Public NotInheritable Class TriangleLineClipOperations

    Private Class TriangleLineClipCommand
        Implements IEditCommand

        Private ReadOnly _project As ProyectoGeom
        Private ReadOnly _inner As ClipTrianglesCommand
        Private ReadOnly _added As TriangleGroup
        Private ReadOnly _index As Integer
        Private ReadOnly _beforeSelection As EntityRef()
        Private ReadOnly _selection As EntityRef()
        Private _Description As String
        Public ReadOnly Property Description As String Implements IEditCommand.Description
            Get
                Return _Description
            End Get
        End Property

        Public Sub New(project As ProyectoGeom, vertices As List(Of TriVertex), triangles As List(Of Triangle), added As TriangleGroup, index As Integer, description As String, selection As EntityRef())
            _project = project
            _added = added
            _index = index
            _Description = description
            _inner = New ClipTrianglesCommand(project, project.Triangulos.Vertices, project.Triangulos.Triangles, vertices, triangles, description)
            ' The selection is captured when the command is built, so Undo restores what was
            ' selected before Apply.
            _beforeSelection = project.SelectedEntities.ToArray()
            _selection = selection
        End Sub

        Public Sub Execute() Implements IEditCommand.Execute
            Dim addedGroup As Boolean = False
            ' The draw item count is taken before EnsureDrawItem, so a rollback removes only
            ' the items this run added.
            Dim drawCount As Integer = _project.DrawItemCount
            Dim wasDeleted As Boolean = _added IsNot Nothing AndAlso _added.Deleted
            Try
                If _added IsNot Nothing Then
                    ' The outside index is the group count taken in Apply. On a redo the group
                    ' already exists, so it must be the same instance at that index.
                    If _project.Triangulos.Groups.Count = _index Then
                        ' Primera ejecución: el grupo aún no existe en el proyecto
                        _project.Triangulos.Groups.Add(_added)
                        addedGroup = True
                        _project.EnsureDrawItem(TipoEntidad.Triangulo, _index)
                    ElseIf _index >= _project.Triangulos.Groups.Count OrElse
                           Not ReferenceEquals(_project.Triangulos.Groups(_index), _added) Then
                        Throw New ArgumentException("SourceChanged")
                    End If
                    ' Undo only flags the group as deleted instead of removing it, which keeps
                    ' its index stable for redo.
                    _added.Deleted = False
                End If
                _inner.Execute()
                _project.SetSelection(_selection)
            Catch
                ' Fallo a mitad: se revierte el comando interno y solo se retira el
                ' grupo si esta ejecución lo añadió
                _inner.Undo()
                If addedGroup Then
                    _project.Triangulos.Groups.RemoveAt(_index)
                    _project.RemoveDrawItemsFrom(drawCount)
                ElseIf _added IsNot Nothing Then
                    _added.Deleted = wasDeleted
                End If
                Throw
            End Try
        End Sub

        Public Sub Undo() Implements IEditCommand.Undo
            If _added IsNot Nothing Then
                _added.Deleted = True
            End If
            _inner.Undo()
            _project.SetSelection(_beforeSelection)
        End Sub

    End Class

    ''' <summary>
    ''' Calcula el recorte de una copia de los vértices por el volumen. El
    ''' progreso se reporta cada 256 triángulos procesados. Lanza
    ''' OperationCanceledException si se solicita la cancelación y
    ''' ArgumentException ante índices de vértice fuera de rango o coordenadas
    ''' no finitas.
    ''' </summary>
    Public Shared Function Calculate(vertices As List(Of TriVertex), source As Triangle(), volume As MelviLor.ModeloGeometria.Clipping.PrismClipVolume, split As Boolean, Optional cancellation As Threading.CancellationToken = Nothing, Optional progress As IProgress(Of Integer) = Nothing) As TriangleLineClipResult
        cancellation.ThrowIfCancellationRequested()

        ' The input list is copied and never modified, so callers keep their vertices if the
        ' calculation throws or is cancelled.
        Dim result As New TriangleLineClipResult With {
            .Vertices = New List(Of TriVertex)(vertices)
        }

        ' Mapa de coordenada x, y, cota, color y valor a índice con vértices nuevos
        ' en el resultado; los vértices coincidentes se comparten entre triángulos
        ' en lugar de duplicarse
        Dim index As New Dictionary(Of (Double, Double, Double, Integer, Single), Integer)
        Dim makeKey As New Func(Of TriVertex, (Double, Double, Double, Integer, Single))(
            Function(v As TriVertex) As (Double, Double, Double, Integer, Single)
                ' Coordinates are rounded to 6 decimals so that points differing only by
                ' floating noise merge. X 1.0000004 and 1.0000001 both key as 1.0, provided
                ' color and value also match.
                Return (Math.Round(v.Position.X, 6), Math.Round(v.Position.Y, 6), Math.Round(v.Position.Z, 6), v.ColorArgb, v.DataValue)
            End Function)
        Dim resolveVertex As New Func(Of MelviLor.ModeloGeometria.Clipping.PrismClipVolume.ClipVertex, Integer)(
            Function(v As MelviLor.ModeloGeometria.Clipping.PrismClipVolume.ClipVertex) As Integer
                Dim ver As New TriVertex(v.GeoPoint3D, v.ColorArgb, v.DataValue)
                Dim key = makeKey(ver)
                Dim common As Integer
                If index.TryGetValue(key, common) Then
                    Return common
                Else
                    common = result.Vertices.Count
                    result.Vertices.Add(ver)
                    index.Add(key, common)
                    Return common
                End If
            End Function)
        ' Clasificación por el baricentro del triángulo
        Dim classify As New Action(Of Triangle)(
            Sub(t As Triangle)
                Dim p0 As Point3D = result.Vertices(t.V0).Position
                Dim p1 As Point3D = result.Vertices(t.V1).Position
                Dim p2 As Point3D = result.Vertices(t.V2).Position
                ' The centroid is p0 plus a third of the two edge vectors, which equals
                ' (p0+p1+p2)/3. For (0,0,0), (3,0,0), (0,3,0) it gives (1,1,0).
                Dim center As New Point3D(p0.X + (p1.X - p0.X + (p2.X - p0.X)) / 3,
                                          p0.Y + (p1.Y - p0.Y + (p2.Y - p0.Y)) / 3,
                                          p0.Z + (p1.Z - p0.Z + (p2.Z - p0.Z)) / 3)
                If volume.Contains(center) Then
                    result.Inside.Add(t)
                Else
                    result.Outside.Add(t)
                End If
            End Sub)

        For i As Integer = 0 To source.Length - 1
            cancellation.ThrowIfCancellationRequested()
            ' Reports at 0, 256, 512 and so on. The final count is reported after the loop.
            If (i And 255) = 0 AndAlso progress IsNot Nothing Then progress.Report(i)

            Dim t As Triangle = source(i)
            Dim conn = {t.V0, t.V1, t.V2}
            ' Indices are checked against the input list, not the result, before any vertex is
            ' read.
            If conn.Any(Function(idx) idx < 0 OrElse idx >= vertices.Count) Then
                Throw New ArgumentException("InvalidGeometry")
            End If
            If conn.Any(Function(idx) Double.IsNaN(vertices(idx).Position.X) OrElse Double.IsInfinity(vertices(idx).Position.X) OrElse
                        Double.IsNaN(vertices(idx).Position.Y) OrElse Double.IsInfinity(vertices(idx).Position.Y) OrElse
                        Double.IsNaN(vertices(idx).Position.Z) OrElse Double.IsInfinity(vertices(idx).Position.Z)) Then
                Throw New ArgumentException("InvalidGeometry")
            End If

            If Not split Then
                ' Sin particiones: se conserva íntegro y se clasifica por el baricentro
                classify(t)
                Continue For
            End If

            ' Pre-poblado del mapa con los índices originales de los vértices, para
            ' que las particiones reutilicen los vértices existentes
            For Each idx As Integer In conn
                Dim key = makeKey(vertices(idx))
                ' On duplicate coordinates the first original index wins, and later
                ' intersection points that round to the same key reuse it.
                If Not index.ContainsKey(key) Then
                    index.Add(key, idx)
                End If
            Next

            Dim verts = conn.Select(Function(idx) New MelviLor.ModeloGeometria.Clipping.PrismClipVolume.ClipVertex(volume.ProjectTo2D(vertices(idx).Position), vertices(idx).Position, vertices(idx).ColorArgb, vertices(idx).DataValue)).ToArray()
            For Each poly As List(Of MelviLor.ModeloGeometria.Clipping.PrismClipVolume.ClipVertex) In volume.PartitionTriangle(verts(0), verts(1), verts(2), cancellation)
                ' Fragments with fewer than three vertices have no area and produce no
                ' triangle.
                If poly.Count < 3 Then Continue For

                ' Índices en el resultado de los vértices del polígono de la partición
                Dim poss = poly.Select(resolveVertex).ToArray()

                ' Triangulación en abanico del polígono; los triángulos degenerados
                ' (área nula) se descartan antes de clasificarlos
                For i2 As Integer = 1 To poss.Length - 2
                    ' Each fan triangle starts from the source triangle so its other fields
                    ' carry over, and only the three indices change. A polygon of n vertices
                    ' yields n-2 triangles.
                    Dim t2 As Triangle = t
                    t2.V0 = poss(0)
                    t2.V1 = poss(i2)
                    t2.V2 = poss(i2 + 1)

                    Dim p0 As Point3D = result.Vertices(t2.V0).Position
                    Dim p1 As Point3D = result.Vertices(t2.V1).Position
                    Dim p2 As Point3D = result.Vertices(t2.V2).Position
                    Dim ax As Double = p1.X - p0.X
                    Dim ay As Double = p1.Y - p0.Y
                    Dim az As Double = p1.Z - p0.Z
                    Dim bx As Double = p2.X - p0.X
                    Dim by As Double = p2.Y - p0.Y
                    Dim bz As Double = p2.Z - p0.Z
                    ' The sum of the absolute cross product components is zero for collinear
                    ' points. The threshold is absolute and is not scaled to the triangle
                    ' size.
                    If Math.Abs(ay * bz - az * by) + Math.Abs(az * bx - ax * bz) + Math.Abs(ax * by - ay * bx) <= 0.000000000000000001 Then Continue For

                    classify(t2)
                Next
            Next
        Next

        cancellation.ThrowIfCancellationRequested()
        If progress IsNot Nothing Then progress.Report(source.Length)

        Return result
    End Function

    ''' <summary>
    ''' Aplica el resultado del recorte al grupo indicado mediante un comando
    ''' deshacible. Si se solicitan ambos resultados se crea un grupo adicional
    ''' con los triángulos exteriores usando el nombre indicado (se normaliza
    ''' para evitar colisiones). Al ejecutar, el comando verifica la identidad
    ''' del grupo añadido y lanza ArgumentException si ha cambiado. Devuelve el
    ''' índice del grupo exterior creado o, si no se crea, el del grupo origen.
    ''' </summary>
    Public Shared Function Apply(project As ProyectoGeom, index As Integer, result As TriangleLineClipResult, keep As TriangleLineKeep, outsideName As String, description As String) As Integer
        Dim tm As TriangleManager = project.Triangulos
        Dim sourceGroup As TriangleGroup = tm.Groups(index)

        Dim outsideGroup As TriangleGroup = Nothing
        ' Taken before the command runs. TriangleLineClipCommand adds the new group only if
        ' the count is still this value.
        Dim outsideIndex = tm.Groups.Count
        If keep = TriangleLineKeep.Both Then
            ' A JSON round trip gives an independent copy of the source group's serialized
            ' settings. The fields reset below must not carry over the source's placement or
            ' name.
            outsideGroup = System.Text.Json.JsonSerializer.Deserialize(Of TriangleGroup)(System.Text.Json.JsonSerializer.Serialize(sourceGroup))
            ' This covers the names of all groups, deleted ones included, compared ignoring
            ' case. If "Outside" exists the result is "Outside (2)", then "Outside (3)".
            Dim names As HashSet(Of String) = tm.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim outsideNameUnique As String = outsideName
            Dim i = 2
            While names.Contains(outsideNameUnique)
                outsideNameUnique = outsideName & " (" & i & ")"
                i += 1
            End While
            outsideGroup.Name = outsideNameUnique
            outsideGroup.Deleted = False
            outsideGroup.Count = 0
            outsideGroup.StartIndex = 0
            outsideGroup.HasBounds = False
        End If

        ' Triángulos de los demás grupos, seguidos de los que conserva el grupo
        ' origen y, en su caso, de los del grupo exterior
        Dim newTris As List(Of Triangle) = tm.Triangles.Where(Function(t As Triangle) t.GroupIndex <> index).ToList()
        ' With Inside or Both the source group keeps the inside part. Only Outside gives it
        ' the outside part instead.
        For Each tri As Triangle In If(keep = TriangleLineKeep.Outside, result.Outside, result.Inside)
            tri.GroupIndex = index
            newTris.Add(tri)
        Next
        If outsideGroup IsNot Nothing Then
            For Each tri As Triangle In result.Outside
                tri.GroupIndex = outsideIndex
                newTris.Add(tri)
            Next
        End If

        Dim selection As EntityRef() = If(outsideGroup Is Nothing,
            New EntityRef() {New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = index}},
            New EntityRef() {New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = index},
                             New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = outsideIndex}})

        project.EjecutarComando(New TriangleLineClipCommand(project, result.Vertices, newTris, outsideGroup, outsideIndex, description, selection))
        Return If(outsideGroup Is Nothing, index, outsideIndex)
    End Function

End Class
