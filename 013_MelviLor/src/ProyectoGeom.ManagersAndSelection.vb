' Keeps the project's geometry managers, remembered deposit, selection set, undo/redo state and
' per-group bounding boxes together on one document object. Edits are announced through the Notify
' methods, which bump a revision counter, mark the document content as changed and raise events.
' NotifyProyectoModificado also empties the group-bounds cache. GetGroupBoundingBox reads that
' cache under a lock and on a miss walks the matching manager, storing the result for the next
' call. Selection changes all pass through SetSelection, which compares old and new sets and
' raises SelectionChanged only when they differ.
Imports QuavaRex.Display
Imports GarmeRen

Imports System.Xml.Serialization
Imports QuavaRex.Labels
Imports System.Buffers
Imports System.Collections.ObjectModel

Imports System.Security.Cryptography
Imports RMFreeCore.Models
Imports MelviLor.ModeloGeometria

Partial Public Class ProyectoGeom
    Implements IDisposable

    ''' <summary>
    ''' RememberDepositReference assigns this and marks the project modified; assigning the property
    ''' directly raises no notification.
    ''' </summary>
    Public Property DefaultDeposit As RecMinDepositReference


    ''' <summary>
    ''' Keys use ordinal comparison, so they are case-sensitive: "Rasters" and "rasters" would be
    ''' two separate entries.
    ''' </summary>
    Public ReadOnly Property FileDialogDirectories As New Dictionary(Of String, String)(StringComparer.Ordinal)

    ''' <summary>
    ''' Converts the deposit with RecMinDepositReference.From and hands off to
    ''' RememberDepositReference. A null deposit or a disposed project is ignored.
    ''' </summary>
    Public Sub RememberDeposit(deposit As DepositInfo)
        If deposit Is Nothing OrElse IsDisposed Then Return

        RememberDepositReference(RecMinDepositReference.From(deposit))
    End Sub

    Public Sub RememberDepositReference(identity As RecMinDepositReference)
        If identity Is Nothing OrElse IsDisposed Then Return
        ' Object.Equals uses the reference type's own Equals if it defines one. An equal identity
        ' returns early, so choosing the same deposit again neither bumps the revision nor raises
        ' ProyectoModificado.
        If Object.Equals(DefaultDeposit, identity) Then Return

        DefaultDeposit = identity
        NotifyProyectoModificado()
    End Sub

    'Manejadores para los elementos del modelo de geometría
    Public Property Lineas As New LineManager

    Public Property Superficies As New SurfaceManager

    Public Property Puntos As New PointsManager

    Public Property Notas As New NotesManager

    Public Property Triangulos As New TriangleManager

    Public Property Bloques As New BlockManager

    Public Property Capas As New CapaManager

    Public Property Sondeos As New SondeoManager

    Public Property Rasters As New RasterImageManager

    'Instancia de la vista 3D
    Public Property Vista As ViewState

    ''' <summary>
    ''' GetGlobalBoundingBox and TieneGeometria3D read their answers from these limits.
    ''' </summary>
    Private _limites3D As Bounds3D

    Public Event ProyectoModificado As ProyectoModificadoEventHandler
    Public Event OrdenDibujoModificado As OrdenDibujoModificadoEventHandler
    Public Event TriangulacionModificada As TriangulacionModificadaEventHandler

    ''' <summary>
    ''' Changed only through Interlocked.Increment and read through Interlocked.Read, so the 64-bit
    ''' value cannot be torn, even in a 32-bit process.
    ''' </summary>
    Private _geometryRevision As Long

    Public ReadOnly Property GeometryRevision As Long
        Get
            Return System.Threading.Interlocked.Read(_geometryRevision)
        End Get
    End Property
    Public ReadOnly Property DrawItemCount As Integer
        Get
            Return _drawItems.Count
        End Get
    End Property

    ''' <summary>
    ''' Bumps the revision and raises TriangulacionModificada, but leaves the group-bounds cache
    ''' alone and raises no ProyectoModificado. Use NotifyGeometriaTriangulosModificada when vertex
    ''' positions moved.
    ''' </summary>
    Public Sub NotifyTriangulacionModificada(groupIndex As Integer)
        Threading.Interlocked.Increment(_geometryRevision)
        DocumentContentChanged()
        RaiseEvent TriangulacionModificada(groupIndex)
    End Sub

    ''' <summary>
    ''' Calls both notifiers, so the revision goes up by two and the bounds cache is cleared by the
    ''' second call.
    ''' </summary>
    Public Sub NotifyGeometriaTriangulosModificada(groupIndex As Integer)
        NotifyTriangulacionModificada(groupIndex)
        NotifyProyectoModificado()
    End Sub

