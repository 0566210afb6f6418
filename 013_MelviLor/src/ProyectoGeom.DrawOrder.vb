' Keeps the project's per-type group collections, the user-controlled draw order of those groups
' and some geometry helpers. The constructor registers one collection per entity type in
' _collections, and GetGroup, GetGroups and IsGroupDeleted read every group through that registry.
' Draw order lives in _drawItems, whose Order values every reordering method renumbers to 1..n.
' GetDrawItemsOrdered sorts by Order, so a snapshot taken from it can later be handed back to
' ApplyDrawOrder. ApplyGroupColor pushes a group color down to the individual points or triangles.
' GetCentroYRadio turns the accumulated 3D bounds into a center and radius.
Imports System.Collections.ObjectModel
Imports GarmeRen
Imports MelviLor.ModeloGeometria
Partial Public Class ProyectoGeom
    Implements IDisposable

    Private _DrawingGrid As New DrawingCoordinateGrid
    Private _blockRenderRevision As Long = -1L


    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so readers can enumerate it before any markers
    ''' are assigned.
    ''' </summary>
    Private _liveMachines As IReadOnlyList(Of LiveMachineMarker) = Array.Empty(Of LiveMachineMarker)()

    ' Planificacion de sondeos: estado editable por grupo antes de aplicar la fila automaticamente.
    Private ReadOnly _sondeoPlanningDrafts As New Dictionary(Of SondeoGroup, SondeoPlanningDraft)()

    ' Grid planificador: una sesion (buffer + FSM de activacion de celdas) y una ventana por sondeo.
    ' La sesion es global al grupo (no por grid abierto) porque la intencion es que las celdas
    ' activas de un sondeo se queden igual aunque se cierre la ventana.
    Private ReadOnly _gridPlanningSessions As New Dictionary(Of SondeoGroup, SondeoGridPlanningSession)()
    Private ReadOnly _gridPlanningWindows As New Dictionary(Of SondeoGroup, SondeoGridPlanningWindow)()

    ' Directorio por defecto por tipo de dialogo (Abrir/Guardar/Exportar/...).

    Private ReadOnly _drawItems As New List(Of DrawItem)

    ''' <summary>
    ''' Public lock object, so that code outside this class can lock on the same geometry monitor.
    ''' </summary>
    Public ReadOnly SyncGeom As New Object

    Private ReadOnly _selectedEntities As New HashSet(Of EntityRef)   ' Lista de entidades seleccionadas.
    Private ReadOnly _groupBoundsCacheLock As New Object
    ''' <summary>
    ''' Cached bounds per entity, with a Valido flag. All access goes through _groupBoundsCacheLock,
    ''' and InvalidateGroupBoundsCache empties the whole cache at once.
    ''' </summary>
    Private ReadOnly _groupBoundsCache As New Dictionary(Of EntityRef, (Min As Point3D, Max As Point3D, Valido As Boolean))

    ''' <summary>
    ''' _collections is a field initializer, so it already exists when these Register calls run,
    ''' even though it is declared further down.
    ''' </summary>
    Public Sub New()
        _Sesion = GenerarSesion()
        Me.Register(TipoEntidad.Linea, New LineGroupCollection(Lineas))
        Me.Register(TipoEntidad.Superficie, New SurfaceGroupCollection(Superficies))
        Me.Register(TipoEntidad.Punto, New PointGroupCollection(Puntos))
        Me.Register(TipoEntidad.Nota, New NoteGroupCollection(Notas))
        Me.Register(TipoEntidad.Triangulo, New TriangleGroupCollection(Triangulos))
        Me.Register(TipoEntidad.Bloque, New BlockGroupCollection(Bloques))
        Me.Register(TipoEntidad.Capa, New CapaGroupCollection(Capas))
        Me.Register(TipoEntidad.Sondeo, New SondeoGroupCollection(Sondeos))
        Me.Register(TipoEntidad.Imagen, New RasterGroupCollection(Rasters))
    End Sub

    ''' <summary>
    ''' Builds a 4-character tag from a 36-symbol alphabet, giving 36^4 = 1,679,616 possible values.
    ''' A new Random seeded from a fresh Guid's hash keeps two instances created close together from
    ''' sharing a seed.
    ''' </summary>
    Private Shared Function GenerarSesion() As String
        Const longitudIndicadorSesion As Integer = 4
        Const caracteresIndicadorSesion As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Dim generadorAleatorio As New Random(Guid.NewGuid().GetHashCode())
        Dim indicadorSesion As String = New String(Enumerable.Range(1, longitudIndicadorSesion).
            Select(Function(i) caracteresIndicadorSesion(generadorAleatorio.Next(0, caracteresIndicadorSesion.Length))).ToArray())

        Return indicadorSesion
    End Function

    Public Sub Register(entidad As TipoEntidad, collection As IEntityGroupCollection)
        ' Uses the dictionary indexer, so registering the same type again replaces the earlier
        ' collection instead of throwing.
        _collections(entidad) = collection
    End Sub

    ''' <summary>
    ''' Compares in order and relies on EntityKey equality. A Nothing on either side gives False,
    ''' even when both sides are Nothing.
    ''' </summary>
    Public Shared Function DrawOrdersEqual(first As IEnumerable(Of EntityKey), second As IEnumerable(Of EntityKey)) As Boolean
        If first Is Nothing OrElse second Is Nothing Then
            Return False
        End If

        Return first.SequenceEqual(second)
    End Function

