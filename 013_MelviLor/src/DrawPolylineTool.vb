' Turns mouse positions from the orthographic XY, XZ and YZ views or a free 3D view into the 3D
' vertices of a polyline, or of a single point, being drawn. The host feeds the cursor through
' UpdateHoverPoint or confirmar_snap3D, and the 3D view and ray through the Notify and Update
' methods; CommitPoint and FinishPolyline then call ConfirmCurrentPoint. ConfirmCurrentPoint picks
' the final point, locks a drawing plane on the first vertex, stores a PolyVertex that carries its
' own plane, and calls RecalculateThirdCoordinates. That call re-solves each vertex's depth along
' its plane normal, mirrors the result into Vertices3D and raises DrawingVerticesChanged.
' _vertices, _lastSnap, _lastWorld and the plane fields are shared by all of these, and CancelAll
' or CancelLastPoint return them to the empty state.
#Region "Imports"
Imports System.Numerics
Imports System.Windows
Imports RMFreeCore
Imports GarmeRen
Imports Vector3D = System.Windows.Media.Media3D.Vector3D
#End Region

Public Class DrawPolylineTool

    ''' <summary>
    ''' Cache key of the last marker build; it starts as Nothing, so the first call always builds
    ''' the list.
    ''' </summary>
    Private _snapMarkerKey As String
    Private _snapMarkers As IReadOnlyList(Of Point3D) = Array.Empty(Of Point3D)()

    ''' <summary>
    ''' Returns the distinct endpoints of every Lineas and Superficies segment whose group is
    ''' visible, active and not deleted, limited to the kinds whose snap flag is on, and rebuilds
    ''' only when the key below changes.
    ''' </summary>
    Public Function GetSnapVertexMarkers() As IReadOnlyList(Of Point3D)

        ' The key joins the geometry revision, both snap flags, both segment counts and one
        ' character per group. For example, revision 7, line snap on, surface snap off, 4 and 2
        ' segments and three line groups with the middle one hidden give "7|True|False|4|2|101|"
        ' followed by the surface groups. Any change that leaves every part of this key equal
        ' returns the cached array.
        Dim key =
            _drawingProject.GeometryRevision & "|" &
            _drawingProject.Snap.SnapLines & "|" &
            _drawingProject.Snap.SnapSurfaces & "|" &
            _drawingProject.Lineas.Segments.Count & "|" &
            _drawingProject.Superficies.Segments.Count & "|" &
            String.Concat(
                _drawingProject.Lineas.Groups.Select(
                    Function(g) If(g.Visible AndAlso g.Active AndAlso Not g.Deleted, "1", "0"))) & "|" &
            String.Concat(
                _drawingProject.Superficies.Groups.Select(
                    Function(g) If(g.Visible AndAlso g.Active AndAlso Not g.Deleted, "1", "0")))

        If key = _snapMarkerKey Then Return _snapMarkers

        ' A set, so an endpoint shared by two segments yields one marker; equality is that of
        ' Point3D, so points that differ by rounding stay separate.
        Dim pts As New HashSet(Of Point3D)

        If _drawingProject.Snap.SnapLines Then
            For Each s In _drawingProject.Lineas.Segments
                ' GroupIndex must be a valid index into the matching Groups collection.
                Dim g = _drawingProject.Lineas.Groups(s.GroupIndex)
                If g.Visible AndAlso g.Active AndAlso Not g.Deleted Then
                    pts.Add(s.StartPoint)
                    pts.Add(s.EndPoint)
                End If
            Next
        End If

        If _drawingProject.Snap.SnapSurfaces Then
            For Each s In _drawingProject.Superficies.Segments
                Dim g = _drawingProject.Superficies.Groups(s.GroupIndex)
                If g.Visible AndAlso g.Active AndAlso Not g.Deleted Then
                    pts.Add(s.StartPoint)
                    pts.Add(s.EndPoint)
                End If
            Next
        End If

        ' Points with a NaN or infinite coordinate are dropped, so a marker never lands at an
        ' invalid position. The array is a snapshot that later calls return until the key changes.
        _snapMarkers = pts.Where(Function(v) IsFinite(v.X) AndAlso IsFinite(v.Y) AndAlso IsFinite(v.Z)).ToArray()
        _snapMarkerKey = key

        Return _snapMarkers
    End Function

    ''' <summary>
    ''' Gates CommitPoint, FinishPolyline and UpdateHoverPoint, which do nothing while it is False.
    ''' </summary>
    Public Property IsActive As Boolean = False
    ''' <summary>
    ''' In point mode no closing snap is offered, and FinishPolyline raises RequestFinishMenu(False)
    ''' without confirming the cursor.
    ''' </summary>
    Public Property IsPointDrawing As Boolean = False

    Friend ReadOnly Property HoverSnap As SnapResult
        Get
            ' Same object as the snap that the next confirm will use.
            Return _lastSnap
        End Get
    End Property

    ''' <summary>
    ''' isClosed is True when the confirming snap landed on the first vertex.
    ''' </summary>
    Public Event RequestFinishMenu(isClosed As Boolean)
    ''' <summary>
    ''' Raised by SyncVertices3D, by CancelAll and when CancelLastPoint empties the list.
    ''' </summary>
    Public Event DrawingVerticesChanged()

    ''' <summary>
    ''' Set by SetViewState; while it is Nothing, closing tolerance is 0 and first-vertex snapping
    ''' falls back to the 3D radius.
    ''' </summary>
    Private _currentView As ViewState

    ''' <summary>
    ''' Only cleared by CancelAll and CancelLastPoint; each vertex keeps its own plane in
    ''' PolyVertex.DrawPlane.
    ''' </summary>
    Public Property DrawPlane As DrawPlane3D

    'Geometría "mental":
    Public ReadOnly Property ActiveDrawPlane3D As DrawPlane3D
        Get
            Return _activeDrawPlane3D
        End Get
    End Property

    Private ReadOnly _snapEngine As SnapEngine


    Private ReadOnly _planeSolver As PlaneSolver


    '......................20260502...................
    Private ReadOnly _drawingGrid As DrawingCoordinateGrid
    Private ReadOnly _drawingProject As ProyectoGeom
    ''' <summary>
    ''' -1 cannot match a revision here, so the first grid preview computes the project centre;
    ''' CancelAll resets it.
    ''' </summary>
    Private _gridCenterRevision As Long = -1
    ''' <summary>
    ''' Project centre used as the reference point for the first vertex when the grid is on.
    ''' </summary>
    Private _gridCenter As Point3D

    Public Sub New(proj As ProyectoGeom)
        _drawingProject = proj
        _drawingGrid = proj.DrawingGrid
        _snapEngine = New SnapEngine(proj)
        _planeSolver = New PlaneSolver(proj)
    End Sub
    ''' <summary>
    ''' Distance in the plane of a 2D view, ignoring the axis the view cannot see. For example,
    ''' (0,0,0) and (3,4,100) in XY give 5. D3 returns Double.MaxValue, so no tolerance test passes.
    ''' </summary>
    Private Function DistanceInView(a As Point3D, b As Point3D, vista As TipoVista) As Double
        Select Case vista
            Case TipoVista.XY
                Return Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2)
            Case TipoVista.XZ
                Return Math.Sqrt((a.X - b.X) ^ 2 + (a.Z - b.Z) ^ 2)
            Case TipoVista.YZ
                Return Math.Sqrt((a.Y - b.Y) ^ 2 + (a.Z - b.Z) ^ 2)
            Case Else
                Return Double.MaxValue
        End Select
    End Function

    ''' <summary>
    ''' Largest angle between the locked plane normal and a view direction that IsViewCompatible
    ''' still accepts.
    ''' </summary>
    Private Const ANGLE_CHANGE_PLANE_DEG As Double = 15.0


    ''' <summary>
    ''' Created by the first confirmed vertex or by EnsureActiveDrawPlane3D; NotifyViewRotation
    ''' reorients it only while it is unlocked.
    ''' </summary>
    Private _activeDrawPlane3D As DrawPlane3D = Nothing
    ''' <summary>
    ''' Normal used for the plane of a first vertex confirmed in D3; kept only while no vertex
    ''' exists or the plane is unlocked.
    ''' </summary>
    Private _pendingFirstPointViewDir As Vector3D? = Nothing


    Private Const USE_WORLD_SNAP As Boolean = False

    ''' <summary>
    ''' Set by the first confirmed vertex and cleared by CancelAll or by CancelLastPoint emptying
    ''' the list.
    ''' </summary>
    Private _drawPlaneLocked As Boolean = False
    ''' <summary>
    ''' View of the first vertex; Nothing until then, so comparisons with it are not True.
    ''' </summary>
    Private _baseDrawingView As TipoVista? = Nothing
    ''' <summary>
    ''' View of the latest hover or click; GetPreviewData solves hidden coordinates only when it is
    ''' a 2D view.
    ''' </summary>
    Private _lastInputView As TipoVista = TipoVista.D3
    ' Última vista real 3D donde el usuario ha movido viewport.
    Private _current3DViewDirection As Vector3D?
    ' Último rayo real de entrada del ratón en 3D.
    ' Debe salir de S_D3_RayFromMouse / RaycastFromMouse.
    Private _current3DInputRayOrigin As Point3D?
    ''' <summary>
    ''' Stored normalized by UpdateCurrent3DInputRay; both ray fields are Nothing together.
    ''' </summary>
    Private _current3DInputRayDirection As Vector3D?

    ''' <summary>
    ''' Calculates the shortest distance between the specified point coordinates.
    ''' </summary>
    ''' <remarks>This method uses the Euclidean distance formula to compute the distance between the two points.
    ''' The result is always positive or zero, representing the physical distance in 3D space.</remarks>
    Private Function Distance3D(a As Point3D, b As Point3D) As Double
        Dim dx = a.X - b.X
        Dim dy = a.Y - b.Y
        Dim dz = a.Z - b.Z

        Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
    End Function

    ''' <summary>
    ''' Reports which axis is still undetermined when every vertex was entered in the same 2D view,
    ''' none is snapped and none has been resolved. Value is the first vertex's current coordinate
    ''' on that axis; for example, an all-XZ polyline gives "Y" and _vertices(0).Point.Y. D3, a
    ''' mixed view, or any anchored vertex returns False.
    ''' </summary>
    Public Function TryGetMissingCoordinate(ByRef axis As String, ByRef value As Double) As Boolean
        ' With no vertices, axis and value are returned untouched.
        If _vertices.Count = 0 Then Return False

        Dim vista = _vertices(0).ViewAtCreation

        If vista = TipoVista.D3 Then
            axis = ""
            value = 0.0
            Return False
        End If

        ' A snapped or already resolved vertex means the hidden axis came from geometry, so it is
        ' not offered for typing.
        If _vertices.Any(Function(v) v.ViewAtCreation <> vista OrElse v.IsSnapped OrElse v.HasResolvedPerpCoord) Then
            axis = ""
            value = 0.0
            Return False
        End If

        Select Case vista
            Case TipoVista.XY
                axis = "Z"
                value = _vertices(0).Point.Z
            Case TipoVista.XZ
                axis = "Y"
                value = _vertices(0).Point.Y
            Case TipoVista.YZ
                axis = "X"
                value = _vertices(0).Point.X
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Writes a typed value into the hidden axis of every vertex and marks each one resolved, so a
    ''' later TryGetMissingCoordinate returns False. NaN or infinite input, or no open axis, leaves
    ''' everything unchanged.
    ''' </summary>
    Public Sub ResolveMissingCoordinate(value As Double)
        Dim axis As String = Nothing
        Dim vistaValue As Double
        If Not IsFinite(value) Then Exit Sub
        If Not TryGetMissingCoordinate(axis, vistaValue) Then Exit Sub

        For Each v In _vertices
            Dim p = v.Point
            Select Case axis
                Case "X"
                    v.Point = New Point3D(value, p.Y, p.Z)
                Case "Y"
                    v.Point = New Point3D(p.X, value, p.Z)
                Case "Z"
                    v.Point = New Point3D(p.X, p.Y, value)
            End Select
            ' Grid vertices are re-rounded, and GridPoint follows, because
            ' ResolveVertexAtPlaneDistance works from GridPoint for them.
            If v.CoordinateStep > 0 Then
                v.GridPoint = DrawingCoordinateGrid.RoundPoint(v.Point, v.CoordinateStep)
                v.Point = v.GridPoint
            Else
                ' The plane is re-anchored at the new point with the same normal. ProcessSegment3D
                ' moves unanchored vertices to distance 0 from their plane, so a later
                ' recalculation keeps the typed value.
                v.DrawPlane = New DrawPlane3D With {.Origin = v.Point, .Normal = v.DrawPlane.Normal}
            End If
            v.HasResolvedPerpCoord = True
        Next

        ' Rebuilds Vertices3D and raises DrawingVerticesChanged without re-solving depths.
        SyncVertices3D()
    End Sub

    ''' <summary>
    ''' Builds the cursor preview. In a 2D view without a valid snap, PlaneSolver fills the hidden
    ''' coordinate from reference points, and the result is then rounded to the current grid step.
    ''' ConfirmCurrentPoint reuses LastWorld from here so a committed grid point matches what was
    ''' shown.
    ''' </summary>
    Public Function GetPreviewData() As PolylinePreviewData
        Dim previewPoint As Point3D = _lastWorld

        ' Before any vertex, and with the grid off, the raw cursor is shown.
        If _vertices.Count > 0 OrElse _drawingGrid.Enabled Then
            If _lastInputView <> TipoVista.D3 Then
                If _lastSnap Is Nothing OrElse Not _lastSnap.IsValid Then
                    Dim referencePoints As List(Of Point3D) = Vertices3D

                    ' With the grid in use now or on any earlier vertex, a single reference
                    ' replaces the full vertex list: the last snapped vertex, else the active
                    ' plane origin when the view matches the base view, else the project centre
                    ' when nothing is drawn yet. Otherwise all of Vertices3D is used.
                    If _drawingGrid.Enabled OrElse _vertices.Any(Function(v) v.CoordinateStep > 0) Then
                        Dim lastSnapped = _vertices.LastOrDefault(Function(v) v.IsSnapped)

                        If lastSnapped IsNot Nothing Then
                            referencePoints = New List(Of Point3D) From {lastSnapped.Point}
                        ElseIf _activeDrawPlane3D IsNot Nothing AndAlso _baseDrawingView = _lastInputView Then
                            referencePoints = New List(Of Point3D) From {_activeDrawPlane3D.Origin}
                        ElseIf _vertices.Count = 0 Then
                            ' The centre is recomputed only when GeometryRevision has moved since
                            ' the last computation.
                            If _gridCenterRevision <> _drawingProject.GeometryRevision Then
                                _drawingProject.RecalcularLimites3D()
                                Dim center As Vector3 = _drawingProject.GetCentroYRadio().Item1
                                _gridCenter = New Point3D(center.X, center.Y, center.Z)
                                _gridCenterRevision = _drawingProject.GeometryRevision
                            End If
                            referencePoints = New List(Of Point3D) From {_gridCenter}
                        End If
                    End If

                    previewPoint = _planeSolver.ResolvePoint(previewPoint, _lastInputView, referencePoints)
                End If
            End If
        End If

        ' CurrentCoordinateStep is 0 while the grid is disabled; a valid snap point is never
        ' rounded.
        If _lastSnap Is Nothing OrElse Not _lastSnap.IsValid Then
            previewPoint = DrawingCoordinateGrid.RoundPoint(previewPoint, CurrentCoordinateStep)
        End If

        Return New PolylinePreviewData With {
            .IsPointDrawing = IsPointDrawing,
            .HasCursorPoint = _hasCursorPoint,
            .Points = _vertices.Select(Function(v) v.Point).ToList(),
            .ResolvedFlags = _vertices.Select(Function(v) v.HasResolvedPerpCoord).ToList(),
            .CurrentSnap = _lastSnap,
            .LastWorld = previewPoint,
            .FirstVertex = If(_vertices.Count > 0, New Point3D?(_vertices(0).Point), Nothing)
        }
    End Function


    Public ReadOnly Property LastWorldPoint As Point3D
        Get
            Return _lastWorld
        End Get
    End Property


    ''' <summary>
    ''' Confirms the cursor as the last vertex and asks the host for the finish menu, passing
    ''' whether that click closed onto the first vertex. It needs IsActive and at least one vertex
    ''' in Vertices3D. The menu is raised even when ConfirmCurrentPoint rejects the point as a
    ''' duplicate or non-finite.
    ''' </summary>
    Public Sub FinishPolyline(pWorld As Point3D, vista As TipoVista)

        If Not IsActive Then Exit Sub
        If Me.Vertices3D.Count < 1 Then Exit Sub

        If IsPointDrawing Then
            RaiseEvent RequestFinishMenu(False)
            Exit Sub
        End If

        'Valores iniciales
        _lastInputView = vista
        _lastWorld = pWorld
        ' In D3 the snap is not searched here, so it must already have been supplied by
        ' confirmar_snap3D.
        If vista <> TipoVista.D3 Then
            _lastSnap = GetEffectiveSnap(pWorld, vista)
        End If

        ConfirmCurrentPoint(vista)

        RaiseEvent RequestFinishMenu(IsSnapToFirstVertex_World())

    End Sub


    ''' <summary>
    ''' Adds a vertex at the cursor. When the snap sits on the first vertex, the vertex is still
    ''' added and RequestFinishMenu(True) follows.
    ''' </summary>
    Public Sub CommitPoint(pWorld As Point3D, vista As TipoVista)
        If Not IsActive Then Exit Sub
        _hasCursorPoint = True
        'Valores iniciales
        _lastInputView = vista
        _lastWorld = pWorld
        If vista <> TipoVista.D3 Then
            _lastSnap = GetEffectiveSnap(pWorld, vista)
        End If
        ' The closing test runs on the vertex list before this click adds to it.
        If IsSnapToFirstVertex_World() Then
            ConfirmCurrentPoint(vista)
            'Es un click final (snap al inicio) --> ejecutar comando automatico
            RaiseEvent RequestFinishMenu(True)
        Else
            ConfirmCurrentPoint(vista)
        End If
    End Sub


    ''' <summary>
    ''' The live internal list typed as Object, not a copy; later edits show through.
    ''' </summary>
    Public ReadOnly Property PolyVertices As IReadOnlyList(Of Object)
        Get
            Return _vertices
        End Get
    End Property

    Public ReadOnly Property HasVertices As Boolean
        Get
            Return _vertices.Count > 0
        End Get
    End Property

    ' Tolerancia de cierre del polígono en coords. del mundo
    Private ReadOnly Property CloseToleranceWorld As Double
        Get
            If _currentView Is Nothing Then Return 0
            ' Pixel tolerance divided by zoom gives world units; for example, 10 px at zoom 20 is
            ' 0.5. With no view it is 0, and no distance is below 0, so nothing closes.
            Return _currentView.SnapTolerancePx / _currentView.Zoom  'GEpt --> xq cuando el zoom de muy pequeño la conversión a pantalla da siempre ciero 
        End Get
    End Property

    ''' <summary>
    ''' Vértices ya confirmados (click)
    ''' </summary>
    Private ReadOnly _vertices As New List(Of PolyVertex)
    Private _lastWorld As Point3D
    Private _hasCursorPoint As Boolean
    Private _lastSnap As SnapResult

    ''' <summary>
    ''' A closing snap onto the first vertex beats any engine snap. In D3 this returns Nothing,
    ''' because 3D snaps arrive through confirmar_snap3D.
    ''' </summary>
    Private Function GetEffectiveSnap(pWorld As Point3D, vista As TipoVista) As SnapResult
        Dim snapCierre = TrySnapToFirstVertex_World(pWorld)
        If snapCierre IsNot Nothing Then Return snapCierre

        If vista <> TipoVista.D3 Then
            Return _snapEngine.FindSnap(pWorld, vista)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' In D3 no snap is searched: the cursor jumps to the stored 3D snap when it is valid. In 2D
    ''' views the snap is re-evaluated on every move.
    ''' </summary>
    Public Sub UpdateHoverPoint(pWorld As Point3D, vista As TipoVista)
        If Not IsActive Then Exit Sub

        _hasCursorPoint = True
        _lastInputView = vista

        If vista = TipoVista.D3 Then
            If _lastSnap IsNot Nothing AndAlso _lastSnap.IsValid Then
                _lastWorld = _lastSnap.WorldPoint
            Else
                _lastWorld = pWorld
            End If
            Exit Sub
        End If

        _lastWorld = pWorld
        _lastSnap = GetEffectiveSnap(pWorld, vista)
    End Sub

    ''' <summary>
    ''' Offers the first vertex as a closing snap once at least three vertices exist. Without a view
    ''' or in D3 it uses a fixed 3D radius of 1.0; in 2D it compares in-view distance with
    ''' CloseToleranceWorld. For example, in XY with tolerance 0.5, first vertex (0,0,5) and cursor
    ''' (0.3,0.2,-40) give about 0.36, so it snaps and the hidden Z is ignored.
    ''' </summary>
    Private Function TrySnapToFirstVertex_World(pWorld As Point3D) As SnapResult
        If IsPointDrawing Then Return Nothing ' Si estoy con el punto no se puede cerrar la polilinea
        If _vertices.Count < 3 Then Return Nothing

        Dim first = _vertices(0).Point

        If _currentView Is Nothing OrElse _currentView.TipoVista = TipoVista.D3 Then
            If Distance3D(first, pWorld) < 1.0 Then
                Return New SnapResult With {
                    .IsValid = True,
                    .WorldPoint = first
                }
            Else
                Return Nothing
            End If
        End If

        Dim distView = DistanceInView(first, pWorld, _currentView.TipoVista)

        If distView < CloseToleranceWorld Then
            Return New SnapResult With {
                .IsValid = True,
                .WorldPoint = first
            }
        End If

        Return Nothing
    End Function
    Private Function TrySnapToFirstVertex_World_antes(pWorld As Point3D) As SnapResult

        If _vertices.Count < 3 Then Return Nothing

        Dim first = _vertices(0).Point

        Dim distView = DistanceInView(first, pWorld, _currentView.TipoVista)

        If distView < CloseToleranceWorld Then
            Return New SnapResult With {
                .IsValid = True,
                .WorldPoint = first
            }
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Screen-space closing test for the 3D view. The caller's projection maps the first vertex to
    ''' pixels, and the distance may equal the tolerance. It needs only one vertex.
    ''' </summary>
    Public Function TrySnapToFirstVertex_Screen(
    mouseScreen As Point,
    worldToScreen As Func(Of Point3D, Point),
    snapTolerancePx As Double
) As SnapResult

        If IsPointDrawing Then Return Nothing ' Si estoy con el punto no se puede cerrar la polilinea
        If _vertices.Count = 0 Then Return Nothing

        Dim first = _vertices(0).Point
        Dim pScreen = worldToScreen(first)

        Dim dx = pScreen.X - mouseScreen.X
        Dim dy = pScreen.Y - mouseScreen.Y
        Dim dist = Math.Sqrt(dx * dx + dy * dy)

        If dist <= snapTolerancePx Then
            Return New SnapResult With {
            .IsValid = True,
            .WorldPoint = first
        }
        End If

        Return Nothing
    End Function

    Public Function FindSnap3D(
    mouseScreen As Point,
    worldToScreen As Func(Of Point3D, Point),
    snapTolerancePx As Double
) As SnapResult
        ' Delegates to SnapEngine.FindSnap3D with fixed values for its last three arguments.
        Return _snapEngine.FindSnap3D(mouseScreen, worldToScreen, snapTolerancePx, Nothing, False, Nothing)
    End Function


    ''' <summary>
    ''' Switching from one 2D view to a different 2D view re-solves the hidden coordinates before
    ''' the new view is stored. Entering D3, staying in the same view, or the very first call only
    ''' stores it. The comparison needs the old _currentView, which is why the assignment comes
    ''' last.
    ''' </summary>
    Public Sub SetViewState(v As ViewState)


        ' Si el usuario ha movido el viewport dentro del mismo plano 2D activo,
        ' no recalculamos la coordenada oculta por perspectiva.
        ' Para cambiar realmente de plano habrá que usar una acción explícita
        ' tipo tecla CTRL.

        If _currentView IsNot Nothing AndAlso
       _currentView.TipoVista <> v.TipoVista AndAlso
       v.TipoVista <> TipoVista.D3 Then
            RecalculateThirdCoordinates()
        End If

        _currentView = v
    End Sub


    ' Estado ya convertido a 3D (esto es lo que usará el dibujo)
    Public ReadOnly Vertices3D As New List(Of Point3D)

#Region "Dibujo preview de la polilinea"
    ''' <summary>
    ''' True when the current valid snap point coincides with the first vertex within 1e-6. This
    ''' holds for closing snaps, which return that vertex's exact point.
    ''' </summary>
    Private Function IsSnapToFirstVertex_World() As Boolean
        If IsPointDrawing Then Return False
        If _vertices.Count < 3 Then Return False

        If _lastSnap Is Nothing OrElse Not _lastSnap.IsValid Then Return False

        Dim v0 As Point3D = _vertices(0).Point
        Dim sp As Point3D = _lastSnap.WorldPoint

        Return Distance3D(v0, sp) < 1.0E-06 ' Mismo punto en 3D
    End Function

#End Region


    ''' <summary>
    ''' Returns every drawing field to the empty state and raises DrawingVerticesChanged once.
    ''' IsActive, IsPointDrawing, _currentView and _lastInputView are left as they are.
    ''' </summary>
    Public Sub CancelAll()
        ' Forces the project centre to be recomputed on the next grid preview.
        _gridCenterRevision = -1
        _hasCursorPoint = False

        Vertices3D.Clear()
        _vertices.Clear()
        _lastWorld = New Point3D(0, 0, 0)
        _lastSnap = Nothing

        ' Volvemos al estado "limpio" de polyline
        _activeDrawPlane3D = Nothing
        _pendingFirstPointViewDir = Nothing
        _current3DViewDirection = Nothing
        _current3DInputRayOrigin = Nothing
        _current3DInputRayDirection = Nothing
        _drawPlaneLocked = False
        _baseDrawingView = Nothing
        Me.DrawPlane = Nothing

        RaiseEvent DrawingVerticesChanged()
    End Sub


    ''' <summary>
    ''' Receives the host's best 3D snap. Nothing or an invalid result still replaces the stored
    ''' snap, but the cursor moves only to a valid one.
    ''' </summary>
    Public Sub confirmar_snap3D(mejorSnap3D As SnapResult)
        _lastSnap = mejorSnap3D

        If mejorSnap3D IsNot Nothing AndAlso mejorSnap3D.IsValid Then
            _lastWorld = mejorSnap3D.WorldPoint
        End If

    End Sub
    Public Sub confirmar_snap3D_antes(mejorsnap3D As SnapResult)
        _lastSnap = mejorsnap3D

        _lastWorld = mejorsnap3D.WorldPoint

    End Sub

    ''' <summary>
    ''' Elimina el último vértice confirmado.
    ''' Devuelve True si se ha eliminado alguno.
    ''' </summary>
    Public Function CancelLastPoint() As Boolean
        If _vertices.Count = 0 Then Return False

        ' Quitamos el último vértice confirmado
        _vertices.RemoveAt(_vertices.Count - 1)

        ' El último snap ya no vale
        _lastSnap = Nothing

        ' With no vertex left the plane is unlocked, so the next first vertex builds a fresh plane
        ' from its own view.
        If _vertices.Count = 0 Then
            ' Volvemos al estado "limpio" de polyline
            Vertices3D.Clear()
            _activeDrawPlane3D = Nothing
            Me.DrawPlane = Nothing
            _drawPlaneLocked = False
            _baseDrawingView = Nothing
            _pendingFirstPointViewDir = Nothing
            RaiseEvent DrawingVerticesChanged()
            Return True
        End If

        ' Recalcular el plano activo con el vértice que queda
        RecalculateThirdCoordinates()
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds Vertices3D from _vertices. Unsnapped vertices are rounded to the step they were
    ''' entered with, and snapped ones keep their exact point.
    ''' </summary>
    Private Sub SyncVertices3D()
        Vertices3D.Clear()

        For Each v In _vertices
            If Not v.IsSnapped Then
                v.Point = DrawingCoordinateGrid.RoundPoint(v.Point, v.CoordinateStep)
            End If
            Vertices3D.Add(v.Point)
        Next

        RaiseEvent DrawingVerticesChanged()
    End Sub

    ''' <summary>
    ''' Re-solves the whole polyline each time, because an anchor added at the end can change the
    ''' depth of earlier vertices.
    ''' </summary>
    Private Sub RecalculateThirdCoordinates()
        If _vertices.Count = 0 Then
            Vertices3D.Clear()
            Exit Sub
        End If

        ProcessSegment3D(0, _vertices.Count - 1)
        SyncVertices3D()
    End Sub

    ''' <summary>
    ''' Moves each vertex only along its own plane normal, which is its depth. Snapped vertices are
    ''' anchors and do not move. With no anchor, every vertex returns to distance 0 from its plane.
    ''' Vertices before the first anchor and after the last one copy that anchor's distance,
    ''' measured in their own plane. Vertices between two anchors interpolate by 3D path length. The
    ''' bounds check makes an out-of-range call do nothing.
    ''' </summary>
    Private Sub ProcessSegment3D(firstIndex As Integer, lastIndex As Integer)
        If firstIndex < 0 OrElse lastIndex < firstIndex OrElse lastIndex >= _vertices.Count Then Exit Sub
        If _vertices(firstIndex).DrawPlane Is Nothing Then Exit Sub

        Dim snappedIndexes As New List(Of Integer)()

        For i = firstIndex To lastIndex
            ' Flags are cleared first, so only anchored, leading or interpolated vertices end up
            ' resolved.
            _vertices(i).HasResolvedPerpCoord = False

            If _vertices(i).IsSnapped Then
                snappedIndexes.Add(i)
            End If
        Next

        If snappedIndexes.Count = 0 Then
            ' No hay ancla geométrica. Todos los vértices conservan la distancia
            ' al plano que calculó el último snap 3D.
            For i = firstIndex To lastIndex
                _vertices(i).Point = ResolveVertexAtPlaneDistance(
                _vertices(i),
                _vertices(i).DrawPlane,
                0.0
            )
            Next
            Exit Sub
        End If

        For Each idx In snappedIndexes
            _vertices(idx).HasResolvedPerpCoord = True
        Next

        Dim firstSnapIndex As Integer = snappedIndexes.First()
        Dim lastSnapIndex As Integer = snappedIndexes.Last()

        ' Leading vertices take the first anchor's depth and count as resolved.
        For i = firstIndex To firstSnapIndex - 1
            _vertices(i).Point = ResolveVertexAtPlaneDistance(
            _vertices(i),
            _vertices(i).DrawPlane,
            _vertices(i).DrawPlane.GetSignedDistance(_vertices(firstSnapIndex).Point)
        )
            _vertices(i).HasResolvedPerpCoord = True
        Next

        ' Trailing vertices follow the last anchor's depth but stay flagged unresolved.
        For i = lastSnapIndex + 1 To lastIndex
            _vertices(i).Point = ResolveVertexAtPlaneDistance(
            _vertices(i),
            _vertices(i).DrawPlane,
            _vertices(i).DrawPlane.GetSignedDistance(_vertices(lastSnapIndex).Point)
        )
            _vertices(i).HasResolvedPerpCoord = False
        Next

        ' For example, anchors at indexes 0 and 3 with depths 0 and 6 and segment lengths 2, 2 and
        ' 2 give a total of 6. Vertex 1 gets t = 1/3 and depth 2; vertex 2 gets t = 2/3 and depth
        ' 4. The lengths are all measured before any vertex in the span moves.
        For k = 0 To snappedIndexes.Count - 2
            Dim startIndex = snappedIndexes(k)
            Dim endIndex = snappedIndexes(k + 1)

            Dim totalLength As Double = 0.0
            Dim segmentLengths As New List(Of Double)

            For i = startIndex To endIndex - 1
                Dim segLen = Distance3D(
                _vertices(i).Point,
                _vertices(i + 1).Point
            )
                segmentLengths.Add(segLen)
                totalLength += segLen
            Next

            ' When every vertex between two anchors coincides, there is nothing to divide by, and
            ' those vertices keep their current points.
            If totalLength <= 0.000000000001 Then Continue For

            Dim accumulated As Double = 0.0

            For i = startIndex + 1 To endIndex - 1
                accumulated += segmentLengths(i - startIndex - 1)

                Dim t As Double = accumulated / totalLength

                Dim targetDistance As Double =
                _vertices(i).DrawPlane.GetSignedDistance(_vertices(startIndex).Point) +
                t * (
                    _vertices(i).DrawPlane.GetSignedDistance(_vertices(endIndex).Point) -
                    _vertices(i).DrawPlane.GetSignedDistance(_vertices(startIndex).Point)
                )

                _vertices(i).Point = ResolveVertexAtPlaneDistance(
                _vertices(i),
                _vertices(i).DrawPlane,
                targetDistance
            )
                _vertices(i).HasResolvedPerpCoord = True
            Next
        Next
    End Sub

    Private Sub ProcessSegment(
    i0 As Integer,
    i1 As Integer,
    minX As Double,
    maxX As Double,
    minY As Double,
    maxY As Double,
    minZ As Double,
    maxZ As Double
)
        Dim vista = _vertices(i0).ViewAtCreation

        If vista = TipoVista.D3 Then
            ProcessSegment3D(i0, i1)
            Exit Sub
        End If

        Dim getPerp As Func(Of Point3D, Double) = Nothing
        Dim setPerp As Action(Of PolyVertex, Double) = Nothing
        Dim defaultPerp As Double

        If i1 < i0 Then Exit Sub  ' seguridad

        Select Case vista

            Case TipoVista.XY
                getPerp = Function(p As Point3D) p.Z
                setPerp = Sub(v As PolyVertex, val As Double)
                              v.Point = New Point3D(v.Point.X, v.Point.Y, val)
                          End Sub
                defaultPerp = (minZ + maxZ) / 2.0

            Case TipoVista.XZ
                getPerp = Function(p As Point3D) p.Y
                setPerp = Sub(v As PolyVertex, val As Double)
                              v.Point = New Point3D(v.Point.X, val, v.Point.Z)
                          End Sub
                defaultPerp = (minY + maxY) / 2.0

            Case TipoVista.YZ
                getPerp = Function(p As Point3D) p.X
                setPerp = Sub(v As PolyVertex, val As Double)
                              v.Point = New Point3D(val, v.Point.Y, v.Point.Z)
                          End Sub
                defaultPerp = (minX + maxX) / 2.0

            Case Else
                Exit Sub

        End Select

        ' Restaurar lógica
        Dim snappedIndexes As New List(Of Integer)

        For i = i0 To i1
            _vertices(i).HasResolvedPerpCoord = False

            If _vertices(i).IsSnapped Then
                snappedIndexes.Add(i)
            End If
        Next

        ' CASO 1: sin snaps
        If snappedIndexes.Count = 0 Then
            For i = i0 To i1
                setPerp(_vertices(i), defaultPerp)
            Next
            Exit Sub
        End If

        ' Marcar resueltos
        For Each idx In snappedIndexes
            _vertices(idx).HasResolvedPerpCoord = True
        Next

        ' Snap inicio del bloque (i0..primer snap)
        Dim firstSnapIndex As Integer = snappedIndexes.First()
        Dim vSnapFirst = _vertices(firstSnapIndex)
        Dim valFirst As Double = getPerp(vSnapFirst.Point)

        For i = i0 To firstSnapIndex - 1
            setPerp(_vertices(i), valFirst)
            _vertices(i).HasResolvedPerpCoord = True
        Next

        ' Snap final del bloque (último snap..i1)
        Dim lastSnapIndex As Integer = snappedIndexes.Last()
        Dim vSnapLast = _vertices(lastSnapIndex)
        Dim valLast As Double = getPerp(vSnapLast.Point)

        For i = lastSnapIndex + 1 To i1
            setPerp(_vertices(i), valLast)
        Next

        ' Interpolar entre pares de snaps con distancia completa
        For k = 0 To snappedIndexes.Count - 2
            Dim startIndex = snappedIndexes(k)
            Dim endIndex = snappedIndexes(k + 1)

            Dim aPerp = getPerp(_vertices(startIndex).Point)
            Dim bPerp = getPerp(_vertices(endIndex).Point)

            Dim totalLength As Double = 0.0

            For i = startIndex To endIndex - 1
                totalLength += Distance3D(
                _vertices(i).Point,
                _vertices(i + 1).Point
            )
            Next

            If totalLength <= 0 Then Continue For

            Dim accumulated As Double = 0.0

            For i = startIndex + 1 To endIndex - 1
                accumulated += Distance3D(
                _vertices(i - 1).Point,
                _vertices(i).Point
            )

                Dim t As Double = accumulated / totalLength
                Dim val As Double = aPerp + t * (bPerp - aPerp)

                setPerp(_vertices(i), val)
                _vertices(i).HasResolvedPerpCoord = True
            Next

        Next

    End Sub


    ' Confirmar vértice actual
    ''' <param name="vista">Viene como vista actual pero realmente necesito la que me propociona el método NotifyFirstPointViewDirection,
    ''' esa es la con la que inicia el primer punto y a partir de ella se viene dibujando el proyecto en constantes. Al arrancar un 
    ''' polyline no se puede mover o cambiar de vista, a no ser sepa el por que de ese proceder EJ: Me interesa cerrar y de esa 
    ''' forma modificar el proyecto(ir a temas polilineas) o ver algo que ya se dibujo (vista y no es una modificacion,y ahí tendria 
    ''' que ser vista3d).</param>
    Private Function ConfirmCurrentPoint(vista As TipoVista) As Boolean
        _hasCursorPoint = True
        Dim usarSnap As Boolean
        Dim puntoFinal As Point3D
        Dim step_ As Integer

        usarSnap = _lastSnap IsNot Nothing AndAlso _lastSnap.IsValid
        ' The candidate is the valid snap point; otherwise the raw cursor in D3, or in 2D the
        ' PlaneSolver result against all current vertices.
        puntoFinal = If(
        vista = TipoVista.D3,
        If(usarSnap, _lastSnap.WorldPoint, _lastWorld),
        If(usarSnap,
           _lastSnap.WorldPoint,
           _planeSolver.ResolvePoint(_lastWorld, vista, Vertices3D))
    )
        ' Snapped points get step 0 and keep their exact position; free points take the grid step,
        ' or 0 when the grid is off.
        step_ = If(usarSnap, 0, CurrentCoordinateStep)
        If Not usarSnap Then

            'Pero si está activo ya sea en práctica o futuro ese previewData mas vale usarlo
            If _drawingGrid.Enabled OrElse _vertices.Any(Function(v) v.CoordinateStep > 0) Then
                puntoFinal = Me.GetPreviewData().LastWorld

            End If
        End If

        puntoFinal = DrawingCoordinateGrid.RoundPoint(puntoFinal, step_)

        If Not IsFinite(puntoFinal.X) OrElse
       Not IsFinite(puntoFinal.Y) OrElse
       Not IsFinite(puntoFinal.Z) Then
            Return False
        End If

        ' A click within 1e-6 of the last vertex is refused, so a double click creates no
        ' zero-length segment.
        If Vertices3D.Count > 0 Then
            If Distance3D(Vertices3D.Last(), puntoFinal) < 0.000001 Then
                Return False
            End If
        End If

        ' The first vertex fixes the locked plane. In D3 its normal is the pending view direction,
        ' else the existing plane's normal; in 2D it is the view axis.
        If _vertices.Count = 0 Then
            Dim viewDir3d As Vector3D?

            If vista = TipoVista.D3 Then
                If _pendingFirstPointViewDir IsNot Nothing Then
                    viewDir3d = _pendingFirstPointViewDir

                ElseIf _activeDrawPlane3D IsNot Nothing Then
                    viewDir3d = _activeDrawPlane3D.Normal

                Else
                    Return False
                End If
            Else
                viewDir3d = GetViewNormal2D(vista)

                If viewDir3d Is Nothing Then
                    Return False
                End If
            End If

            _activeDrawPlane3D = CreateDrawPlaneFromView(puntoFinal, viewDir3d.Value)
            _drawPlaneLocked = True
            _baseDrawingView = vista

        End If


        ' In 2D a snap onto the first vertex is not kept as an anchor; in D3 it is.
        Dim keepSnap As Boolean = usarSnap AndAlso (vista = TipoVista.D3 OrElse Not IsSnapToFirstVertex_World())

        ' The vertex plane is the input plane in D3, a fresh axis plane through the point when the
        ' 2D view differs from the base view, and the locked plane otherwise.
        Dim currentPlane3D As DrawPlane3D = _activeDrawPlane3D

        If vista = TipoVista.D3 Then
            currentPlane3D = GetCurrentInputPlane3D()
        ElseIf _baseDrawingView <> vista Then
            Dim newPlaneNormal As Vector3D? = GetViewNormal2D(vista)

            If newPlaneNormal IsNot Nothing Then
                currentPlane3D = CreateDrawPlaneFromView(puntoFinal, newPlaneNormal.Value)
            End If
        End If

        '...........................Metemos el DrawPlane en los vertices..........................
        Dim currentInputRayOrigin As Point3D? = Nothing
        Dim currentInputRayDirection As Vector3D? = Nothing

        ' Only free D3 vertices keep the mouse ray, so ResolveVertexAtPlaneDistance can slide them
        ' along it.
        If vista = TipoVista.D3 AndAlso
            Not keepSnap AndAlso
            _current3DInputRayOrigin IsNot Nothing AndAlso
            _current3DInputRayDirection IsNot Nothing Then

            currentInputRayOrigin = _current3DInputRayOrigin
            currentInputRayDirection = _current3DInputRayDirection

        End If

        ' Baseline depth for grid vertices: the last snapped vertex's signed distance in the new
        ' vertex's plane, or 0 when nothing is snapped yet.
        Dim lastSnappedVertex As PolyVertex = _vertices.LastOrDefault(Function(v) v.IsSnapped)
        Dim oldGridPlaneDistance As Double =
        If(lastSnappedVertex Is Nothing,
           0.0,
           currentPlane3D.GetSignedDistance(lastSnappedVertex.Point))

        _vertices.Add(New PolyVertex With {
                                            .Point = puntoFinal,
                                            .IsSnapped = keepSnap,
                                            .ViewAtCreation = vista,
                                            .DrawPlane = currentPlane3D, ' DrawPlane definitivo para CADA vértice.
                                            .HasResolvedPerpCoord = keepSnap,
                                            .CoordinateStep = step_,
                                            .GridPoint = puntoFinal,
                                            .GridPlaneDistance = oldGridPlaneDistance,
                                            .InputRayOrigin = currentInputRayOrigin,
                                            .InputRayDirection = currentInputRayDirection
                                       })

        RecalculateThirdCoordinates()      ' <- aquí se actualiza Vertices3D y se dispara el evento

        Return True

    End Function

#Region "Metodos con soporte a la creacion y manipulacion de 3Planos de coordenadas"

    ''' <summary>
    ''' Creates a provisional plane only before drawing has locked one; otherwise it does nothing.
    ''' </summary>
    Public Sub EnsureActiveDrawPlane3D(origin As Point3D, viewDir As Vector3D)
        If _drawPlaneLocked OrElse _activeDrawPlane3D IsNot Nothing Then Exit Sub
        _activeDrawPlane3D = CreateDrawPlaneFromView(origin, viewDir)
    End Sub

#End Region

#Region "Selección de vistas"

    ''' <summary>
    ''' Ignores near-zero directions. The pending first-point direction is taken only while the
    ''' polyline is empty.
    ''' </summary>
    Public Sub NotifyFirstPointViewDirection(viewDir As Vector3D)

        If viewDir.LengthSquared < 0.000000000001 Then Exit Sub

        viewDir.Normalize()

        _current3DViewDirection = viewDir

        If _vertices.Count = 0 Then _pendingFirstPointViewDir = viewDir

    End Sub

    Public ReadOnly Property OnlySnappedPointsAllowed As Boolean
        Get
            'Sino se me regenera la lista de vertices3D con los segmentos dentro del propio plano y Z completamente erroneos.
            ' Dijo una bobada GEpt: En CAD correcto, SI puedes moverte sin snap (libre). SI puedes insertar puntos “al aire”... pero NO se regeneran para mantener coherencia geométrica.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Before the plane is locked every view is accepted. After that, a 2D view uses its axis, and
    ''' D3 uses the last 3D view direction, returning False while none is known. The angle to the
    ''' plane normal must be at most 15°. For example, normal (0,0,1) and view (0,0.2588,0.9659)
    ''' make 15° and pass.
    ''' </summary>
    Public Function IsViewCompatible(vista As TipoVista) As Boolean
        If Not _drawPlaneLocked OrElse _activeDrawPlane3D Is Nothing Then Return True

        Dim viewDir As Vector3D?

        If vista = TipoVista.D3 Then
            viewDir = _current3DViewDirection
        Else
            viewDir = GetViewNormal2D(vista)
        End If

        If viewDir Is Nothing Then Return False

        Return _activeDrawPlane3D.IsViewCompatible(viewDir.Value, ANGLE_CHANGE_PLANE_DEG)
    End Function

    ''' <summary>
    ''' Each axis view looks along the axis it hides; D3 has no fixed normal and returns Nothing.
    ''' </summary>
    Private Shared Function GetViewNormal2D(vista As TipoVista) As Vector3D?
        Select Case vista

            Case TipoVista.XY
                Return New Vector3D(0.0, 0.0, 1.0)

            Case TipoVista.XZ
                Return New Vector3D(0.0, 1.0, 0.0)

            Case TipoVista.YZ
                Return New Vector3D(1.0, 0.0, 0.0)

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Plane given by an origin and a normal of any non-zero length; every distance uses the
    ''' normalized normal.
    ''' </summary>
    Public Class DrawPlane3D
        Public Property Origin As Point3D
        Public Property Normal As Vector3D

        ''' <summary>
        ''' For example, origin (0,0,2), normal (0,0,5) and point (1,1,7) give relative vector
        ''' (1,1,5) and distance 5.
        ''' </summary>
        Public Function GetSignedDistance(point As Point3D) As Double
            Dim unitNormal As Vector3D = GetUnitNormal()
            Dim rel As New Vector3D(point.X - Origin.X, point.Y - Origin.Y, point.Z - Origin.Z)

            Return Vector3D.DotProduct(rel, unitNormal)
        End Function

        ''' <summary>
        ''' Slides the point along the unit normal by target minus current distance; for example,
        ''' distance 5 with target 1 moves it by -4.
        ''' </summary>
        Public Function SetSignedDistance(point As Point3D, targetDistance As Double) As Point3D
            Dim unitNormal As Vector3D = GetUnitNormal()
            Dim currentDistance As Double = GetSignedDistance(point)
            Dim delta As Double = targetDistance - currentDistance

            Return New Point3D(
                    point.X + unitNormal.X * delta,
                    point.Y + unitNormal.Y * delta,
                    point.Z + unitNormal.Z * delta
                )
        End Function

        Public Function ProjectPoint(point As Point3D) As Point3D
            Return SetSignedDistance(point, 0.0)
        End Function

        ''' <summary>
        ''' Throws for limits outside 0 to 90 and returns False for a near-zero view. The absolute
        ''' cosine makes a view from behind count like one from the front.
        ''' </summary>
        Public Function IsViewCompatible(viewDirection As Vector3D, maximumAngleDegrees As Double) As Boolean
            If maximumAngleDegrees < 0.0 OrElse maximumAngleDegrees > 90.0 Then
                Throw New ArgumentOutOfRangeException(NameOf(maximumAngleDegrees))
            End If

            If viewDirection.LengthSquared < 0.000000000001 Then Return False

            Dim unitNormal As Vector3D = GetUnitNormal()
            Dim unitViewDirection As Vector3D = viewDirection
            unitViewDirection.Normalize()

            Dim cosine As Double = Math.Abs(Vector3D.DotProduct(unitNormal, unitViewDirection))

            ' Clamping keeps rounding above 1 out of Acos.
            cosine = Math.Max(0.0, Math.Min(1.0, cosine))

            Dim angle As Double = Math.Acos(cosine) * 180.0 / Math.PI

            Return angle <= maximumAngleDegrees
        End Function

        Private Function GetUnitNormal() As Vector3D
            Dim normal As Vector3D = Me.Normal

            ' A near-zero normal throws a localized error, so every distance call on such a plane
            ' fails.
            If normal.LengthSquared < 0.000000000001 Then
                Throw New InvalidOperationException(RMFreeCore.Localization.LocalizationService.T(
                        "DrawPolylineTool",
                        "Error.InvalidPlaneNormal"))
            End If

            normal.Normalize()
            Return normal
        End Function
    End Class

    ''' <summary>
    ''' Per-vertex state. GridPoint is the grid-rounded point and GridPlaneDistance its baseline
    ''' depth at creation; the ray is set only for free D3 vertices.
    ''' </summary>
    Private Class PolyVertex
        Public Property Point As Point3D
        Public Property IsSnapped As Boolean
        Public Property ViewAtCreation As TipoVista
        Public Property DrawPlane As DrawPlane3D
        Public Property HasResolvedPerpCoord As Boolean
        Public Property CoordinateStep As Integer
        Public Property GridPoint As Point3D
        Public Property GridPlaneDistance As Double
        Public Property InputRayOrigin As Point3D?
        Public Property InputRayDirection As Vector3D?
    End Class

    ''' <summary>
    ''' Points and ResolvedFlags are parallel lists, one entry per vertex.
    ''' </summary>
    Public Class PolylinePreviewData
        Public Property IsPointDrawing As Boolean
        Public Property HasCursorPoint As Boolean

        Public Property Points As List(Of Point3D)
        Public Property ResolvedFlags As List(Of Boolean)

        Public Property CurrentSnap As SnapResult
        Public Property LastWorld As Point3D
        Public Property FirstVertex As Point3D?

    End Class


    ''' <summary>
    ''' Signed distance of the most recent snapped vertex from the active plane, or 0 when there is
    ''' no plane or no snapped vertex.
    ''' </summary>
    Private Function GetCurrentProvisionalPlaneDistance() As Double
        If _activeDrawPlane3D Is Nothing Then Return 0.0
        For i = _vertices.Count - 1 To 0 Step -1
            If _vertices(i).IsSnapped Then Return _activeDrawPlane3D.GetSignedDistance(_vertices(i).Point)
        Next

        Return 0.0
    End Function

    Private ReadOnly Property CurrentCoordinateStep As Integer
        Get
            If Not _drawingGrid.Enabled Then Return 0
            Return _drawingGrid.Step
        End Get
    End Property

    ''' <summary>
    ''' Returns where a vertex should sit at the target signed distance from the plane. Grid
    ''' vertices shift their GridPoint by target minus their baseline, and an equal target returns
    ''' GridPoint exactly. For example, baseline 2 and target 5 push it 3 further along the normal.
    ''' Free D3 vertices with a ray meet the offset plane along that ray. Any other vertex slides
    ''' its own point along the normal.
    ''' </summary>
    Private Function ResolveVertexAtPlaneDistance(
    vertex As PolyVertex,
    plane As DrawPlane3D,
    targetDistance As Double
) As Point3D
        If vertex Is Nothing Then Throw New ArgumentNullException(NameOf(vertex))
        If plane Is Nothing Then Throw New ArgumentNullException(NameOf(plane))

        If vertex.CoordinateStep > 0 Then
            Dim deltaDistance As Double = targetDistance - vertex.GridPlaneDistance

            If deltaDistance = 0.0 Then Return vertex.GridPoint

            Return plane.SetSignedDistance(
                vertex.GridPoint,
                plane.GetSignedDistance(vertex.GridPoint) + deltaDistance
            )
        End If

        If Not vertex.IsSnapped AndAlso vertex.ViewAtCreation = TipoVista.D3 Then

            If vertex.InputRayOrigin IsNot Nothing AndAlso
               vertex.InputRayDirection IsNot Nothing Then

                Dim rayOrigin = vertex.InputRayOrigin.Value
                Dim rayDirection = vertex.InputRayDirection.Value

                If rayDirection.LengthSquared > 0.000000000001 Then
                    rayDirection.Normalize()

                    Dim planeNormal As Vector3D = plane.Normal

                    If planeNormal.LengthSquared > 0.000000000001 Then
                        planeNormal.Normalize()
                        Dim denom As Double = Vector3D.DotProduct(planeNormal, rayDirection)

                        If Math.Abs(denom) > 0.000000000001 Then
                            Dim rayDistance As Double = plane.GetSignedDistance(rayOrigin)
                            ' The ray parameter reaches the target depth. For example, an origin
                            ' at distance 10 with dot -1 and target 0 gives t = 10. A ray parallel
                            ' to the plane falls through to the normal slide.
                            Dim t As Double = (targetDistance - rayDistance) / denom

                            Return New Point3D(
                        rayOrigin.X + rayDirection.X * t,
                        rayOrigin.Y + rayDirection.Y * t,
                        rayOrigin.Z + rayDirection.Z * t
                    )
                        End If
                    End If
                End If
            End If
        End If

        Return plane.SetSignedDistance(vertex.Point, targetDistance)

    End Function

    ''' <summary>
    ''' Direction runs from the ray origin through the given point. When the two points coincide,
    ''' both fields are cleared, so the next D3 vertex stores no ray.
    ''' </summary>
    Public Sub UpdateCurrent3DInputRay(rayOrigin As Point3D, pointOnRay As Point3D)
        Dim rayDirection As New Vector3D(
        pointOnRay.X - rayOrigin.X,
        pointOnRay.Y - rayOrigin.Y,
        pointOnRay.Z - rayOrigin.Z
    )

        If rayDirection.LengthSquared <= 0.000000000001 Then
            _current3DInputRayOrigin = Nothing
            _current3DInputRayDirection = Nothing
            Exit Sub
        End If

        rayDirection.Normalize()

        _current3DInputRayOrigin = rayOrigin
        _current3DInputRayDirection = rayDirection
    End Sub

    ''' <summary>
    ''' Unlike NotifyFirstPointViewDirection, this keeps updating the pending direction for as long
    ''' as the plane is unlocked, not only while the list is empty.
    ''' </summary>
    Public Sub UpdateCurrent3DViewDirection(viewDirection As Vector3D)
        If viewDirection.LengthSquared <= 0.000000000001 Then Exit Sub

        viewDirection.Normalize()

        _current3DViewDirection = viewDirection

        If Not _drawPlaneLocked Then _pendingFirstPointViewDir = viewDirection
    End Sub


#End Region

#Region "Gestión de la eleccion de Planos 2D y 3D en las vistas"

    ' Si no pongo nada en el DrawPlane, asumo modo 3D en perspectiva
    ' Permitir dibujar en 3D prespectiva libremente usando la vista para construir un plano de dibujo temporal,
    ' pero sin bloquear el dibujo en vistas 2D ortogonales cuando está activa.

    Private Function DistanceToPlane(point As Point3D, plane As DrawPlane3D) As Double
        If plane Is Nothing Then Throw New ArgumentNullException(NameOf(plane))

        Return plane.GetSignedDistance(point)
    End Function

    Private Function SetDistanceToPlane(basePoint As Point3D, plane As DrawPlane3D, distance As Double) As Point3D
        If plane Is Nothing Then Throw New ArgumentNullException(NameOf(plane))

        Return plane.SetSignedDistance(basePoint, distance)
    End Function

    ''' <summary>
    ''' Crea un plano de dibujo 3D temporal a partir de un punto y la dirección de la vista actual.
    ''' </summary>
    ''' <param name="origin">Punto base del plano (normalmente el vértice en construcción)</param>
    ''' <param name="viewDir">Dirección de la vista actual en 3D</param>
    ''' <returns>DrawPlane3D con origen en el punto dado y normal orientada hacia la vista</returns>
    Private Function CreateDrawPlaneFromView(origin As Point3D, viewDir As Vector3D) As DrawPlane3D
        Dim normal = viewDir
        normal.Normalize()

        Return New DrawPlane3D With {
        .Origin = origin,
        .Normal = normal
    }
    End Function


    Private Function HasViewChangedEnough(oldNormal As Vector3D, newViewDir As Vector3D) As Boolean
        Dim a = oldNormal
        Dim b = newViewDir
        b.Normalize()

        Dim dot = Vector3D.DotProduct(a, b)

        ' Evitar errores numéricos
        dot = Math.Max(-1.0, Math.Min(1.0, dot))

        Dim angleDeg = Math.Acos(dot) * 180.0 / Math.PI

        Return angleDeg >= ANGLE_CHANGE_PLANE_DEG
    End Function

    ''' <summary>
    ''' Always records the 3D view; only a plane that is not locked turns to face it, keeping its
    ''' origin.
    ''' </summary>
    Public Sub NotifyViewRotation(newViewDir As Vector3D)
        If newViewDir.LengthSquared < 0.000000000001 Then Exit Sub

        newViewDir.Normalize()
        _current3DViewDirection = newViewDir

        If _activeDrawPlane3D Is Nothing Then Exit Sub

        ' Si el plano de dibujo SÍ está bloqueado, no se puede mover:
        ' se conserva la geometría de ese plano.
        If _drawPlaneLocked Then Exit Sub

        ' Si el plano de dibujo NO está bloqueado, se reorienta según la nueva vista libre 3D.
        _activeDrawPlane3D = CreateDrawPlaneFromView(_activeDrawPlane3D.Origin, newViewDir)

    End Sub

    ''' <summary>
    ''' Devuelve el origen del plano 3D de entrada actual.
    ''' </summary>
    Public Function GetCurrentInputPlaneOrigin() As Point3D?
        Dim plane = GetCurrentInputPlane3D()
        If plane Is Nothing Then Return Nothing

        Return plane.Origin
    End Function


    ''' <summary>
    ''' The active plane moved to the last snapped vertex's depth. For example, origin (0,0,0),
    ''' normal (0,0,1) and a snapped vertex at z=3 give origin (0,0,3) with the same normal. If the
    ''' 3D view has turned past 15°, a plane facing the view through the last vertex is returned
    ''' instead.
    ''' </summary>
    Public Function GetCurrentInputPlane3D() As DrawPlane3D
        If _activeDrawPlane3D Is Nothing Then Return Nothing

        Dim currentDistance As Double = GetCurrentProvisionalPlaneDistance()

        Dim currentPlanePoint As Point3D =
        _activeDrawPlane3D.SetSignedDistance(
            _activeDrawPlane3D.Origin,
            currentDistance
        )

        If _current3DViewDirection IsNot Nothing AndAlso
           Not IsViewCompatible(TipoVista.D3) Then

            Dim anchorPoint As Point3D = currentPlanePoint

            If _vertices.Count > 0 Then
                anchorPoint = _vertices.Last().Point
            End If

            Return CreateDrawPlaneFromView(anchorPoint, _current3DViewDirection.Value)
        End If

        Return New DrawPlane3D With {
        .Origin = currentPlanePoint,
        .Normal = _activeDrawPlane3D.Normal
    }
    End Function


#End Region

End Class