#Region "Selection (multi-capable)"

    Public Event SelectionChanged As SelectionChangedEventHandler

    ' Cache of per-group bounding boxes keyed by EntityRef.

    'Identificador de la sesión que está editando un documento
    Public ReadOnly Property Sesion As String

    ' CommandManager que controla deshacer/rehacer globalmente para el documento
    Public ReadOnly Property CommandManager As New CommandManager

    Private _benchedDiagnostic As BenchedSurfaceDiagnosticDisplay
    ''' <summary>
    ''' Created on first read with this project passed in, then the same instance is returned on
    ''' every later read.
    ''' </summary>
    Public ReadOnly Property BenchedDiagnostic As BenchedSurfaceDiagnosticDisplay
        Get
            If _benchedDiagnostic Is Nothing Then _benchedDiagnostic = New BenchedSurfaceDiagnosticDisplay(Me)
            Return _benchedDiagnostic
        End Get
    End Property

    Private _elementEditor As GeometryElementEditor
    ''' <summary>
    ''' Built lazily the same way as BenchedDiagnostic, so each project has a single editor.
    ''' </summary>
    Public ReadOnly Property ElementEditor As GeometryElementEditor
        Get
            If _elementEditor Is Nothing Then _elementEditor = New GeometryElementEditor(Me)
            Return _elementEditor
        End Get
    End Property

    ''' <summary>Active legend overlays.</summary>
    <XmlIgnore>
    Public ReadOnly Property LegendOverlays As New ObservableCollection(Of LegendOverlayState)

    ''' <summary>
    ''' Returns all currently selected entities.
    ''' </summary>
    Public ReadOnly Property SelectedEntities As IReadOnlyCollection(Of EntityRef)
        Get
            ' Hands out the live set rather than a copy, so a caller that keeps the reference sees
            ' later changes made by SetSelection.
            Return _selectedEntities
        End Get
    End Property

    Public Function IsSelected(tipo As TipoEntidad, groupIndex As Integer) As Boolean
        ' A new EntityRef is built for the lookup, so a match depends on how EntityRef defines
        ' equality and hashing over Tipo and GroupIndex.
        Return _selectedEntities.Contains(New EntityRef With {.Tipo = tipo, .GroupIndex = groupIndex})
    End Function

#End Region

#Region "Undo/Redo"

    ''' <summary>Indicates whether the document has a pending undoable command.</summary>
    Public ReadOnly Property CanUndo As Boolean
        Get
            Return CommandManager.CanUndo
        End Get
    End Property

    ''' <summary>Indicates whether the document has a pending redoable command.</summary>
    Public ReadOnly Property CanRedo As Boolean
        Get
            Return CommandManager.CanRedo
        End Get
    End Property

    ''' <summary>Gets the localized description of the next command to undo.</summary>
    Public ReadOnly Property UndoDescription As String
        Get
            Return CommandManager.UndoDescription
        End Get
    End Property

    ''' <summary>Gets the localized description of the next command to redo.</summary>
    Public ReadOnly Property RedoDescription As String
        Get
            Return CommandManager.RedoDescription
        End Get
    End Property

#End Region

    Public Property MostrarListaEntidades As Boolean

    Public Property MostrarArbol As Boolean
    Public Property TreeWidth As Double

    Public Property vista3DIniciada As Boolean

    Public Property Snap As New SnapSettings

    ''' <summary>
    ''' Replaces the entire selection with the given entities.  Only raises
    ''' <see cref="SelectionChanged"/> when the selection actually changes.
    ''' </summary>
    Public Sub SetSelection(entities As IEnumerable(Of EntityRef))
        ' Collecting into a HashSet drops duplicates, and a Nothing argument is treated as an
        ' empty selection.
        Dim newSet As New HashSet(Of EntityRef)
        If entities IsNot Nothing Then
            For Each entity In entities
                newSet.Add(entity)
            Next
        End If

        ' Example: current {A, B} and new {B, C} give added [C] and removed [A], so the event
        ' fires. Passing {A, B} again leaves both lists empty, and nothing happens.
        Dim added As List(Of EntityRef) = newSet.Where(Function(x) Not _selectedEntities.Contains(x)).ToList()
        Dim removed As List(Of EntityRef) = _selectedEntities.Where(Function(x) Not newSet.Contains(x)).ToList()

        If added.Count <> 0 OrElse removed.Count <> 0 Then
            ' The existing set is refilled in place rather than replaced, so references obtained
            ' from SelectedEntities stay current.
            _selectedEntities.Clear()
            For Each item In newSet
                _selectedEntities.Add(item)
            Next
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(added, removed))
        End If
    End Sub

    ''' <summary>Clears the entire selection.</summary>
    Public Sub ClearSelection()
        ' Skips building empty diff lists when nothing is selected. SetSelection would make no
        ' change in that case anyway.
        If _selectedEntities.Count <> 0 Then
            SetSelection(Enumerable.Empty(Of EntityRef))
        End If
    End Sub

    ''' <summary>
    ''' Convenience shortcut: clears the selection and selects a single entity.
    ''' </summary>
    Public Sub SelectSingle(tipo As TipoEntidad, groupIndex As Integer)
        ' If that entity is already the only one selected, SetSelection finds no difference and
        ' raises no event.
        SetSelection(New EntityRef() {New EntityRef With {.Tipo = tipo, .GroupIndex = groupIndex}})
    End Sub


    ''' <summary>
    ''' The cache is cleared before the event is raised, so handlers that call GetGroupBoundingBox
    ''' get freshly computed boxes rather than stale ones.
    ''' </summary>
    Public Sub NotifyProyectoModificado()
        Threading.Interlocked.Increment(_geometryRevision)
        DocumentContentChanged()
        InvalidateGroupBoundsCache()
        RaiseEvent ProyectoModificado()
    End Sub
    ''' <summary>
    ''' A draw-order change only marks content as changed. It neither increments the geometry
    ''' revision nor touches cached bounds.
    ''' </summary>
    Friend Sub NotifyOrdenDibujoModificado()
        DocumentContentChanged()
        RaiseEvent OrdenDibujoModificado()
    End Sub

    ''' <summary>
    ''' Public entry point that forwards to the Friend notifier.
    ''' </summary>
    Public Sub NotificarCambioOrdenDibujo()
        NotifyOrdenDibujoModificado()
    End Sub