#Region "Metodos Publico"
    ''' <summary>
    ''' Aplica el color a nivel de grupo.
    ''' Vacía los colores individuales si el tipo lo permite.
    ''' </summary>
    Public Sub ApplyGroupColor(tipo As TipoEntidad, groupIndex As Integer, argb As Integer)
        ' GetGroup returns Nothing for an unregistered type or an out-of-range index, so nothing
        ' is changed in those cases.
        Dim g = GetGroup(tipo, groupIndex)
        If g Is Nothing Then Exit Sub

        g.ColorArgb = argb

        Select Case tipo
            Case TipoEntidad.Punto
                If Puntos Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= Puntos.Groups.Count Then Return

                Dim pg = Puntos.Groups(groupIndex)
                ' A point group bound to a color legend keeps its per-point colors, and only the
                ' group-level ColorArgb above changes.
                If Not String.IsNullOrEmpty(pg.ColorLegendName) Then Return

                pg.UseGroupColor = True

                For i = pg.StartIndex To pg.StartIndex + pg.Count - 1
                    If i < 0 OrElse i >= Puntos.Points.Count Then Continue For
                    Dim p = Puntos.Points(i)
                    ' Each element is copied out, changed and written back, so the change reaches
                    ' the stored list even if points are value types. A zero color clears the
                    ' individual override.
                    p.ColorArgb = 0
                    Puntos.Points(i) = p
                Next

            Case TipoEntidad.Nota
                Notas.Groups(groupIndex).UseGroupColor = True

            Case TipoEntidad.Triangulo
                If Triangulos Is Nothing Then Return
                If groupIndex < 0 OrElse groupIndex >= Triangulos.Groups.Count Then Return

                Dim triGroup = Triangulos.Groups(groupIndex)

                ' Asignar el color del grupo a cada triángulo del grupo
                For i = triGroup.StartIndex To triGroup.StartIndex + triGroup.Count - 1
                    ' Indices outside the triangle list are skipped rather than throwing.
                    If i < 0 OrElse i >= Triangulos.Triangles.Count Then Continue For
                    Dim t = Triangulos.Triangles(i)
                    t.ColorArgb = argb
                    Triangulos.Triangles(i) = t
                Next

                ' Triangle render colors are recomputed after the group color is stamped on each
                ' triangle. The group's color buffers are then invalidated so the new colors are
                ' uploaded.
                Triangulos.UpdateRenderColorsFromSun(220, 50, 0.6, True)
                ' Invalidar buffers de color en el grupo
                triGroup.InvalidateColors()
                ' Notificar los cambios de los triangulos del grupo a la triangulacion
                NotifyTriangulacionModificada(groupIndex)
        End Select
    End Sub

#Region "Metodos relacionados con las colecciones IEntityGroup"

    Private ReadOnly _collections As New Dictionary(Of TipoEntidad, IEntityGroupCollection)
    ''' <summary>
    ''' Returns Nothing instead of throwing when the type is not registered or the index is out of
    ''' range.
    ''' </summary>
    Public Function GetGroup(tipo As TipoEntidad, groupIndex As Integer) As IEntityGroup
        If Not _collections.ContainsKey(tipo) Then Return Nothing
        Dim col = _collections(tipo).Groups
        If groupIndex < 0 OrElse groupIndex >= col.Count Then Return Nothing
        Return col(groupIndex)
    End Function

    Public Function GetGroups(entidad As TipoEntidad) As IList(Of IEntityGroup)
        ' Unlike GetGroup, this throws KeyNotFoundException when the type was never registered.
        Return _collections(entidad).Groups
    End Function
    Public Function GetAllGroupCollections() As IDictionary(Of TipoEntidad, IEntityGroupCollection)
        ' Returns the registry dictionary itself, so callers that change it change this project's
        ' registrations.
        Return _collections
    End Function
