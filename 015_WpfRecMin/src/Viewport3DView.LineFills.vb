' Keeps the 3D viewport in step with the project and with the polyline drawing tool. When the
' project changes, OnProyectoModificado runs on the UI thread: it recomputes bounds, shifts the
' camera if the scene center moved, stores the new radius, then clears and rebuilds every model
' from the project's ordered draw items. UpdatePreview3D turns the tool's preview data into point,
' line and snap-marker visuals. Closed line groups can be filled: their vertices are triangulated
' into a mesh and shaded with either a solid Phong material or a tiled hatch texture whose
' coordinates depend on the shared _center and _radius.
Option Strict On
Imports System.ComponentModel
Imports System.IO
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Threading
Imports System.Drawing
Imports HelixToolkit
Imports HelixToolkit.SharpDX
Imports HelixToolkit.SharpDX.Cameras
Imports HelixToolkit.Wpf.SharpDX
Imports SharpDX.Direct3D11
Imports MelviLor
Imports GarmeRen
Imports CurveType = GarmeRen.CurveType
Imports Keyboard = System.Windows.Input.Keyboard
Imports Rectangle = System.Drawing.Rectangle
Imports Color = System.Drawing.Color
Imports Point = System.Windows.Point
Imports RMFreeForms
Imports HelixToolkit.Maths

Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

    ''' <summary>
    ''' Each legend panel on the canvas reapplies its stored position after a resize; children that
    ''' are not legend panels are skipped.
    ''' </summary>
    Private Sub LegendOverlayCanvas_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles legendOverlayCanvas.SizeChanged
        For Each child As Object In legendOverlayCanvas.Children
            Dim legendPanel As LegendOverlayPanel3D = TryCast(child, LegendOverlayPanel3D)
            If legendPanel IsNot Nothing Then
                legendPanel.ApplyStoredPosition()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The information panel and snap-vertex markers are collapsed first, so they only show again
    ''' when the tool is active and returns preview data. The early returns for a missing project or
    ''' missing preview data leave the other preview visuals as they were.
    ''' </summary>
    Private Sub UpdatePreview3D(Optional showProvisionalSegment As Boolean = True)
        polylineInformationPanel.Visibility = Visibility.Collapsed

        If _previewSnapVertices IsNot Nothing Then
            _previewSnapVertices.Visibility = Visibility.Collapsed
        End If

        ' With no tool, or an inactive one, every preview visual is collapsed.
        If _polyTool Is Nothing OrElse Not _polyTool.IsActive Then
            If _previewLine IsNot Nothing Then
                _previewLine.Visibility = Visibility.Collapsed
            End If

            If _previewPoints IsNot Nothing Then
                _previewPoints.Visibility = Visibility.Collapsed
            End If

            If _previewResolvedPoints IsNot Nothing Then
                _previewResolvedPoints.Visibility = Visibility.Collapsed
            End If

            If _previewSnap IsNot Nothing Then
                _previewSnap.Visibility = Visibility.Collapsed
            End If

            Return
        End If

        If _proyecto Is Nothing Then
            Return
        End If

        ' The tool receives the current viewport state before any preview data or snap markers are
        ' requested from it.
        _polyTool.SetViewState(Me.ViewportState)

        Dim previewData As DrawPolylineTool.PolylinePreviewData = _polyTool.GetPreviewData()
        If previewData Is Nothing Then
            Return
        End If

        Dim snapVertices As IReadOnlyList(Of Point3D) = _polyTool.GetSnapVertexMarkers()

        If _previewSnapVertices IsNot Nothing Then
            ' The marker geometry is rebuilt only when the tool returns a different list instance.
            ' A list that was already rendered is reused as is.
            If Not ReferenceEquals(_snapVertexPositions, snapVertices) Then
                Dim snapVertexPositionsCollection As New Vector3Collection()
                For Each snapPoint As Point3D In snapVertices
                    Dim snapVertexPosition As Vector3 = ToVec3(snapPoint)
                    If IsFiniteVector(snapVertexPosition) Then
                        snapVertexPositionsCollection.Add(snapVertexPosition)
                    End If
                Next

                _previewSnapVertices.Geometry = New PointGeometry3D() With {
                    .Positions = snapVertexPositionsCollection
                }
                _snapVertexPositions = snapVertices
            End If

            _previewSnapVertices.Visibility = If(snapVertices.Count > 0, Visibility.Visible, Visibility.Collapsed)
        End If

        UpdatePolylineInformation(previewData, showProvisionalSegment)

        Dim provisionalPositions As New Vector3Collection()
        Dim resolvedPositions As New Vector3Collection()
        ' lineStrip holds exactly one entry per preview point, with Nothing for a non-finite
        ' point. Index i therefore still matches previewData.Points when segments are built later.
        Dim lineStrip As New List(Of Vector3?)()

        For i As Integer = 0 To previewData.Points.Count - 1
            Dim previewPoint As Vector3 = ToVec3(previewData.Points(i))
            If Not IsFiniteVector(previewPoint) Then
                lineStrip.Add(Nothing)
                Continue For
            End If

            lineStrip.Add(previewPoint)

            ' ResolvedFlags may be shorter than Points, and any point without a flag is treated as
            ' provisional.
            If i < previewData.ResolvedFlags.Count AndAlso previewData.ResolvedFlags(i) Then
                resolvedPositions.Add(previewPoint)
            Else
                provisionalPositions.Add(previewPoint)
            End If
        Next

        ' In point-drawing mode the cursor is shown as one more provisional point instead of a
        ' rubber-band segment.
        If previewData.IsPointDrawing AndAlso previewData.HasCursorPoint Then
            If showProvisionalSegment Then
                Dim cursorPoint As Vector3 = ToVec3(previewData.LastWorld)
                If IsFiniteVector(cursorPoint) Then
                    provisionalPositions.Add(cursorPoint)
                End If
            End If
        End If

        _previewPoints.Geometry = New PointGeometry3D() With {
            .Positions = provisionalPositions
        }
        _previewPoints.Visibility = If(provisionalPositions.Count > 0, Visibility.Visible, Visibility.Collapsed)

        _previewResolvedPoints.Geometry = New PointGeometry3D() With {
            .Positions = resolvedPositions
        }
        _previewResolvedPoints.Visibility = If(resolvedPositions.Count > 0, Visibility.Visible, Visibility.Collapsed)

        ' The snap marker is shown only when a snap exists, is valid, and its world point converts
        ' to a finite vector.
        Dim shouldShowSnap As Boolean = previewData.CurrentSnap IsNot Nothing AndAlso
                                         previewData.CurrentSnap.IsValid AndAlso
                                         IsFiniteVector(ToVec3(previewData.CurrentSnap.WorldPoint))

        If shouldShowSnap Then
            ' The existing billboard geometry is moved rather than replaced. If the geometry is
            ' not a BillboardSingleImage3D, the marker's visibility is not changed.
            Dim billboardText As BillboardSingleImage3D = TryCast(_previewSnap.Geometry, BillboardSingleImage3D)
            If billboardText IsNot Nothing Then
                billboardText.Center = ToVec3(previewData.CurrentSnap.WorldPoint)
                _previewSnap.Visibility = Visibility.Visible
            End If
        Else
            _previewSnap.Visibility = Visibility.Collapsed
        End If

        Dim linePositions As New Vector3Collection()
        Dim lineIndices As New IntCollection()

        ' Segments join only neighbouring finite points. For example, points P0, P1, NaN, P3, P4
        ' give positions P0, P1, P3, P4 and index pairs (0,1) and (2,3), which leaves a gap where
        ' the invalid point was.
        If Not previewData.IsPointDrawing Then
            For i As Integer = 0 To previewData.Points.Count - 1
                If lineStrip(i).HasValue Then
                    linePositions.Add(lineStrip(i).Value)

                    If i > 0 AndAlso lineStrip(i - 1).HasValue Then
                        lineIndices.Add(linePositions.Count - 2)
                        lineIndices.Add(linePositions.Count - 1)
                    End If
                End If
            Next

            ' The rubber-band segment runs from the last point to the snapped point when a snap is
            ' shown, and to the raw cursor otherwise. It is skipped when the last point is not
            ' finite.
            If showProvisionalSegment AndAlso previewData.Points.Count > 0 Then
                Dim lastStripPoint As Vector3? = lineStrip(lineStrip.Count - 1)
                If lastStripPoint.HasValue Then
                    Dim cursorWorld As Point3D
                    If shouldShowSnap Then
                        cursorWorld = previewData.CurrentSnap.WorldPoint
                    Else
                        cursorWorld = previewData.LastWorld
                    End If

                    Dim cursorPoint As Vector3 = ToVec3(cursorWorld)
                    If IsFiniteVector(cursorPoint) Then
                        linePositions.Add(cursorPoint)
                        lineIndices.Add(linePositions.Count - 2)
                        lineIndices.Add(linePositions.Count - 1)
                    End If
                End If
            End If
        End If

        _previewLine.Geometry = New LineGeometry3D() With {
            .Positions = linePositions,
            .Indices = lineIndices
        }

        ' Visibility depends on the index count, so a single point with no provisional segment
        ' hides the line.
        If lineIndices.Count > 0 Then
            _previewLine.Visibility = Visibility.Visible
        Else
            _previewLine.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Converts absolute world coordinates to single precision with no center offset. Large
    ''' coordinates lose precision in float range.
    ''' </summary>
    Private Function ToVec3World(p As Point3D) As Vector3
        Return New Vector3(CSng(p.X), CSng(p.Y), CSng(p.Z))
    End Function

    ''' <summary>
    ''' May be called from any thread. The refresh runs inline on the UI thread and is otherwise
    ''' queued with BeginInvoke, which is why the disposal check is repeated inside the action.
    ''' </summary>
    Private Sub OnProyectoModificado()
        If _disposed Then
            Return
        End If

        Dim refreshAction As Action = Sub()
                                          If _disposed OrElse _proyecto Is Nothing Then
                                              Return
                                          End If

                                          ' The old center is kept so the camera shift can be
                                          ' computed after the center is updated.
                                          Dim centroAnterior As Vector3 = _center

                                          _proyecto.RecalcularLimites3D()

                                          Dim centroYRadio As (Vector3, Single) = _proyecto.GetCentroYRadio()
                                          Dim centroMundial As Vector3 = centroYRadio.Item1

                                          ' _center is read after ActualizarCentro3D, and the
                                          ' camera moves by old minus new center so the view stays
                                          ' on the same world spot. For example, a center going
                                          ' from (100,0,0) to (110,0,0) gives a delta of
                                          ' (-10,0,0), and a camera at (5,0,20) moves to
                                          ' (-5,0,20).
                                          If ActualizarCentro3D(centroMundial, _proyecto.TieneGeometria3D()) Then
                                              Dim deltaCamara As New System.Windows.Media.Media3D.Vector3D(
                                        CDbl(centroAnterior.X - _center.X),
                                        CDbl(centroAnterior.Y - _center.Y),
                                        CDbl(centroAnterior.Z - _center.Z))

                                              ' Only a ProjectionCamera is shifted; any other
                                              ' camera type is left unchanged.
                                              Dim cam As ProjectionCamera = TryCast(viewport.Camera, ProjectionCamera)
                                              If cam IsNot Nothing Then
                                                  cam.Position = New System.Windows.Media.Media3D.Point3D(
                                            cam.Position.X + deltaCamara.X,
                                            cam.Position.Y + deltaCamara.Y,
                                            cam.Position.Z + deltaCamara.Z)
                                              End If
                                          End If

                                          ' The radius is updated even when the center does not
                                          ' move, and before the rebuild, so code run during the
                                          ' rebuild reads the new value.
                                          _radius = centroYRadio.Item2

                                          ActualizarDesdeProyecto()
                                          RefreshLegendOverlays3D()
                                          UpdateDynamicInformationMarker3D()

                                          ' The preview is redrawn after the rebuild so it stays
                                          ' on top of the fresh scene.
                                          If _polyTool IsNot Nothing Then
                                              UpdatePreview3D()
                                          End If
                                      End Sub

        If Dispatcher.CheckAccess() Then
            refreshAction()
            Return
        End If

        Dispatcher.BeginInvoke(refreshAction)
    End Sub

    ''' <summary>
    ''' Does nothing without a project; otherwise it performs a full scene rebuild.
    ''' </summary>
    Private Sub ActualizarDesdeProyecto()
        If _proyecto Is Nothing Then Return

        ReconstruirEscenaDesdeProyecto()
        Return
    End Sub

    ''' <summary>
    ''' The subtraction is done in double before the cast to Single, which keeps precision for large
    ''' world coordinates.
    ''' </summary>
    Public Function WorldToScreen3D(p As Point3D) As Point
        ' 1) Aplica el mismo “shift” que usaste con _center
        Dim relPoint = New Vector3(
            CSng(p.X - _center.X),
            CSng(p.Y - _center.Y),
            CSng(p.Z - _center.Z)
        )
        ' 2) Proyecta usando la matriz de la cámara
        Dim screen2 = viewport.Project(relPoint) ' Devuelve un System.Numerics.Vector2
        ' 3) Convierte a System.Windows.Point
        Return New Point(screen2.X, screen2.Y)
    End Function

    ''' <summary>
    ''' Every model is cleared and then re-added in the order GetDrawItemsOrdered returns, and that
    ''' order sets the order of viewport.Items.
    ''' </summary>
    Private Sub ReconstruirEscenaDesdeProyecto()
        ClearAllModels()
        If _proyecto IsNot Nothing Then
            ' Renderizar todos los items visibles del proyecto
            For Each drItem In _proyecto.GetDrawItemsOrdered()

                ' Only visible, non-deleted items are drawn. Inactive items are kept only for the
                ' types listed below, so an inactive CAPA or Imagen item is skipped.
                If drItem.Visible AndAlso Not drItem.Deleted Then
                    ' capas no progreso
                    If (Not drItem.Active AndAlso Not (drItem.Key.Tipo = TipoEntidad.LINEA OrElse drItem.Key.Tipo = TipoEntidad.Superficie OrElse drItem.Key.Tipo = TipoEntidad.PUNTO OrElse drItem.Key.Tipo = TipoEntidad.NOTA OrElse drItem.Key.Tipo = TipoEntidad.Triangulo OrElse drItem.Key.Tipo = TipoEntidad.SONDEO OrElse drItem.Key.Tipo = TipoEntidad.BLOQUE)) Then
                        Continue For
                    End If
                    ' Each type is dispatched with its group index, and types not listed produce
                    ' nothing.
                    Select Case drItem.Key.Tipo
                        Case TipoEntidad.CAPA
                            AddCapas3D(drItem.Key.GroupIndex)
                        Case TipoEntidad.NOTA
                            AddNotes3D(drItem.Key.GroupIndex)
                        Case TipoEntidad.Triangulo
                            AñadirTriangulos(drItem.Key.GroupIndex)
                        Case TipoEntidad.LINEA
                            AñadirLineas(drItem.Key.GroupIndex)
                        Case TipoEntidad.PUNTO
                            AñadirPuntos(drItem.Key.GroupIndex)
                        Case TipoEntidad.Superficie
                            AñadirSuperficies(drItem.Key.GroupIndex)
                        Case TipoEntidad.BLOQUE
                            AñadirBloques3D(drItem.Key.GroupIndex)
                        Case TipoEntidad.SONDEO
                            AñadirSondeos3D(drItem.Key.GroupIndex)
                        Case TipoEntidad.Imagen
                            AñadirRasters3D(drItem.Key.GroupIndex)
                        Case Else
                    End Select
                End If
            Next
            ' The raster cache limit is enforced once, after all rasters are added, and lighting
            ' is recomputed once for the whole scene.
            EnforceRasterTextureCacheLimit()
            'Reiluminar
            ActualizarIluminacion()
        End If
    End Sub

    ''' <summary>
    ''' Each cached texture stream is disposed and its reference cleared before the dictionary is
    ''' emptied. The usage counter restarts at zero along with the emptied cache.
    ''' </summary>
    Private Sub ClearRasterTextureCache()
        For Each entry As RasterTextureCacheEntry In _rasterTextureCache.Values
            If entry.TextureStream IsNot Nothing Then
                entry.TextureStream.Dispose()
                entry.TextureStream = Nothing
            End If
        Next

        _rasterTextureCache.Clear()
        _rasterTextureCacheUseCounter = 0
    End Sub

    ''' <summary>
    ''' Builds segments for the group as if it were closed, with a 1e-6 tolerance, and returns an
    ''' empty list on failure. The vertex list is the first start point followed by every end point.
    ''' </summary>
    Private Function GetClosedLineVertices(manager As LineManager, groupIndex As Integer) As List(Of GarmeRen.Point3D)
        Dim vertices As New List(Of GarmeRen.Point3D)()
        Dim segments As List(Of LineSegment) = Nothing
        Dim validationError As LineGeometryValidationError = LineGeometryValidationError.None

        If Not manager.TryBuildSegmentsForClosedState(groupIndex, True, segments, validationError, 0.000001) OrElse segments Is Nothing OrElse segments.Count = 0 Then
            Return vertices
        End If

        vertices.Add(segments(0).StartPoint)
        For Each segment As LineSegment In segments
            vertices.Add(segment.EndPoint)
        Next

        ' A closed triangle A, B, C gives A, B, C, A, and the duplicate closing vertex is removed
        ' to leave A, B, C. Requiring more than three entries keeps at least three vertices.
        If vertices.Count > 3 AndAlso LinePointsEqual(vertices(0), vertices(vertices.Count - 1)) Then
            vertices.RemoveAt(vertices.Count - 1)
        End If

        Return vertices
    End Function

    ''' <summary>
    ''' Each vertex's normal is the sum of the cross products of the triangles that use it, so
    ''' larger triangles weigh more, and the direction follows triangle winding. A trailing
    ''' incomplete triple is ignored.
    ''' </summary>
    Private Shared Function CreatePolygonNormals(positions As Vector3Collection, triangleIndices As IList(Of Integer)) As Vector3Collection
        Dim accumulated(positions.Count - 1) As Vector3

        For i As Integer = 0 To triangleIndices.Count - 3 Step 3
            Dim ia As Integer = triangleIndices(i)
            Dim ib As Integer = triangleIndices(i + 1)
            Dim ic As Integer = triangleIndices(i + 2)
            Dim a As Vector3 = positions(ia)
            Dim b As Vector3 = positions(ib)
            Dim c As Vector3 = positions(ic)
            Dim normal As Vector3 = Vector3.Cross(b - a, c - a)

            ' Degenerate triangles, with a squared cross product of 1e-12 or less, add nothing.
            If normal.LengthSquared() <= 0.000000000001F Then
                Continue For
            End If

            accumulated(ia) += normal
            accumulated(ib) += normal
            accumulated(ic) += normal
        Next

        Dim normals As New Vector3Collection()
        For Each normal As Vector3 In accumulated
            If normal.LengthSquared() > 0.000000000001F Then
                normals.Add(Vector3.Normalize(normal))
            Else
                ' A vertex used by no valid triangle falls back to +Z so every position still gets
                ' a normal.
                normals.Add(Vector3.UnitZ)
            End If
        Next

        Return normals
    End Function

    ''' <summary>
    ''' Equal means a squared distance of at most 1e-12, which is a distance of at most 1e-6, the
    ''' same tolerance used when building the segments.
    ''' </summary>
    Private Shared Function LinePointsEqual(pointA As GarmeRen.Point3D, pointB As GarmeRen.Point3D) As Boolean
        Dim dx As Double = pointA.X - pointB.X
        Dim dy As Double = pointA.Y - pointB.Y
        Dim dz As Double = pointA.Z - pointB.Z

        Return dx * dx + dy * dy + dz * dz <= 0.000000000001R
    End Function

    Private Sub AñadirRellenoLinea3D(manager As LineManager, group As LineGroup, groupIndex As Integer)
        Dim vertices As List(Of GarmeRen.Point3D) = GetClosedLineVertices(manager, groupIndex)
        ' Fewer than three vertices cannot enclose an area, so no fill is created.
        If vertices.Count < 3 Then
            Return
        End If

        Dim triangleIndices As List(Of Integer) = Nothing
        ' The triangulator returns indices into vertices, and positions are built in that same
        ' order, so the indices stay valid.
        If Not MelviLor.ModeloGeometria.PolygonTriangulator3D.TryTriangulate(vertices, triangleIndices) OrElse triangleIndices Is Nothing OrElse triangleIndices.Count < 3 Then
            Return
        End If

        Dim positions As New Vector3Collection()
        For Each vertex As GarmeRen.Point3D In vertices
            positions.Add(ToVec3(vertex))
        Next

        Dim indices As New IntCollection()
        For Each indexValue As Integer In triangleIndices
            indices.Add(indexValue)
        Next
        Dim normals As Vector3Collection = CreatePolygonNormals(positions, triangleIndices)

        Dim meshGeometry As New MeshGeometry3D() With {
            .Positions = positions,
            .Indices = indices,
            .Normals = normals
        }

        ' Opacity is clamped to 1 through 100. For example, a color alpha of 255, 50 percent
        ' opacity and an inactive group give 1 × 0.5 × 0.3 = 0.15.
        Dim fillColor As Color = Color.FromArgb(group.FillColorArgb)
        Dim fillOpacityPercent As Integer = Math.Min(100, Math.Max(1, group.FillOpacityPercent))
        Dim inactiveFactor As Single = If(group.Active, 1.0F, 0.3F)
        Dim alpha As Single = fillColor.A / 255.0F * fillOpacityPercent / 100.0F * inactiveFactor
        Dim fillColor4 As New HelixToolkit.Maths.Color4(fillColor.R / 255.0F, fillColor.G / 255.0F, fillColor.B / 255.0F, alpha)
        Dim fillModel As MeshGeometryModel3D

        ' A solid fill uses an ambient color at 35 percent of the diffuse color and a faint
        ' specular. It is marked transparent only when some factor lowers alpha, and culling is
        ' off so both faces show whatever the winding.
        If group.FillMode = CInt(LineFillStyle.Solid) Then
            Dim fillMaterial As New PhongMaterial() With {
                .DiffuseColor = fillColor4,
                .AmbientColor = New HelixToolkit.Maths.Color4(fillColor4.Red * 0.35F, fillColor4.Green * 0.35F, fillColor4.Blue * 0.35F, alpha),
                .SpecularColor = New HelixToolkit.Maths.Color4(0.05F, 0.05F, 0.05F, alpha),
                .SpecularShininess = 5.0F
            }

            fillModel = New MeshGeometryModel3D With {
                .Geometry = meshGeometry,
                .Material = fillMaterial,
                .CullMode = CullMode.None,
                .IsTransparent = (Not group.Active) OrElse fillOpacityPercent < 100 OrElse fillColor.A < 255
            }
        Else
            ' Hatch fills carry alpha in a white tint over the texture and are always transparent,
            ' because the hatch background is transparent. An unknown fill mode yields no texture
            ' and no model.
            meshGeometry.TextureCoordinates = CreateLineFillTextureCoordinates(vertices)
            Dim fillTexture As TextureModel = CreateLineFillTexture(group.FillMode, fillColor)
            If fillTexture Is Nothing Then
                Return
            End If

            Dim fillMaterial As New DiffuseMaterial() With {
                .DiffuseMap = fillTexture,
                .DiffuseColor = New HelixToolkit.Maths.Color4(1.0F, 1.0F, 1.0F, alpha)
            }

            fillModel = New MeshGeometryModel3D With {
                .Geometry = meshGeometry,
                .Material = fillMaterial,
                .CullMode = CullMode.None,
                .IsTransparent = True
            }
        End If

        ' The fill is registered under its own "fill" key, so it is tracked apart from the group's
        ' line models.
        viewport.Items.Add(fillModel)
        RegisterModel(New EntityKey(TipoEntidad.LINEA, groupIndex, "fill"), fillModel)
    End Sub

    ''' <summary>
    ''' Newell's method: the result is not normalized and its length is twice the polygon area. For
    ''' the square (0,0), (1,0), (1,1), (0,1) at z = 0, only the third edge adds 1 × 2, which gives
    ''' nz = 2.
    ''' </summary>
    Private Shared Function CalculateLinePolygonNormal(vertices As IList(Of GarmeRen.Point3D)) As GarmeRen.Point3D
        Dim nx As Double = 0
        Dim ny As Double = 0
        Dim nz As Double = 0

        For i As Integer = 0 To vertices.Count - 1
            Dim current As GarmeRen.Point3D = vertices(i)
            Dim nextVertex As GarmeRen.Point3D = vertices((i + 1) Mod vertices.Count)
            nx += (current.Y - nextVertex.Y) * (current.Z + nextVertex.Z)
            ny += (current.Z - nextVertex.Z) * (current.X + nextVertex.X)
            nz += (current.X - nextVertex.X) * (current.Y + nextVertex.Y)
        Next

        Return New GarmeRen.Point3D(nx, ny, nz)
    End Function

    ''' <summary>
    ''' Draws on a transparent 32-pixel square with an opaque pen in the fill's RGB; alpha is
    ''' applied later by the material. Returning Nothing for an unknown mode still disposes the
    ''' bitmap and graphics.
    ''' </summary>
    Private Function CreateLineFillTexture(fillMode As Integer, fillColor As Color) As TextureModel
        Dim textureSize As Integer = 32

        Using textureBitmap As New Bitmap(textureSize, textureSize, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Using textureGraphics As Graphics = Graphics.FromImage(textureBitmap)
                textureGraphics.Clear(Color.Transparent)
                textureGraphics.SmoothingMode = Drawing2D.SmoothingMode.None

                Using hatchPen As New Pen(Color.FromArgb(255, fillColor.R, fillColor.G, fillColor.B), 2.0F)
                    Select Case CType(fillMode, LineFillStyle)
                        Case LineFillStyle.Horizontal
                            DrawHorizontalTextureLines(textureGraphics, hatchPen, textureSize)
                        Case LineFillStyle.Vertical
                            DrawVerticalTextureLines(textureGraphics, hatchPen, textureSize)
                        Case LineFillStyle.DiagonalUp
                            DrawUpwardDiagonalTextureLines(textureGraphics, hatchPen, textureSize)
                        Case LineFillStyle.DiagonalDown
                            DrawDownwardDiagonalTextureLines(textureGraphics, hatchPen, textureSize)
                        Case LineFillStyle.Cross
                            DrawHorizontalTextureLines(textureGraphics, hatchPen, textureSize)
                            DrawVerticalTextureLines(textureGraphics, hatchPen, textureSize)
                        Case LineFillStyle.DiagonalCross
                            DrawUpwardDiagonalTextureLines(textureGraphics, hatchPen, textureSize)
                            DrawDownwardDiagonalTextureLines(textureGraphics, hatchPen, textureSize)
                        Case Else
                            Return Nothing
                    End Select
                End Using
            End Using

            ' The PNG stream is rewound so reading starts at its first byte. It is not disposed
            ' here but added to _generatedTextureStreams.
            Dim textureStream As New MemoryStream()
            textureBitmap.Save(textureStream, System.Drawing.Imaging.ImageFormat.Png)
            textureStream.Position = 0
            _generatedTextureStreams.Add(textureStream)
            Return TextureModel.Create(textureStream)
        End Using
    End Function

    ''' <summary>
    ''' The loop includes the size itself, giving lines at 0, 16 and 32. The 16-pixel step divides
    ''' 32 evenly, so spacing stays even across tile borders.
    ''' </summary>
    Private Shared Sub DrawHorizontalTextureLines(target As Graphics, linePen As Pen, size As Integer)
        For y As Integer = 0 To size Step 16
            target.DrawLine(linePen, 0, y, size, y)
        Next
    End Sub

    Private Shared Sub DrawVerticalTextureLines(target As Graphics, linePen As Pen, size As Integer)
        For x As Integer = 0 To size Step 16
            target.DrawLine(linePen, x, 0, x, size)
        Next
    End Sub

    ''' <summary>
    ''' Starting x at -32 gives lines from x = -32, -16, 0, 16 and 32, so the diagonals cover the
    ''' whole square, corners included.
    ''' </summary>
    Private Shared Sub DrawUpwardDiagonalTextureLines(target As Graphics, linePen As Pen, size As Integer)
        For x As Integer = -size To size Step 16
            target.DrawLine(linePen, x, size, x + size, 0)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same offsets as the upward diagonals, mirrored, so the two combine into an even
    ''' diagonal cross.
    ''' </summary>
    Private Shared Sub DrawDownwardDiagonalTextureLines(target As Graphics, linePen As Pen, size As Integer)
        For x As Integer = -size To size Step 16
            target.DrawLine(linePen, x, 0, x + size, size)
        Next
    End Sub

    ''' <summary>
    ''' Planar mapping: the axis with the largest normal component is dropped, and ties favour X,
    ''' then Y. An empty input gives an empty collection.
    ''' </summary>
    Private Function CreateLineFillTextureCoordinates(vertices As IList(Of GarmeRen.Point3D)) As Vector2Collection
        Dim coordinates As New Vector2Collection()
        If vertices Is Nothing OrElse vertices.Count = 0 Then
            Return coordinates
        End If

        Dim normal As GarmeRen.Point3D = CalculateLinePolygonNormal(vertices)
        Dim ax As Double = Math.Abs(normal.X)
        Dim ay As Double = Math.Abs(normal.Y)
        Dim az As Double = Math.Abs(normal.Z)
        ' One texture unit spans 2.5 percent of the radius, with a floor of 1e-4. A radius of 400
        ' gives a scale of 10, so a vertex 25 units from the center maps to 2.5.
        Dim textureScale As Single = Math.Max(0.0001F, _radius * 0.025F)

        For Each vertex As GarmeRen.Point3D In vertices
            Dim u As Double
            Dim v As Double

            If ax >= ay AndAlso ax >= az Then
                u = vertex.Y - _center.Y
                v = vertex.Z - _center.Z
            ElseIf ay >= ax AndAlso ay >= az Then
                u = vertex.X - _center.X
                v = vertex.Z - _center.Z
            Else
                u = vertex.X - _center.X
                v = vertex.Y - _center.Y
            End If

            coordinates.Add(New Vector2(CSng(u / textureScale), CSng(v / textureScale)))
        Next

        Return coordinates
    End Function


End Class