#Region "Bounds"

    Private Shared Function TranslateProject(key As String, ParamArray arguments() As Object) As String
        ' Looks up the key in the "ProyectoGeom" section of the localization service and passes
        ' the format arguments along.
        Return RMFreeCore.Localization.LocalizationService.T("ProyectoGeom", key, arguments)
    End Function


    ''' <summary>
    ''' The cache is checked under the lock, but the enumeration runs outside it. Two threads
    ''' missing on the same group can both compute, and the later store overwrites the earlier one.
    ''' </summary>
    Public Function GetGroupBoundingBox(tipo As TipoEntidad, groupIndex As Integer) As (Min As Point3D, Max As Point3D, Valid As Boolean)
        Dim groupRef As New EntityRef With {.GroupIndex = groupIndex, .Tipo = tipo}

        SyncLock _groupBoundsCacheLock
            Dim cached As (Min As Point3D, Max As Point3D, Valid As Boolean)
            If _groupBoundsCache.TryGetValue(groupRef, cached) Then
                Return cached
            End If
        End SyncLock

        ' Cache miss – perform the full enumeration.
        Dim minX As Double = Double.MaxValue, minY As Double = Double.MaxValue, minZ As Double = Double.MaxValue
        ' Starting at the extremes lets the first point set both min and max. Double.MinValue is
        ' the most negative finite double, not the smallest positive one.
        Dim maxX As Double = Double.MinValue, maxY As Double = Double.MinValue, maxZ As Double = Double.MinValue
        Dim hayValor As Boolean = False

        ' The lambda updates the captured locals directly. hayValor records that at least one
        ' point was seen, which decides between a valid and an invalid result.
        Dim xUpdateBox = Sub(pt As Point3D)
                             hayValor = True
                             If pt.X < minX Then minX = pt.X
                             If pt.Y < minY Then minY = pt.Y
                             If pt.Z < minZ Then minZ = pt.Z
                             If pt.X > maxX Then maxX = pt.X
                             If pt.Y > maxY Then maxY = pt.Y
                             If pt.Z > maxZ Then maxZ = pt.Z
                         End Sub

        ' A tipo with no case here leaves hayValor False and falls through to the cached invalid
        ' result.
        Select Case tipo

            Case TipoEntidad.Linea
                ' An out-of-range index jumps to Invalid, so even bad indices get an invalid entry
                ' cached under their key.
                If groupIndex < 0 OrElse groupIndex >= Lineas.Groups.Count Then GoTo Invalid

                For Each seg In Lineas.GetSegmentsOfGroup(groupIndex)
                    xUpdateBox(seg.StartPoint)
                    xUpdateBox(seg.EndPoint)
                Next

            Case TipoEntidad.Superficie
                If groupIndex < 0 OrElse groupIndex >= Superficies.Groups.Count Then GoTo Invalid

                For Each seg In Superficies.GetSegmentsOfGroup(groupIndex)
                    xUpdateBox(seg.StartPoint)
                    xUpdateBox(seg.EndPoint)
                Next

            Case TipoEntidad.Nota
                If groupIndex < 0 OrElse groupIndex >= Notas.Groups.Count Then GoTo Invalid

                For Each segPunto In Notas.GetNotesOfGroup(groupIndex)
                    xUpdateBox(segPunto.Position)
                Next

            Case TipoEntidad.Punto
                If groupIndex < 0 OrElse groupIndex >= Puntos.Groups.Count Then GoTo Invalid

                For Each segPunto In Puntos.GetPointsOfGroup(groupIndex)
                    xUpdateBox(segPunto.Position)
                Next

            Case TipoEntidad.Triangulo
                If groupIndex < 0 OrElse groupIndex >= Triangulos.Groups.Count Then GoTo Invalid

                For Each tri In Triangulos.GetTrianglesOfGroup(groupIndex)
                    ' Vertex indices outside the shared vertex list are skipped rather than
                    ' throwing. A triangle whose three indices are all out of range adds nothing
                    ' to the box.
                    If tri.V0 >= 0 AndAlso tri.V0 < Triangulos.Vertices.Count Then xUpdateBox(Triangulos.Vertices(tri.V0).Position)
                    If tri.V1 >= 0 AndAlso tri.V1 < Triangulos.Vertices.Count Then xUpdateBox(Triangulos.Vertices(tri.V1).Position)
                    If tri.V2 >= 0 AndAlso tri.V2 < Triangulos.Vertices.Count Then xUpdateBox(Triangulos.Vertices(tri.V2).Position)
                Next

            Case TipoEntidad.Capa
                If groupIndex < 0 OrElse groupIndex >= Capas.Groups.Count Then GoTo Invalid

                ' Both the upper and lower point of each vertex count, so the box spans the
                ' layer's full thickness.
                For Each segCapa In Capas.Groups(groupIndex).Vertices
                    xUpdateBox(segCapa.Upper)
                    xUpdateBox(segCapa.Lower)
                Next

            Case TipoEntidad.Bloque
                If groupIndex < 0 OrElse groupIndex >= Bloques.Groups.Count Then GoTo Invalid

                For Each segBloque In Bloques.GetBlocksOfGroup(groupIndex)
                    ' Example: center (10, 5, 2) with half extents (1, 2, 0.5) gives the corners
                    ' (9, 3, 1.5) and (11, 7, 2.5).
                    Dim half = BlockSolid.HalfExtents(segBloque)
                    xUpdateBox(New Point3D(segBloque.Center.X - half.X, segBloque.Center.Y - half.Y, segBloque.Center.Z - half.Z))
                    xUpdateBox(New Point3D(segBloque.Center.X + half.X, segBloque.Center.Y + half.Y, segBloque.Center.Z + half.Z))
                Next

            Case TipoEntidad.Sondeo
                If groupIndex < 0 OrElse groupIndex >= Sondeos.Groups.Count Then GoTo Invalid

                For Each sondeo In Sondeos.GetSondeosOfGroup(groupIndex)
                    ' Sondeos without a 3D point list are skipped. A group made only of such
                    ' sondeos yields an invalid box.
                    If sondeo.Puntos3D IsNot Nothing Then
                        For Each pt In sondeo.Puntos3D
                            xUpdateBox(pt)
                        Next
                    End If
                Next

            Case TipoEntidad.Imagen
                If groupIndex < 0 OrElse groupIndex >= Rasters.Groups.Count Then GoTo Invalid

                For Each rast In Rasters.GetRastersOfGroup(groupIndex)
                    ' Every world corner of each raster is fed in, so the result covers the
                    ' raster's full footprint as reported by GetWorldCorners.
                    Dim cornersRaster As Point3D() = rast.GetWorldCorners()

                    For Each cornerRaster In cornersRaster
                        xUpdateBox(cornerRaster)
                    Next
                Next
        End Select

        ' Reached with hayValor False when the group exists but holds no geometry. Control then
        ' falls through to the invalid result below.
        If hayValor Then
            Dim computed As (Min As Point3D, Max As Point3D, Valid As Boolean) = (New Point3D(minX, minY, minZ), New Point3D(maxX, maxY, maxZ), True)
            SyncLock _groupBoundsCacheLock
                _groupBoundsCache(groupRef) = computed
            End SyncLock
            Return computed
        End If

        ' Store the invalid result so repeated misses on empty groups are also cached.
Invalid:
        ' The zero points carry no meaning. Callers must test Valid before using Min or Max.
        Dim invalidBounds As (Min As Point3D, Max As Point3D, Valid As Boolean) = (New Point3D(0, 0, 0), New Point3D(0, 0, 0), False)
        SyncLock _groupBoundsCacheLock
            _groupBoundsCache(groupRef) = invalidBounds
        End SyncLock
        Return invalidBounds
    End Function


    Public Function TieneGeometria3D() As Boolean
        ' True once the global limits contain data, the same condition GetGlobalBoundingBox
        ' checks.
        Return _limites3D.TieneDatos
    End Function

    Public Function GetGlobalBoundingBox() As (Min As Point3D, Max As Point3D, Valid As Boolean)

        ' With no data it returns the same zero, invalid shape as GetGroupBoundingBox, so callers
        ' can handle both results the same way.
        If Not _limites3D.TieneDatos Then Return (New Point3D(0, 0, 0), New Point3D(0, 0, 0), False)

        Return (New Point3D(_limites3D.MinX, _limites3D.MinY, _limites3D.MinZ),
                New Point3D(_limites3D.MaxX, _limites3D.MaxY, _limites3D.MaxZ),
                True)
    End Function

#End Region

End Class