#End Region

    ''' <summary>
    ''' Mueve un entidad de la coleccion entre los indices dados.
    ''' </summary>
    Public Sub MoveDrawItem(srcIndex As Integer, dstIndex As Integer)
        ' Indices are list positions. After the move the loop renumbers Order, so position and
        ' Order agree again. For example, with A,B,C,D and a move from 0 to 2, removing A gives
        ' B,C,D and inserting at 2 gives B,C,A,D.
        If srcIndex < 0 OrElse srcIndex >= _drawItems.Count _
           OrElse dstIndex < 0 OrElse dstIndex >= _drawItems.Count _
           OrElse srcIndex = dstIndex Then Return

        Dim it = _drawItems(srcIndex)
        _drawItems.RemoveAt(srcIndex)
        _drawItems.Insert(dstIndex, it)
        For i = 0 To _drawItems.Count - 1
            _drawItems(i).Order = i + 1
        Next
    End Sub
    Public Sub MoveDrawItemBefore(srcKey As EntityKey, dstKey As EntityKey)
        Dim srcIndex = _drawItems.FindIndex(Function(x) x.Key = srcKey)
        Dim dstIndex = _drawItems.FindIndex(Function(x) x.Key = dstKey)

        If srcIndex < 0 OrElse dstIndex < 0 OrElse srcIndex = dstIndex Then Return

        Dim it = _drawItems(srcIndex)
        _drawItems.RemoveAt(srcIndex)

        ' Removing the source shifts later items down by one. For example, with A,B,C,D and A
        ' placed before C, src=0 and dst=2, and removal leaves B,C,D. dst becomes 1, giving
        ' B,A,C,D; without the adjustment A would land after C.
        If srcIndex < dstIndex Then dstIndex -= 1

        _drawItems.Insert(dstIndex, it)
        For i = 0 To _drawItems.Count - 1
            _drawItems(i).Order = i + 1
        Next
    End Sub

    Public Function GetDrawOrderSnapshot() As List(Of EntityKey)
        Return GetDrawItemsOrdered().Select(Function(item) item.Key).ToList()
    End Function

    ''' <summary>
    ''' Keys that appear twice or match no item are ignored. Items the caller left out keep their
    ''' current relative order after the listed ones. For example, with A,B,C and keys [C, X, C],
    ''' the result is C,A,B.
    ''' </summary>
    Public Sub ApplyDrawOrder(orderedKeys As IEnumerable(Of EntityKey))
        If orderedKeys Is Nothing Then Throw New ArgumentNullException(NameOf(orderedKeys))

        Dim orderedKeyList As List(Of EntityKey) = orderedKeys.ToList()
        Dim reordered As New List(Of DrawItem)()
        Dim usedKeys As New HashSet(Of EntityKey)()

        For Each key As EntityKey In orderedKeyList
            If usedKeys.Contains(key) Then Continue For

            Dim item As DrawItem = _drawItems.FirstOrDefault(Function(x) x.Key = key)
            If item Is Nothing Then Continue For

            reordered.Add(item)
            usedKeys.Add(key)
        Next

        For Each item As DrawItem In GetDrawItemsOrdered()
            If usedKeys.Contains(item.Key) Then Continue For

            reordered.Add(item)
            usedKeys.Add(item.Key)
        Next

        _drawItems.Clear()
        _drawItems.AddRange(reordered)

        For i As Integer = 0 To _drawItems.Count - 1
            _drawItems(i).Order = i + 1
        Next
    End Sub

    Public Function GetDrawItemsOrdered() As List(Of DrawItem)
        ' OrderBy is stable, so items with equal Order stay in their list sequence.
        Return _drawItems.OrderBy(Function(x) x.Order).ToList()
    End Function
    Public Sub EnsureDrawItem(tipo As TipoEntidad, groupIndex As Integer)
        ' Matches only on Tipo and GroupIndex, so the third part of the key plays no role in
        ' detecting an existing item.
        If _drawItems.Any(Function(x) x.Key.Tipo = tipo AndAlso x.Key.GroupIndex = groupIndex) Then Return

        ' A new item always goes after the current maximum Order, even when gaps exist. An empty
        ' list starts at 1.
        Dim nuevoorden As Integer = If(_drawItems.Count = 0, 1, _drawItems.Max(Function(x) x.Order) + 1)
        _drawItems.Add(New DrawItem(Me, New EntityKey(tipo, groupIndex, ""), nuevoorden))
    End Sub

    Public Sub RemoveDrawItemsFrom(index As Integer)
        ' index equal to Count is accepted as a no-op. Removal is by list position and leaves the
        ' Order of the remaining items unchanged.
        If index < 0 OrElse index > _drawItems.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
        If index = _drawItems.Count Then Return
        _drawItems.RemoveRange(index, _drawItems.Count - index)
    End Sub

    Public Sub RemoveDrawItem(tipo As TipoEntidad, groupIndex As Integer)
        ' Removes every matching item and does not renumber, so gaps in Order can remain until the
        ' next move or ApplyDrawOrder.
        _drawItems.RemoveAll(Function(x) x.Key.Tipo = tipo AndAlso x.Key.GroupIndex = groupIndex)
    End Sub

    ''' <summary>
    ''' Points with NaN or infinite coordinates are ignored. The first finite point seeds all six
    ''' limits, and ByRef makes the caller's structure receive the update.
    ''' </summary>
    Private Sub ActualizarBounds3D(ByRef b As Bounds3D, p As Point3D)
        If Not IsFinite(p.X) OrElse Not IsFinite(p.Y) OrElse Not IsFinite(p.Z) Then Return

        If Not b.TieneDatos Then
            b.MinX = p.X
            b.MaxX = p.X
            b.MinY = p.Y
            b.MaxY = p.Y
            b.MinZ = p.Z
            b.MaxZ = p.Z
            b.TieneDatos = True
        Else
            If p.X < b.MinX Then b.MinX = p.X
            If p.X > b.MaxX Then b.MaxX = p.X
            If p.Y < b.MinY Then b.MinY = p.Y
            If p.Y > b.MaxY Then b.MaxY = p.Y
            If p.Z < b.MinZ Then b.MinZ = p.Z
            If p.Z > b.MaxZ Then b.MaxZ = p.Z
        End If
    End Sub

    ''' <summary>
    ''' The center is the midpoint of the box and the radius is half its diagonal. For example,
    ''' bounds 0..4, 0..3, 0..0 give center (2, 1.5, 0) and radius 2.5.
    ''' </summary>
    Public Function GetCentroYRadio() As (Centro As Numerics.Vector3, Radio As Single)
        If Not _limites3D.TieneDatos Then
            Return (New Numerics.Vector3(0.0F, 0.0F, 0.0F), 1.0F)    ' Valor por defecto
        End If

        Dim cx = (_limites3D.MinX + _limites3D.MaxX) * 0.5
        Dim cy = (_limites3D.MinY + _limites3D.MaxY) * 0.5
        Dim cz = (_limites3D.MinZ + _limites3D.MaxZ) * 0.5

        Dim dx = _limites3D.MaxX - _limites3D.MinX
        Dim dy = _limites3D.MaxY - _limites3D.MinY
        Dim dz = _limites3D.MaxZ - _limites3D.MinZ

        Dim radioCalculado = Math.Sqrt(dx * dx + dy * dy + dz * dz) * 0.5
        ' A box with zero size, such as one made from a single point, gets radius 1 so callers
        ' never receive a zero radius.
        If radioCalculado <= 0.0 Then radioCalculado = 1.0

        Return (New Numerics.Vector3(cx, cy, cz), radioCalculado)
    End Function

    Private Sub InvalidateGroupBoundsCache()
        SyncLock _groupBoundsCacheLock
            _groupBoundsCache.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unknown types and out-of-range indices count as not deleted.
    ''' </summary>
    Public Function IsGroupDeleted(tipo As TipoEntidad, groupIndex As Integer) As Boolean
        If Not _collections.ContainsKey(tipo) Then Return False
        Dim col = _collections(tipo).Groups
        If groupIndex < 0 OrElse groupIndex >= col.Count Then Return False
        Return col(groupIndex).Deleted
    End Function

#End Region

#Region "Limpieza y Dispose"

    Private _disposed As Boolean = False

#End Region

End Class
