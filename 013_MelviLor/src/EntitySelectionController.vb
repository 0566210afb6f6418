Imports GarmeRen
Imports Point3D = GarmeRen.Point3D

''' <summary>
''' Estado y geometría de selección por clic/rectángulo/polígono. Compartido por todos los
''' visores 2D (Puntos, Líneas, Sondeos, Planta, Corte, Superficies...): en vez de que cada
''' visor cablee Down/Move/Finish haciendo hit-testing por su cuenta, cada visor enlaza los eventos
''' brutos del control (MouseDown/Move, KeyDown escape/borrar, el doble clic de cierre) a los
''' métodos de aquí, que centralizan el ciclo de la región y su aplicación al
''' <see cref="ProyectoGeom.SelectedEntities"/>. El visor conserva lo propio: proyectar cada
''' <see cref="Point3D"/> a su plano y dibujar.
''' <para/>
''' Métodos neutros frente a la proyección: <see cref="Down(PointF, Func(Of Point3D, PointF), Object, Boolean, Boolean, Boolean)"/>,
''' <see cref="Move(PointF, Object)"/>, <see cref="FinishRectangle(PointF, Object)"/>, <see
''' cref="FinishPolygon(Object)"/>, <see cref="Cancel"/> y <see cref="Clear"/>; el visor pasa
''' la proyección, así que no conocen el plano. <see cref="SelectRegion(PointF(), Func(Of Point3D, PointF), Boolean, Boolean)"/> /
''' <see cref="Pick(PointF, Func(Of Point3D, PointF), Boolean, Boolean, Func(Of Point3D, Double), Boolean)"/> quedan
''' para el test directo; ambos recorren <see cref="Shapes"/> y aplican el resultado con <see cref="Apply"/>.
''' </summary>
Public NotInheritable Class EntitySelectionController
    Public Delegate Sub ChangedEventHandler()

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _region As New List(Of PointF)()
    Private _owner As Object
    Private _projector As Func(Of Point3D, PointF)
    Private _add As Boolean
    Private _subtract As Boolean

    ''' <summary>
    ''' Modo activo. Cambiarlo (SetMode) cancela una selección a medias, así que una transición
    ''' de modo nunca deja una región huérfana.
    ''' </summary>
    Public ReadOnly Property Mode As GeometrySelectionMode = GeometrySelectionMode.Pointer

    ''' <summary>
    ''' Se emite cuando cambian el modo, la región en curso o la selección, para que el visor
    ''' refresque herramientas y dibujo.
    ''' </summary>
    Public Event Changed As ChangedEventHandler

    Public Sub New(project As ProyectoGeom)
        _project = project
    End Sub

    Public Sub SetMode(value As GeometrySelectionMode)
        ' Cancelling first keeps a region drawn in one mode from being read under the rules of
        ' another.
        Cancel()
        _Mode = value
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Cancela la región sin tocar la selección ya hecha (escape, o cambio de vista).
    ''' </summary>
    Public Sub Cancel()
        _region.Clear()
        _owner = Nothing
        _projector = Nothing
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Deselecciona todo y cancela cualquier región a medias.
    ''' </summary>
    Public Sub Clear()
        _project.ClearSelection()
        Cancel()
    End Sub

    ''' <summary>
    ''' ¿Hay región trazándose en este lienzo? Un lienzo por visor que comparte el control,
    ''' así que cada visor solo dibuja su propia región.
    ''' </summary>
    Public Function HasRegion(view As Object) As Boolean
        ' Ownership is by reference, so only the view that started the region sees it.
        Return ReferenceEquals(view, _owner) AndAlso _region.Count > 0
    End Function

    ''' <summary>
    ''' La región en curso es un recuadro (dos vértices).
    ''' </summary>
    Public Function IsRectangle(view As Object) As Boolean
        Return HasRegion(view) AndAlso Mode = GeometrySelectionMode.Rectangle
    End Function

    ''' <summary>
    ''' Vértices de la región para dibujarla: un recuadro entero se expande a sus cuatro
    ''' esquinas y un polígono se dibuja tal como se recorre.
    ''' </summary>
    Public Function RegionPoints(view As Object) As PointF()
        If Not HasRegion(view) Then Return Array.Empty(Of PointF)()
        If Mode = GeometrySelectionMode.Rectangle Then
            Dim a = _region(0)
            Dim b = _region(1)
            ' The corners are listed around the perimeter, so the outline never crosses itself.
            Return {a, New PointF(b.X, a.Y), b, New PointF(a.X, b.Y)}
        End If
        Return _region.ToArray()
    End Function

    ''' <summary>
    ''' Un polígono se cierra pulsando sobre el vértice inicial (radio de 8 px),
    ''' siempre que la región, sin el vértice en curso, sea válida.
    ''' </summary>
    Public Function CanClose(point As PointF, view As Object) As Boolean
        ' Four entries are at least three fixed vertices plus the live one. The live vertex is
        ' left out of the validity test.
        Return HasRegion(view) AndAlso Mode = GeometrySelectionMode.Polygon AndAlso
            _region.Count >= 4 AndAlso
            Distance(point, _region(0), _region(0)) <= 8 AndAlso
            GeometrySelectionRegion.Valid(_region.Take(_region.Count - 1).ToArray())
    End Function

    ''' <summary>
    ''' Pulsación: inicia el modo en curso (arrastre o primer vértice de polígono). La proyección
    ''' define el plano del trazo y la capturamos con la región, así que el cierre y la selección
    ''' final lo reusan solos sin que el visor lo argumente cada vez.
    ''' </summary>
    Public Sub Down(point As PointF,
                    projector As Func(Of Point3D, PointF),
                    view As Object,
                    add As Boolean,
                    subtract As Boolean,
                    Optional doubleClick As Boolean = False)
        ' A double click with no region in progress, or any press in Pointer mode, starts nothing.
        If Mode = GeometrySelectionMode.Pointer OrElse (doubleClick AndAlso _region.Count = 0) Then Return
        If Not HasRegion(view) Then
            ' There is only one region at a time, so starting in another view drops that view's
            ' region.
            Cancel()
            _owner = view
            _projector = projector
            _add = add
            _subtract = subtract
            ' The region always ends in a live vertex that Move drags. A first click stores the
            ' anchor plus that live copy, so a rectangle is exactly _region(0) and _region(1), and
            ' a polygon's fixed vertices are all but the last.
            _region.Add(point)
            _region.Add(point)
        ElseIf Mode = GeometrySelectionMode.Polygon Then
            If doubleClick OrElse CanClose(point, view) Then
                FinishPolygon(view)
                Return
            End If
            ' A click fixes the live vertex where the user clicked and opens a new live vertex at
            ' the same spot.
            _region(_region.Count - 1) = point
            _region.Add(point)
        End If
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Movimiento: lleva el vértice en curso; si el polígono se puede cerrar, se encaja
    ''' sobre el vértice inicial para que el clic lo detecte.
    ''' </summary>
    Public Sub Move(point As PointF, view As Object)
        If Not HasRegion(view) Then Return
        ' Snapping the live vertex onto the start shows the polygon closed and places the cursor
        ' where CanClose accepts it.
        _region(_region.Count - 1) = If(CanClose(point, view), _region(0), point)
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Cierra el dibujo del recuadro: descarta la región y aplica su selección; un clic puro
    ''' (menos de 3 px) selecciona el elemento bajo el cursor en vez del área, para tolerar la
    ''' imprecisión del ratón.
    ''' </summary>
    Public Sub FinishRectangle(point As PointF, view As Object)
        If Not IsRectangle(view) Then Return
        _region(1) = point

        ' Cancel clears the region, projector and modifiers, and makes HasRegion false, so
        ' everything needed afterwards is read first.
        Dim region = RegionPoints(view)
        Dim projector = _projector
        Dim add = _add
        Dim subtract = _subtract
        Dim origin = _region(0)
        Cancel()
        ' A drag under 3 px from the anchor counts as a click. It is picked by draw order, since
        ' no depth is passed.
        If Distance(point, origin, origin) < 3 Then
            Pick(point, projector, add, subtract, Nothing, False)
        Else
            SelectRegion(region, projector, add, subtract)
        End If
    End Sub

    ''' <summary>
    ''' Cierra el polígono ya dibujado y aplica su selección; para el doble clic. Devuelve si se
    ''' aplicó (con una región no válida no lo es).
    ''' </summary>
    Public Function FinishPolygon(view As Object) As Boolean
        If Not HasRegion(view) OrElse Mode <> GeometrySelectionMode.Polygon Then Return False
        Dim region = _region.Take(_region.Count - 1).ToArray()
        ' An invalid region is left in place so the user can keep drawing.
        If Not GeometrySelectionRegion.Valid(region) Then Return False
        Dim projector = _projector
        Dim add = _add
        Dim subtract = _subtract
        Cancel()
        SelectRegion(region, projector, add, subtract)
        Return True
    End Function

    ''' <summary>
    ''' Selecciona las entidades visibles que casan con la región, proyectando cada
    ''' una con el <paramref name="projector"/>. La definición por-entidad vive en
    ''' <see cref="Shapes"/> y el resultado se aplica con <see cref="Apply"/>.
    ''' </summary>
    Public Sub SelectRegion(region() As PointF,
                            projector As Func(Of Point3D, PointF),
                            Optional add As Boolean = False,
                            Optional subtract As Boolean = False)
        If Not GeometrySelectionRegion.Valid(region) Then Return
        Dim hits As New HashSet(Of EntityRef)()
        For Each shape In Shapes()
            ' A group yields many shapes under one key. Once the key is hit, its remaining shapes
            ' are not projected.
            If Not hits.Contains(shape.Key) AndAlso GeometrySelectionRegion.Matches(region, shape.Points.Select(projector).ToArray(), shape.Closed) Then hits.Add(shape.Key)
        Next
        Apply(hits, add, subtract)
    End Sub

    ''' <summary>
    ''' Selecciona la entidad más cercana al punto, tolerando hasta 8 píxeles. Sin
    ''' <paramref name="depth"/> prefiere la entidad dibujada encima y, a igual orden, la más
    ''' cercana (las figuras cerradas con el punto dentro cuentan como distancia cero). Con
    ''' <paramref name="depth"/> prefiere la más próxima en profundidad, interpolada en los
    ''' triángulos; <paramref name="perspective"/> interpola en perspectiva y descarta lo que
    ''' queda detrás de la cámara.
    ''' </summary>
    Public Sub Pick(point As PointF,
                    projector As Func(Of Point3D, PointF),
                    Optional add As Boolean = False,
                    Optional subtract As Boolean = False,
                    Optional depth As Func(Of Point3D, Double) = Nothing,
                    Optional perspective As Boolean = False)
        ' bestDistance starts at the 8 px tolerance, and bestOrder starts below -1 so the first
        ' candidate always wins.
        Dim bestKey As EntityRef? = Nothing
        Dim bestDistance = 8.0
        Dim bestDepth = Double.PositiveInfinity
        Dim bestOrder = Integer.MinValue

        ' A higher index in GetDrawItemsOrdered ranks as drawn on top. ToDictionary throws if two
        ' draw items share a type and group index.
        Dim drawOrder = _project.GetDrawItemsOrdered() _
            .Select(Function(item, index) (Key:=New EntityRef With {.Tipo = item.Key.Tipo, .GroupIndex = item.Key.GroupIndex}, Order:=index)) _
            .ToDictionary(Function(item) item.Key, Function(item) item.Order)

        For Each shape In Shapes()
            Dim points = shape.Points.Select(projector).ToArray()
            ' One non-finite projected coordinate drops the whole shape. This also keeps
            ' shape.Points non-empty for the Average below.
            If points.Length = 0 OrElse points.Any(Function(p) Not IsFinite(p.X) OrElse Not IsFinite(p.Y)) Then Continue For

            Dim pointDistance = If(shape.Closed AndAlso GeometrySelectionRegion.Contains(points, point), 0.0, Double.PositiveInfinity)
            If points.Length = 1 Then pointDistance = Distance(point, points(0), points(0))
            For i = 1 To points.Length - 1
                pointDistance = Math.Min(pointDistance, Distance(point, points(i - 1), points(i)))
            Next
            If shape.Closed Then pointDistance = Math.Min(pointDistance, Distance(point, points.Last(), points(0)))
            ' Eight pixels is the pick tolerance. A closed shape containing the click has distance
            ' zero.
            If pointDistance > 8 Then Continue For

            ' By default depth is the average over the vertices. Quads such as block faces always
            ' keep this value.
            Dim depthValue = If(depth Is Nothing, 0.0, shape.Points.Average(depth))
            If depth IsNot Nothing AndAlso shape.Closed AndAlso shape.Points.Length = 3 AndAlso pointDistance = 0 Then
                Dim p0 = points(0)
                Dim p1 = points(1)
                Dim p2 = points(2)
                Dim area = (CDbl(p1.X) - p0.X) * (p2.Y - p0.Y) - (CDbl(p1.Y) - p0.Y) * (p2.X - p0.X)
                ' A triangle that is edge-on on screen has no usable weights and keeps the
                ' averaged depth.
                If Math.Abs(area) > 0.000001 Then
                    ' Barycentric weights from signed areas: a weighs p0, b weighs p1, and 1 - a -
                    ' b weighs p2. For example, with p0 (0,0), p1 (10,0), p2 (0,10) and the click
                    ' at (2,3), area is 100, a is 0.5 and b is 0.2, so p2 gets 0.3.
                    Dim a = ((CDbl(p1.X) - point.X) * (p2.Y - point.Y) - (CDbl(p1.Y) - point.Y) * (p2.X - point.X)) / area
                    Dim b = ((CDbl(p2.X) - point.X) * (p0.Y - point.Y) - (CDbl(p2.Y) - point.Y) * (p0.X - point.X)) / area
                    Dim depths = shape.Points.Select(depth).ToArray()
                    ' Perspective interpolation blends 1/depth, which needs every vertex depth
                    ' above zero. Otherwise it falls back to a linear blend of the depths.
                    depthValue = If(perspective AndAlso depths.All(Function(value) value > 0),
                                    1 / (a / depths(0) + b / depths(1) + (1 - a - b) / depths(2)),
                                    a * depths(0) + b * depths(1) + (1 - a - b) * depths(2))
                End If
            End If
            ' In perspective, a depth of zero or less is behind the camera and cannot be picked.
            If perspective AndAlso depthValue <= 0 Then Continue For
            Dim order As Integer
            ' Shapes missing from the draw order rank below every listed item, but still above the
            ' starting bestOrder.
            If Not drawOrder.TryGetValue(shape.Key, order) Then order = -1
            ' With a depth function only the smaller depth wins, and ties keep the earlier shape.
            ' Without one, a higher draw order wins even when it is farther away. Distance only
            ' breaks ties within the same order, and at equal distance the later shape wins.
            If (depth IsNot Nothing AndAlso depthValue < bestDepth) _
               OrElse (depth Is Nothing AndAlso (order > bestOrder _
                       OrElse (order = bestOrder AndAlso pointDistance <= bestDistance))) Then
                bestKey = shape.Key
                bestDistance = pointDistance
                bestDepth = depthValue
                bestOrder = order
            End If
        Next

        ' With no hit and no modifier, the selection is cleared. With a modifier it stays the
        ' same, but Changed is still raised.
        Apply(If(bestKey.HasValue, {bestKey.Value}, Array.Empty(Of EntityRef)()), add, subtract)
    End Sub

    ''' <summary>
    ''' Aplica <paramref name="hits"/> al <see cref="ProyectoGeom.SelectedEntities"/>: sin
    ''' modificador reemplaza la selección, con resta quita los aciertos y con suma los añade;
    ''' siempre emite <see cref="Changed"/>.
    ''' </summary>
    Private Sub Apply(hits As IEnumerable(Of EntityRef), add As Boolean, subtract As Boolean)
        ' Without a modifier the result starts empty and replaces the selection. If both flags are
        ' set, subtract wins.
        Dim selection = If(add OrElse subtract, _project.SelectedEntities.ToHashSet(),
                           New HashSet(Of EntityRef)())
        If subtract Then selection.ExceptWith(hits) Else selection.UnionWith(hits)
        _project.SetSelection(selection)
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Distance from the point to segment ab, clamped to the segment's ends; with a = b it is the
    ''' distance to a. For example, with a (0,0) and b (10,0), the point (4,3) gives 3, and (14,3)
    ''' clamps to b and gives 5.
    ''' </summary>
    Private Shared Function Distance(point As PointF, a As PointF, b As PointF) As Double
        Dim dx = CDbl(b.X) - a.X
        Dim dy = CDbl(b.Y) - a.Y
        Dim length2 = dx * dx + dy * dy
        Dim t = If(length2 = 0, 0.0, Clamp(((point.X - a.X) * dx + (point.Y - a.Y) * dy) / length2, 0.0, 1.0))
        Return Math.Sqrt((point.X - a.X - t * dx) ^ 2 + (point.Y - a.Y - t * dy) ^ 2)
    End Function

    ''' <summary>
    ''' La definición por-entidad, compartida por el test directo <see cref="Pick(PointF, Func(Of Point3D, PointF), Boolean, Boolean, Func(Of Point3D, Double), Boolean)"/> y
    ''' <see cref="SelectRegion"/>: las piezas de las entidades de cada grupo visible, como sus
    ''' vértices 3D y si forman una figura cerrada. La proyección la hace el consumidor.
    ''' </summary>
    Private Iterator Function Shapes() As IEnumerable(Of (Key As EntityRef, Points As Point3D(), Closed As Boolean))
        For Each tipo In _project.GetAllGroupCollections().Keys
            Dim groups = _project.GetGroups(tipo)
            ' Skipped groups still use up their index, so groupIndex keeps matching the position
            ' in GetGroups.
            For groupIndex = 0 To groups.Count - 1
                Dim group = groups(groupIndex)
                If group Is Nothing OrElse group.Deleted OrElse Not group.Visible Then Continue For
                ' The key is per group, so hitting any piece selects the whole group.
                Dim key As New EntityRef With {.Tipo = tipo, .GroupIndex = groupIndex}
                Select Case tipo
                    Case TipoEntidad.Bloque
                        For Each block In _project.Bloques.GetBlocksOfGroup(groupIndex)
                            Dim corners = BlockSolid.Corners(block, 1.0)
                            ' Each of the six faces is yielded as a closed quad, so a click inside
                            ' any projected face hits the block.
                            For Each face In New Integer()() {New Integer() {0, 1, 3, 2}, New Integer() {4, 5, 7, 6}, New Integer() {0, 1, 5, 4}, New Integer() {2, 3, 7, 6}, New Integer() {0, 2, 6, 4}, New Integer() {1, 3, 7, 5}}
                                Yield (key, face.Select(Function(value) corners(value)).ToArray(), True)
                            Next
                        Next
                    Case TipoEntidad.Linea
                        For Each segment In _project.Lineas.GetSegmentsOfGroup(groupIndex)
                            Yield (key, {segment.StartPoint, segment.EndPoint}, False)
                        Next
                    Case TipoEntidad.Superficie
                        For Each segment In _project.Superficies.GetSegmentsOfGroup(groupIndex)
                            Yield (key, {segment.StartPoint, segment.EndPoint}, False)
                        Next
                    Case TipoEntidad.Triangulo
                        For Each triangle In _project.Triangulos.GetTrianglesOfGroup(groupIndex)
                            Yield (key, {_project.Triangulos.Vertices(triangle.V0).Position,
                                         _project.Triangulos.Vertices(triangle.V1).Position,
                                         _project.Triangulos.Vertices(triangle.V2).Position}, True)
                        Next
                    Case TipoEntidad.Punto
                        ' Inactive points cannot be selected.
                        For Each point In _project.Puntos.Points.Where(Function(p) p.GroupIndex = groupIndex AndAlso p.Active)
                            Yield (key, {point.Position}, False)
                        Next
                    Case TipoEntidad.Nota
                        For Each note In _project.Notas.Notes.Where(Function(n) n.GroupIndex = groupIndex)
                            Yield (key, {note.Position}, False)
                        Next
                    Case TipoEntidad.Sondeo
                        For Each sondeo In _project.Sondeos.GetSondeosOfGroup(groupIndex)
                            ' A drillhole without a 3D path is still hit at its X0, Y0, Z0 point.
                            Yield (key, If(sondeo.Puntos3D.Count > 0, sondeo.Puntos3D.ToArray(), {New Point3D(sondeo.X0, sondeo.Y0, sondeo.Z0)}), False)
                        Next
                    Case TipoEntidad.Imagen
                        For Each raster In _project.Rasters.Images.Where(Function(r) r.GroupIndex = groupIndex)
                            Yield (key, raster.GetWorldCorners(), True)
                        Next
                    Case TipoEntidad.Capa
                        For Each unit In _project.Capas.Groups(groupIndex).Units
                            For Each face In GalvaRo.Capas.CapaGeometry.Faces(_project.Capas.Groups(groupIndex), unit)
                                Yield (key, {face.A, face.B, face.C}, True)
                            Next
                        Next
                End Select
            Next
        Next
    End Function
End Class
