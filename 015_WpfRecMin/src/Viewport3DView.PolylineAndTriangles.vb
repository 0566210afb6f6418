' Builds the 3D scene content for the viewport control: edge outlines and cached, smoothed meshes
' for triangle groups, the live preview of a polyline being drawn, and orange bounding boxes
' around selected entities. Models created for entities are added to the HelixToolkit viewport and
' registered in _modelsByKey, and their Phong materials are collected in _materials. Smoothed
' triangle meshes are kept per group in _triangleMeshCache. A cache entry is rebuilt when the
' group's MeshVersion changes, and only recoloured when just its ColorVersion changes. The
' polyline preview follows the tool's DrawingVerticesChanged event, and localized labels follow
' the culture-changed event, which is subscribed once on Loaded.
Imports System.IO
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports HelixToolkit
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class Viewport3DView
    Inherits UserControl
    Implements IDisposable

    ' ############## AUTO-ORBIT (rotación automática) ##############
    Private ReadOnly _autoOrbitClock As New System.Diagnostics.Stopwatch()
    Private _autoOrbitSpeed As Double = 15.0
    Private _benched3DGroup As Integer = -1
    Private _benched3DReferenceVertex As Integer = -1

    ' HOVER VISUAL DE ELEMENTOS DE TRIANGULOS
    Private _elementHover3D As Integer = -1
    ''' <summary>
    ''' For each element being moved as part of a group preview, holds a pair of transforms: a
    ''' general Transform3D and a TranslateTransform3D.
    ''' </summary>
    Private ReadOnly _groupMovePreview3D As New Dictionary(Of Element3D, (Media3D.Transform3D, Media3D.TranslateTransform3D))
    Private ReadOnly _liveMachineVisuals As New Dictionary(Of Integer, LiveMachineVisual)

    Public Property IsActiveViewport As Boolean = True
    ''' <summary>
    ''' Each distinct PhongMaterial of a mesh model passed to RegisterModel is stored once.
    ''' </summary>
    Private _materials As New List(Of PhongMaterial)
    Private ReadOnly _generatedTextureStreams As New List(Of MemoryStream)

    Private _sunAzimuthOffsetDeg As Double = 30.0

    Private _selectionBoxColor3D As Color = Color.FromRgb(255, 140, 0)
    ''' <summary>
    ''' One entity key can map to several models, such as a triangle group's fill and its "edge"
    ''' outline. RegisterModel appends to the list and does not remove duplicates.
    ''' </summary>
    Private ReadOnly _modelsByKey As New Dictionary(Of EntityKey, List(Of Element3D))
    Private ReadOnly _selectionModels3D As New List(Of Element3D)

    Private _snapMarkerSize3D As Integer = 18
    Private _snapMarkerInnerSize3D As Integer = 5

    Private _leftDown As Boolean = False
    Private _rightDown As Boolean = False

    Private _cameraRotating As Boolean = False
    Private _localizationSubscribed As Boolean = False

    ''' <summary>
    ''' Screen snap tolerance in pixels. It defaults to 8 and is replaced by
    ''' ViewportState.SnapTolerancePx whenever the polyline preview is initialized with a project
    ''' loaded.
    ''' </summary>
    Private snapPx As Double = 8

    Private _isAdjustingCamera As Boolean = False


    Private _disposed As Boolean = False

    ''' <summary>
    ''' Keys are compared case-insensitively, so two texture keys that differ only in letter case
    ''' share one entry.
    ''' </summary>
    Private ReadOnly _rasterTextureCache As New Dictionary(Of String, RasterTextureCacheEntry)(StringComparer.OrdinalIgnoreCase)
    Private _rasterTextureCacheUseCounter As Long = 0
    Private _centerInitialized As Boolean = False
    ''' <summary>
    ''' Keyed by triangle group index. An entry is replaced when the group's MeshVersion no longer
    ''' matches, removed by InvalidarCacheTriangulos, and emptied by LimpiarCacheTriangulos.
    ''' </summary>
    Private ReadOnly _triangleMeshCache As New Dictionary(Of Integer, TriangleMeshCache)

    Private _modoIluminacionActual As ModoIluminacion3D = ModoIluminacion3D.ColorTecnico

    ''' <summary>
    ''' Turns every triangle edge of group gi into its own two-point line segment, so segments never
    ''' share positions. For example, a single triangle V0,V1,V2 yields 6 positions and the indices
    ''' 0..5. An edge whose EdgeKey has already been seen is skipped, so the same vertex pair is not
    ''' drawn twice.
    ''' </summary>
    Private Function CrearBordesDeGrupo(triMgr As TriangleManager, gi As Integer) As LineGeometry3D
        Dim edgeGeom As New LineGeometry3D()
        Dim positions As New Vector3Collection()
        Dim indices As New IntCollection()
        Dim added As New Dictionary(Of EdgeKey, Integer)()

        For Each t As Triangle In triMgr.GetTrianglesOfGroup(gi)
            Dim vIdx As Integer() = New Integer() {t.V0, t.V1, t.V2}
            For e As Integer = 0 To 2
                Dim a As Integer = vIdx(e)
                Dim b As Integer = vIdx((e + 1) Mod 3)
                Dim key As EdgeKey = New EdgeKey(a, b)
                If added.ContainsKey(key) Then Continue For

                Dim pA As Point3D = triMgr.Vertices(a).Position
                Dim pB As Point3D = triMgr.Vertices(b).Position
                ' The new segment starts at the current position count, which makes its indices
                ' idx and idx+1.
                Dim idx As Integer = positions.Count
                ' The points are offset by _center before narrowing to Single. This keeps
                ' precision that would be lost if large absolute coordinates were converted to
                ' Single directly.
                positions.Add(New Vector3(CSng(pA.X - _center.X), CSng(pA.Y - _center.Y), CSng(pA.Z - _center.Z)))
                positions.Add(New Vector3(CSng(pB.X - _center.X), CSng(pB.Y - _center.Y), CSng(pB.Z - _center.Z)))
                indices.Add(idx)
                indices.Add(idx + 1)
                added(key) = idx
            Next
        Next

        edgeGeom.Positions = positions
        edgeGeom.Indices = indices
        Return edgeGeom
    End Function

    ''' <summary>
    ''' Does nothing when there is no project or the index is out of range. It also skips groups
    ''' that are deleted, hidden, empty, or have an edge width of zero or less.
    ''' </summary>
    Private Sub AñadirBordesTriangulos(groupIndex As Integer)
        Dim tm As TriangleManager = _proyecto?.Triangulos
        If tm Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= tm.Groups.Count Then Exit Sub

        Dim grupo As TriangleGroup = tm.Groups(groupIndex)
        If grupo Is Nothing OrElse grupo.Deleted OrElse Not grupo.Visible OrElse grupo.Count = 0 OrElse grupo.EdgeWidth <= 0 Then Exit Sub

        Dim edgeGeom As LineGeometry3D = CrearBordesDeGrupo(tm, groupIndex)
        ' When EdgeSameAsFill is set, the outline uses the group's fill colour instead of its own
        ' edge colour.
        Dim edgeColor As Color = If(grupo.EdgeSameAsFill, ArgbToMediaColor(grupo.ColorArgb), ArgbToMediaColor(grupo.EdgeColorArgb))
        ' Inactive groups keep their RGB values but drop to alpha 75 of 255, so their edges appear
        ' faded.
        If Not grupo.Active Then edgeColor = Color.FromArgb(75, edgeColor.R, edgeColor.G, edgeColor.B)
        Dim edgeModel As LineGeometryModel3D = New LineGeometryModel3D With {
            .Geometry = edgeGeom,
            .Color = edgeColor,
            .Thickness = grupo.EdgeWidth * LineThickness3DFactor
        }

        viewport.Items.Add(edgeModel)
        ' The outline is registered under the group's triangle key with the tag "edge", so it can
        ' be found separately from the group's other models.
        RegisterModel(New EntityKey(TipoEntidad.Triangulo, groupIndex, "edge"), edgeModel)
    End Sub

    Public Sub New()
        InitializeComponent()
        ' InitializeComponent has to run first, because viewport setup and localization use the
        ' named elements it creates.
        InicializarViewport()
        ApplyLocalization()
    End Sub

    ''' <summary>
    ''' Detaches the handler from the previous tool before swapping, so the old tool can no longer
    ''' drive this preview. The preview models are then rebuilt and synced once at once, before any
    ''' event fires. Passing Nothing clears the preview.
    ''' </summary>
    Public Sub SetPolylineTool(tool As DrawPolylineTool)
        If _polyTool IsNot Nothing Then
            RemoveHandler _polyTool.DrawingVerticesChanged, AddressOf OnDrawingVerticesChanged
        End If
        _polyTool = tool
        InicializarPreviewPolilinea(tool)
        If _polyTool IsNot Nothing Then
            AddHandler _polyTool.DrawingVerticesChanged, AddressOf OnDrawingVerticesChanged
        End If
        OnDrawingVerticesChanged()
    End Sub

    ''' <summary>
    ''' Ignored after disposal. With no active tool, no project, or no vertices yet, it falls back
    ''' to UpdatePreview3D(True). Otherwise it refreshes the information panel from the tool's
    ''' preview data.
    ''' </summary>
    Private Sub OnDrawingVerticesChanged()
        If _disposed Then Exit Sub
        If _polyTool Is Nothing OrElse Not _polyTool.IsActive OrElse _proyecto Is Nothing Then
            UpdatePreview3D(True)
            Exit Sub
        End If
        If _polyTool.Vertices3D.Count = 0 Then
            UpdatePreview3D(True)
            Exit Sub
        End If
        UpdatePolylineInformation(_polyTool.GetPreviewData(), True)
    End Sub

    Private Sub UpdatePolylineInformation(data As DrawPolylineTool.PolylinePreviewData, Optional showProvisional As Boolean = True)
        Dim info As PolylineDrawingInformation = PolylineDrawingInformation.Calculate(data, ViewportState, showProvisional)
        ' Calculate may return Nothing, and in that case the panel is collapsed and its text is
        ' left unchanged.
        polylineInformationPanel.Visibility = If(info Is Nothing, Visibility.Collapsed, Visibility.Visible)
        If info IsNot Nothing Then
            polylineInformationText.Text = String.Join(Environment.NewLine, info.GetLines())
            ' The panel width is capped 24 px below the render host width and clamped at 0. For
            ' example, a host 300 px wide gives 276, and one 10 px wide gives 0.
            polylineInformationPanel.MaxWidth = Math.Max(0.0, renderHost3D.ActualWidth - 24)
        End If
    End Sub

    Private Function Translate(key As String) As String
        Return LocalizationService.T("Viewport3D", key)
    End Function

    Public Sub ApplyLocalization()
        ' Labels are not touched once the control has been disposed.
        If _disposed Then Exit Sub
        txtAmbientLight.Text = Translate("AmbientLight")
        txtDiffuseLight.Text = Translate("DiffuseLight")
        txtSpecular.Text = Translate("Specular")
    End Sub

    ''' <summary>
    ''' Loaded can fire more than once, for example when the control re-enters the visual tree. The
    ''' flag keeps CultureChanged from being subscribed twice, which would apply localization twice
    ''' per change.
    ''' </summary>
    Private Sub Viewport3DView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not _localizationSubscribed Then
            AddHandler LocalizationService.CultureChanged, AddressOf OnLocalizationCultureChanged
            _localizationSubscribed = True
        End If
        ApplyLocalization()
    End Sub

    ''' <summary>
    ''' With smoothing off, or with mode None, a fresh mesh is built on every call and nothing is
    ''' cached. For a smoothed mode, the cached MeshGeometry3D instance is returned itself, so
    ''' repeated calls hand back the same object.
    ''' </summary>
    Private Function ObtenerMallaTriangulos(triMgr As TriangleManager, gi As Integer, suavizar As Boolean, smoothingMode As TriangleSmoothingMode, smoothingAngleDeg As Double, opacityFactor As Single, textureResult As RasterTextureResult) As MeshGeometry3D
        Dim malla As MeshGeometry3D
        Dim modoEfectivo As TriangleSmoothingMode = If(suavizar, smoothingMode, TriangleSmoothingMode.None)
        If modoEfectivo = TriangleSmoothingMode.None Then
            malla = CrearMallaDeGrupo(triMgr, gi, suavizar, smoothingMode, smoothingAngleDeg, opacityFactor, textureResult, Nothing)
            Return malla
        End If

        Dim grupo As TriangleGroup = triMgr.Groups(gi)
        Dim cache As TriangleMeshCache = Nothing
        ' A MeshVersion mismatch replaces the whole entry. This drops the meshes of all three
        ' smoothing modes at once.
        If Not _triangleMeshCache.TryGetValue(gi, cache) OrElse cache.MeshVersion <> grupo.MeshVersion Then
            cache = New TriangleMeshCache With {.MeshVersion = grupo.MeshVersion}
            _triangleMeshCache(gi) = cache
        End If

        Dim textured As Boolean = textureResult IsNot Nothing
        Select Case modoEfectivo
            Case TriangleSmoothingMode.Extended
                ' The mesh is rebuilt when it is missing, when the opacity changed, or when it
                ' switched between textured and untextured. Only whether a texture is present is
                ' compared, not which texture it is. The fuentes list is filled with the source
                ' triangle of each vertex, for later recolouring.
                If cache.ExtendedMesh Is Nothing OrElse cache.ExtendedAlpha <> opacityFactor OrElse cache.ExtendedTextured <> textured Then
                    Dim fuentes As New List(Of Integer)()
                    cache.ExtendedMesh = CrearMallaDeGrupo(triMgr, gi, suavizar, smoothingMode, smoothingAngleDeg, opacityFactor, textureResult, fuentes)
                    cache.ExtendedColorSources = fuentes.ToArray()
                    cache.ExtendedColorVersion = grupo.ColorVersion
                    cache.ExtendedAlpha = opacityFactor
                    cache.ExtendedTextured = textured
                ElseIf cache.ExtendedColorVersion <> grupo.ColorVersion Then
                    ActualizarColoresMalla(triMgr, gi, cache.ExtendedMesh, cache.ExtendedColorSources, opacityFactor)
                    cache.ExtendedColorVersion = grupo.ColorVersion
                End If
                malla = cache.ExtendedMesh
                Return malla

            Case TriangleSmoothingMode.Vertex
                If cache.VertexMesh Is Nothing OrElse cache.VertexAlpha <> opacityFactor OrElse cache.VertexTextured <> textured Then
                    Dim fuentes As New List(Of Integer)()
                    cache.VertexMesh = CrearMallaDeGrupo(triMgr, gi, suavizar, smoothingMode, smoothingAngleDeg, opacityFactor, textureResult, fuentes)
                    cache.VertexColorSources = fuentes.ToArray()
                    cache.VertexColorVersion = grupo.ColorVersion
                    cache.VertexAlpha = opacityFactor
                    cache.VertexTextured = textured
                ElseIf cache.VertexColorVersion <> grupo.ColorVersion Then
                    ActualizarColoresMalla(triMgr, gi, cache.VertexMesh, cache.VertexColorSources, opacityFactor)
                    cache.VertexColorVersion = grupo.ColorVersion
                End If
                malla = cache.VertexMesh
                Return malla

            Case TriangleSmoothingMode.Angle
                ' The Angle mode also rebuilds when the smoothing angle differs from the one the
                ' mesh was built with.
                If cache.AngleMesh Is Nothing OrElse cache.AngleDeg <> smoothingAngleDeg OrElse cache.AngleAlpha <> opacityFactor OrElse cache.AngleTextured <> textured Then
                    Dim fuentes As New List(Of Integer)()
                    cache.AngleMesh = CrearMallaDeGrupo(triMgr, gi, suavizar, smoothingMode, smoothingAngleDeg, opacityFactor, textureResult, fuentes)
                    cache.AngleColorSources = fuentes.ToArray()
                    cache.AngleColorVersion = grupo.ColorVersion
                    cache.AngleDeg = smoothingAngleDeg
                    cache.AngleAlpha = opacityFactor
                    cache.AngleTextured = textured
                ElseIf cache.AngleColorVersion <> grupo.ColorVersion Then
                    ActualizarColoresMalla(triMgr, gi, cache.AngleMesh, cache.AngleColorSources, opacityFactor)
                    cache.AngleColorVersion = grupo.ColorVersion
                End If
                malla = cache.AngleMesh
                Return malla
        End Select

        ' Reached only for a non-None mode other than the three cached ones. Such a mode is built
        ' without caching.
        malla = CrearMallaDeGrupo(triMgr, gi, suavizar, smoothingMode, smoothingAngleDeg, opacityFactor, textureResult, Nothing)
        Return malla
    End Function

    ''' <summary>
    ''' colorSources gives, for each mesh position, the triangle index relative to the group that
    ''' the position came from. If its length does not match the position count, the mesh is left
    ''' untouched.
    ''' </summary>
    Private Sub ActualizarColoresMalla(triMgr As TriangleManager, gi As Integer, mesh As MeshGeometry3D, colorSources As Integer(), opacityFactor As Single)
        If mesh Is Nothing OrElse colorSources Is Nothing OrElse mesh.Positions.Count <> colorSources.Length Then Exit Sub

        Dim grupo As TriangleGroup = triMgr.Groups(gi)
        Dim tris As List(Of Triangle) = triMgr.Triangles
        Dim inicio As Integer = grupo.StartIndex
        Dim colores As New Color4Collection()
        colores.Capacity = colorSources.Length

        For Each src As Integer In colorSources
            ' Any source index outside the group or the triangle list aborts the method before
            ' mesh.Colors is assigned. The mesh therefore keeps its old colours rather than
            ' getting a partial update.
            If src < 0 OrElse src >= grupo.Count Then Exit Sub
            ' Group-relative indices are offset by the group start. For example, StartIndex 40
            ' with src 3 reads triangle 43.
            Dim triIdx As Integer = inicio + src
            If triIdx < 0 OrElse triIdx >= tris.Count Then Exit Sub
            Dim colorTri As HelixToolkit.Maths.Color4 = ArgbToColor4(tris(triIdx).ColorArgb)
            ' The triangle's own alpha is scaled by the opacity factor. For example, 1.0 × 0.5
            ' gives 0.5.
            colorTri.Alpha *= opacityFactor
            colores.Add(colorTri)
        Next

        mesh.Colors = colores
    End Sub

    Private Sub InvalidarCacheTriangulos(gi As Integer)
        _triangleMeshCache.Remove(gi)
    End Sub

    ''' <summary>
    ''' The cache is dropped before the refresh, so the rebuild cannot reuse a mesh made from the
    ''' old geometry.
    ''' </summary>
    Public Sub NotificarCambioGeometriaTriangulos(groupIndex As Integer)
        InvalidarCacheTriangulos(groupIndex)
        RefrescarGrupoTriangulos3D(groupIndex)
    End Sub

    Private Sub LimpiarCacheTriangulos()
        _triangleMeshCache.Clear()
    End Sub

    ''' <summary>
    ''' The event may be raised off the UI thread. In that case the update is queued asynchronously
    ''' on the dispatcher, and ApplyLocalization checks _disposed again when it runs.
    ''' </summary>
    Private Sub OnLocalizationCultureChanged(sender As Object, e As EventArgs)
        If _disposed Then Exit Sub
        If Dispatcher.CheckAccess() Then
            ApplyLocalization()
            Exit Sub
        End If
        Dispatcher.BeginInvoke(New Action(AddressOf ApplyLocalization))
    End Sub

    Private Sub InicializarPreviewPolilinea(tool As DrawPolylineTool)
        If _proyecto IsNot Nothing Then
            snapPx = ViewportState.SnapTolerancePx
        End If

        ' Removes any preview models left from an earlier call first, so repeated initialisation
        ' does not stack duplicates in the viewport.
        For Each oldModel As Element3D In New Element3D() {_previewSnapVertices, _previewSnap, _previewLine, _previewPoints, _previewResolvedPoints}
            If oldModel IsNot Nothing Then viewport.Items.Remove(oldModel)
        Next

        _previewLine = New LineGeometryModel3D With {
            .Color = Colors.DarkBlue,
            .Smoothness = 1,
            .Thickness = 0.7,
            .Geometry = New LineGeometry3D()
        }

        ' The point models start collapsed and only become visible once there is something to
        ' show.
        _previewPoints = New PointGeometryModel3D With {
            .Color = Colors.Red,
            .Size = New Size(6, 6),
            .Geometry = New PointGeometry3D(),
            .Visibility = Visibility.Collapsed
        }

        _previewResolvedPoints = New PointGeometryModel3D With {
            .Color = Colors.Green,
            .Size = New Size(6, 6),
            .Geometry = New PointGeometry3D(),
            .Visibility = Visibility.Collapsed
        }

        Dim texturaSnap As MemoryStream = CrearTexturaSnap3D()
        Dim billboard As New BillboardSingleImage3D(texturaSnap)
        _previewSnap = New BillboardTextModel3D With {
            .Geometry = billboard,
            .Visibility = Visibility.Collapsed,
            .DepthBias = -10000
        }

        _previewSnapVertices = New PointGeometryModel3D With {
            .Color = Colors.DarkOrange,
            .Size = New Size(4, 4),
            .Figure = PointFigure.Ellipse,
            .IsHitTestVisible = False,
            .DepthBias = -100,
            .Visibility = Visibility.Collapsed
        }
        ' Cached snap vertex positions are discarded, because they belonged to the previous
        ' preview models.
        _snapVertexPositions = Nothing

        viewport.Items.Add(_previewSnapVertices)
        viewport.Items.Add(_previewSnap)
        viewport.Items.Add(_previewLine)
        viewport.Items.Add(_previewPoints)
        viewport.Items.Add(_previewResolvedPoints)
    End Sub

    ''' <summary>
    ''' Removes all triangle models and then re-adds them in the project's draw order. Only triangle
    ''' items that are visible, not deleted and active are added.
    ''' </summary>
    Public Sub RefrescarTriangulos3D()
        ClearTriangulos3D()
        If _proyecto Is Nothing OrElse _proyecto.Triangulos Is Nothing Then Exit Sub

        For Each item As DrawItem In _proyecto.GetDrawItemsOrdered()
            If item.Visible AndAlso Not item.Deleted AndAlso item.Active Then
                If item.Key.Tipo = TipoEntidad.Triangulo Then
                    AñadirTriangulos(item.Key.GroupIndex)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Null models are ignored. Each model is appended to its key's list, and the Phong material of
    ''' a mesh model is recorded once.
    ''' </summary>
    Private Sub RegisterModel(key As EntityKey, model3D As Element3D)
        If model3D Is Nothing Then Exit Sub

        Dim lista As List(Of Element3D) = Nothing
        If Not _modelsByKey.TryGetValue(key, lista) Then
            lista = New List(Of Element3D)()
            _modelsByKey(key) = lista
        End If
        lista.Add(model3D)

        Dim meshModel As MeshGeometryModel3D = TryCast(model3D, MeshGeometryModel3D)
        If meshModel IsNot Nothing Then
            Dim mat As PhongMaterial = TryCast(meshModel.Material, PhongMaterial)
            If mat IsNot Nothing AndAlso Not _materials.Contains(mat) Then
                _materials.Add(mat)
            End If
        End If
    End Sub

    Private Sub ClearSelectionBoxes3D()
        ' Without a viewport there is nothing to remove the boxes from, so only the tracking list
        ' is cleared.
        If viewport Is Nothing Then
            _selectionModels3D.Clear()
            Exit Sub
        End If

        For Each m As Element3D In _selectionModels3D
            viewport.Items.Remove(m)
        Next
        _selectionModels3D.Clear()
    End Sub

    ''' <summary>
    ''' Rebuilds every box on each call. Entries are skipped when their group is missing, deleted or
    ''' hidden, or when the bounding box result reports no valid box in Item3.
    ''' </summary>
    Public Sub UpdateSelectionBoxes3D()
        ClearSelectionBoxes3D()
        If _proyecto Is Nothing OrElse viewport Is Nothing OrElse _proyecto.SelectedEntities Is Nothing OrElse _proyecto.SelectedEntities.Count = 0 Then Exit Sub

        For Each sel As EntityRef In _proyecto.SelectedEntities
            Dim grp As IEntityGroup = _proyecto.GetGroup(sel.Tipo, sel.GroupIndex)
            If grp IsNot Nothing AndAlso Not grp.Deleted AndAlso grp.Visible Then
                Dim bbox As (Point3D, Point3D, Boolean) = _proyecto.GetGroupBoundingBox(sel.Tipo, sel.GroupIndex)
                If bbox.Item3 Then
                    AddSelectionBox3D(bbox.Item1, bbox.Item2)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The box corners are p0–p3 for the ring at minimum Z and p4–p7 for the ring at maximum Z.
    ''' </summary>
    Private Sub AddSelectionBox3D(minPoint As Point3D, maxPoint As Point3D)
        Dim p0 As Vector3 = ToVec3(New Point3D(minPoint.X, minPoint.Y, minPoint.Z))
        Dim p1 As Vector3 = ToVec3(New Point3D(maxPoint.X, minPoint.Y, minPoint.Z))
        Dim p2 As Vector3 = ToVec3(New Point3D(maxPoint.X, maxPoint.Y, minPoint.Z))
        Dim p3 As Vector3 = ToVec3(New Point3D(minPoint.X, maxPoint.Y, minPoint.Z))
        Dim p4 As Vector3 = ToVec3(New Point3D(minPoint.X, minPoint.Y, maxPoint.Z))
        Dim p5 As Vector3 = ToVec3(New Point3D(maxPoint.X, minPoint.Y, maxPoint.Z))
        Dim p6 As Vector3 = ToVec3(New Point3D(maxPoint.X, maxPoint.Y, maxPoint.Z))
        Dim p7 As Vector3 = ToVec3(New Point3D(minPoint.X, maxPoint.Y, maxPoint.Z))

        ' 24 positions form 12 edges as consecutive pairs: the bottom ring, then the top ring,
        ' then the four vertical edges.
        Dim positions As Vector3Collection = New Vector3Collection From {
            p0, p1, p1, p2, p2, p3, p3, p0,
            p4, p5, p5, p6, p6, p7, p7, p4,
            p0, p4, p1, p5, p2, p6, p3, p7
        }

        Dim indices As New IntCollection()
        ' The indices simply run 0..23, so each consecutive pair of positions draws one edge.
        For idx As Integer = 0 To positions.Count - 1
            indices.Add(idx)
        Next

        Dim geom As LineGeometry3D = New LineGeometry3D With {
            .Positions = positions,
            .Indices = indices
        }

        Dim boxModel As LineGeometryModel3D = New LineGeometryModel3D With {
            .Geometry = geom,
            .Color = _selectionBoxColor3D,
            .Thickness = 1
        }

        viewport.Items.Add(boxModel)
        ' Tracked so that ClearSelectionBoxes3D can remove the box on the next refresh.
        _selectionModels3D.Add(boxModel)
    End Sub
End Class
