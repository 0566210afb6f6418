' Builds the HelixToolkit SharpDX scene content for raster images, block groups and triangle
' groups, and frames the camera either on the whole project or on a polyline being drawn. Each
' builder reads one group from _proyecto, subtracts _center from world coordinates so the GPU gets
' small single-precision values, adds the model to viewport.Items and records it with
' RegisterModel under an EntityKey of entity type and group index. The _modelsByKey registry is
' the shared state that the refresh, clear, visibility and color methods walk. A model added
' without registering would be invisible to them. Color and visibility changes edit existing
' models and materials in place instead of rebuilding meshes.
Imports System.Numerics
Imports System.Windows.Controls
Imports System.Windows.Media
Imports HelixToolkit
Imports HelixToolkit.Maths
Imports MelviLor
Imports GarmeRen

Partial Public Class Viewport3DView
    Inherits UserControl
    Implements IDisposable

    ' ─── Estado de geometría ───
    ' Registro de modelos por grupo — [Secr 3D] O(1) lookup, enables targeted cleanup

    ' ─── Estado interactivo de dibujo ───
    Private _lastHoverWorld3D? As Point3D   ' último hover en mundo (para ESC post-click)

    ' ─── Cache de texturas (evita releer desde disco en cada RefrescarRasters) ───
    ''' <summary>
    ''' Limit is 512 MiB, i.e. 536,870,912 bytes, summed over each entry's EstimatedBytes.
    ''' </summary>
    Private Const MaxRasterTextureCacheBytes As Long = 512L * 1024 * 1024

    ' ─── Rasters como MeshGeometryModel3D + DiffuseMap ───

    Private Sub AñadirRasters3D(gi As Integer)
        ' Adds one textured quad for each visible raster of group gi. An out-of-range index, or a
        ' deleted, hidden or empty group, adds nothing.
        Dim manager = _proyecto.Rasters
        If manager Is Nothing OrElse gi < 0 OrElse gi >= manager.Groups.Count Then Exit Sub
        Dim grupo = manager.Groups(gi)
        If grupo Is Nothing OrElse grupo.Deleted OrElse Not grupo.Visible OrElse grupo.Count <= 0 Then Return

        For Each raster In manager.GetRastersOfGroup(gi)
            If raster Is Nothing OrElse Not raster.Visible Then Continue For
            ' Rasters whose file is missing on disk are skipped rather than drawn blank.
            If String.IsNullOrWhiteSpace(raster.FilePath) OrElse Not IO.File.Exists(raster.FilePath) Then Continue For

            Dim corners = raster.GetWorldCorners()
            ' Without exactly four corners the quad cannot be built, so the raster is skipped.
            If corners Is Nothing OrElse corners.Length <> 4 Then Continue For

            ' Los corners devueltos por GetWorldCorners son TL, TR, BR, BL.
            Dim tl = corners(0)
            Dim tr = corners(1)
            Dim br = corners(2)
            Dim bl = corners(3)

            ' Cargar (o reusar) la textura desde cache.

            Dim minX = Math.Min(Math.Min(tl.X, tr.X), Math.Min(br.X, bl.X))
            ' The axis-aligned bounds of the four corners, together with 4096, are passed to the
            ' texture cache. A null result or a null texture skips this raster.
            Dim maxX = Math.Max(Math.Max(tl.X, tr.X), Math.Max(br.X, bl.X))
            Dim minY = Math.Min(Math.Min(tl.Y, tr.Y), Math.Min(br.Y, bl.Y))
            Dim maxY = Math.Max(Math.Max(tl.Y, tr.Y), Math.Max(br.Y, bl.Y))
            Dim textureResult = GetOrCreateRasterTexture(raster, minX, minY, maxX, maxY, 4096)
            If textureResult Is Nothing OrElse textureResult.Texture Is Nothing Then Continue For

            ' Indices 0-1-2 and 0-2-3 split the TL,TR,BR,BL quad along its TL–BR diagonal. UV
            ' (0,0) sits on TL and (1,1) on BR, so the image's top-left pixel lands on the TL
            ' corner. Positions are offset by _center before the conversion to Single.
            Dim mesh As New HelixToolkit.SharpDX.MeshGeometry3D() With {
                .Positions = New Vector3Collection From {
                    New Vector3(CSng(tl.X - _center.X), CSng(tl.Y - _center.Y), CSng(tl.Z - _center.Z)),
                    New Vector3(CSng(tr.X - _center.X), CSng(tr.Y - _center.Y), CSng(tr.Z - _center.Z)),
                    New Vector3(CSng(br.X - _center.X), CSng(br.Y - _center.Y), CSng(br.Z - _center.Z)),
                    New Vector3(CSng(bl.X - _center.X), CSng(bl.Y - _center.Y), CSng(bl.Z - _center.Z))
                },
                .Indices = New IntCollection From {0, 1, 2, 0, 2, 3},
                .TextureCoordinates = New Vector2Collection From {
                    New Vector2(0F, 0F),
                    New Vector2(1F, 0F),
                    New Vector2(1F, 1F),
                    New Vector2(0F, 1F)
                },
                .Normals = New Vector3Collection From {
                    Vector3.UnitZ,
                    Vector3.UnitZ,
                    Vector3.UnitZ,
                    Vector3.UnitZ
                }
            }

            ' Effective opacity is the raster's clamped opacity times the group's clamped opacity,
            ' times 0.3 for an inactive group. For example, 0.8 × 0.5 × 0.3 = 0.12.
            Dim opacidad = CSng(Math.Max(0, Math.Min(1, raster.Opacity)))
            opacidad *= CSng(Math.Max(0, Math.Min(1, grupo.Opacity)))
            If Not grupo.Active Then opacidad *= 0.3F

            Dim material As New HelixToolkit.Wpf.SharpDX.DiffuseMaterial() With {
                .DiffuseMap = textureResult.Texture,
                .DiffuseColor = New Color4(1.0F, 1.0F, 1.0F, opacidad)
            }

            ' CullMode None keeps the quad visible from below. Only partly transparent rasters are
            ' flagged IsTransparent, so opaque ones render in the opaque pass.
            Dim modeloraster As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D With {
                .Geometry = mesh,
                .Material = material,
                .CullMode = SharpDX.Direct3D11.CullMode.None,
                .IsTransparent = opacidad < 1.0F
            }
            viewport.Items.Add(modeloraster)
            ' Every raster of a group is registered under the same key with an empty name, so one
            ' key maps to a list of models.
            RegisterModel(New EntityKey(TipoEntidad.Imagen, gi, ""), modeloraster)
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the total by summing EstimatedBytes on each call. While the total exceeds the
    ''' limit, each pass evicts the entry with the oldest LastUse among those not InUse and disposes
    ''' its TextureStream first. With a 600 MiB total and an oldest idle entry of 100 MiB, one
    ''' eviction brings the total to 500 MiB and the loop ends.
    ''' </summary>
    Private Sub EnforceRasterTextureCacheLimit()
        Dim totalBytes As Long = 0
        For Each entry In _rasterTextureCache.Values
            totalBytes += entry.EstimatedBytes
        Next

        Do While totalBytes > MaxRasterTextureCacheBytes
            Dim keyToRemove As String = Nothing
            Dim entryToRemove As RasterTextureCacheEntry = Nothing
            For Each pair In _rasterTextureCache
                If pair.Value.InUse Then Continue For
                If entryToRemove Is Nothing OrElse pair.Value.LastUse < entryToRemove.LastUse Then
                    keyToRemove = pair.Key
                    entryToRemove = pair.Value
                End If
            Next

            ' If every remaining entry is in use, eviction stops even though the cache is still
            ' over the limit.
            If entryToRemove Is Nothing Then Exit Do

            totalBytes -= entryToRemove.EstimatedBytes
            If entryToRemove.TextureStream IsNot Nothing Then
                entryToRemove.TextureStream.Dispose()
                entryToRemove.TextureStream = Nothing
            End If
            _rasterTextureCache.Remove(keyToRemove)
        Loop
    End Sub

    ''' <summary>
    ''' Maps a pixel column and row to world X/Y through the raster's six affine coefficients, with
    ''' Z always 0. For example, GT0=1000, GT1=2, GT2=0, GT3=5000, GT4=0 and GT5=-2 map col 10, row
    ''' 20 to x=1020, y=4960.
    ''' </summary>
    Private Function PixelToWorld(r As RasterImageEntity,
                                 col As Double, row As Double) As Point3D
        Dim x = r.GT0 + col * r.GT1 + row * r.GT2
        Dim y = r.GT3 + col * r.GT4 + row * r.GT5
        Return New Point3D(x, y, 0)
    End Function

    Private Sub AñadirBloques3D(gi As Integer)
        ' Nothing requests both the active and the inactive block meshes.
        AñadirBloquesEstado3D(gi, Nothing)
    End Sub

    Private Sub AñadirBloquesEstado3D(gi As Integer, unitActive As Boolean?)
        Dim bm = _proyecto.Bloques
        ' Builds the block mesh of group gi for one activity state. Out-of-range indices and
        ' deleted, hidden or empty groups are ignored.
        If bm Is Nothing OrElse gi < 0 OrElse gi >= bm.Groups.Count Then Exit Sub
        Dim grupo = bm.Groups(gi)
        If grupo.Deleted OrElse Not grupo.Visible OrElse grupo.Count = 0 Then Return

        ' The Nothing case builds the active-blocks mesh first, then an inactive-blocks mesh only
        ' if at least one block is inactive. Both register under the same key, so a group can own
        ' two models.
        If unitActive Is Nothing Then
            AñadirBloquesEstado3D(gi, True)
            If bm.GetBlocksOfGroup(gi).Any(Function(b) Not b.Active) Then AñadirBloquesEstado3D(gi, False)
            Return
        End If

        ' DrawSizePercent is clamped to 1–100 and turned into a fraction: 250 gives 1.0, 0 gives
        ' 0.01 and 40 gives 0.4.
        Dim blockScale = CSng(Math.Max(1, Math.Min(100, grupo.DrawSizePercent)) / 100.0)
        Dim op = CSng(Math.Max(0.0, Math.Min(1.0, grupo.Opacity)))
        Dim activeFactor = If(grupo.Active, 1.0F, 0.3F)
        ' An inactive group with opacity 0.6 gives baseAlpha 0.18. The material below uses the
        ' unscaled op.
        Dim baseAlpha = op * activeFactor
        Dim visibilidadBloques = _proyecto.GetBlockRenderVisibility(gi)

        Dim smoothMesh = BlockRenderMesh.Build(bm, gi, _center, blockScale, baseAlpha, visibilidadBloques, unitActive)
        ' An empty mesh adds no model.
        If smoothMesh.Positions.Count = 0 Then Exit Sub

        ' VertexColorBlendingFactor 1.0 lets the mesh's vertex colors drive the surface color,
        ' while the weak specular and zero emissive keep the shading matte.
        Dim smoothMat As New HelixToolkit.Wpf.SharpDX.PhongMaterial() With {
            .DiffuseColor = New Color4(1.0F, 1.0F, 1.0F, op),
            .VertexColorBlendingFactor = 1.0,
            .AmbientColor = New Color4(0.25F, 0.25F, 0.25F, op),
            .SpecularColor = New Color4(0.05F, 0.05F, 0.05F, op),
            .SpecularShininess = 20.0F,
            .EmissiveColor = New Color4(0.0F, 0.0F, 0.0F, op)
        }
        ' Back faces are culled. The inactive-state model is always flagged transparent, and the
        ' active one only when baseAlpha is below 0.999.
        Dim smoothModel As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D() With {
            .Geometry = smoothMesh,
            .Material = smoothMat,
            .CullMode = SharpDX.Direct3D11.CullMode.Back,
            .IsTransparent = If(unitActive.Value, baseAlpha < 0.999F, True)
        }
        viewport.Items.Add(smoothModel)
        RegisterModel(New EntityKey(TipoEntidad.Bloque, gi, ""), smoothModel)
    End Sub

    ' =========================================
    '   REFRESCAR GRUPO TRIANGULOS (3D)
    ' =========================================
    ' Elimina solo los modelos Triangulo de un grupo y los vuelve a crear
    ' usando las coordenadas actualizadas de los vertices.

    ' [Secr 3D] Volcado dirigido de triangulos.
    Public Sub RefrescarGrupoTriangulos3D(groupIndex As Integer)
        ' Without triangle data, or with an out-of-range group index, nothing is removed or
        ' rebuilt.
        If _proyecto Is Nothing OrElse _proyecto.Triangulos Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub

        ' Quita los modelos del grupo de la escena
        Dim keys = _modelsByKey.Keys.Where(Function(key) key.Tipo = TipoEntidad.Triangulo AndAlso key.GroupIndex = groupIndex).ToList()
        ' The keys were copied with ToList above, so removing entries from _modelsByKey inside
        ' this loop does not disturb the enumeration.
        For Each key In keys
            Dim modelos = _modelsByKey(key)
            For Each modelo In modelos
                Dim meshModel = TryCast(modelo, HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D)
                If meshModel IsNot Nothing Then
                    Dim phong = TryCast(meshModel.Material, HelixToolkit.Wpf.SharpDX.PhongMaterial)
                    ' The Phong material is also dropped from _materials, so that collection does
                    ' not keep materials of models leaving the scene.
                    If phong IsNot Nothing Then _materials.Remove(phong)
                End If
                viewport.Items.Remove(modelo)
            Next


            ' The key is removed only after all its models are out of the viewport.
            ' AñadirTriangulos then registers fresh ones.
            _modelsByKey.Remove(key)
        Next

        ' Vuelve a crear los modelos con las coordenadas actualizadas
        AñadirTriangulos(groupIndex)
    End Sub

    ''' <summary>
    ''' Does the same removal as the group refresh, but for every triangle group and with no rebuild
    ''' afterwards.
    ''' </summary>
    Private Sub ClearTriangulos3D()
        Dim keys = _modelsByKey.Keys.Where(Function(key) key.Tipo = TipoEntidad.Triangulo).ToList()
        For Each key In keys
            Dim triModels = _modelsByKey(key)
            For Each modelo In triModels
                Dim meshModel = TryCast(modelo, HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D)
                If meshModel IsNot Nothing Then
                    Dim phong = TryCast(meshModel.Material, HelixToolkit.Wpf.SharpDX.PhongMaterial)
                    If phong IsNot Nothing Then _materials.Remove(phong)
                End If
                viewport.Items.Remove(modelo)
            Next
            _modelsByKey.Remove(key)
        Next
    End Sub

    ' [Secr 3D] Toggle visual de visibilidad de un grupo sin modificar los datos
    ' ni lanzar DocumentoChanged. Actualiza la propiedad Visibility de todos los
    ' Element3D registrados bajo ese EntityKey.
    Public Sub UpdateGroupVisible(key As EntityKey, visible As Boolean)
        ' An unregistered key does nothing. Collapsed hides the models while keeping them in the
        ' scene and in the registry.
        If Not _modelsByKey.ContainsKey(key) Then Exit Sub
        Dim vis = If(visible, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        For Each modelo In _modelsByKey(key)
            modelo.Visibility = vis
        Next
    End Sub

    ' [Secr 3D] Actualiza color sin reconstruir meshes.
    ' Para Geometria (punto) ajusta los colores de PointSphereModel3D o de la PointGeometry3D.
    ' Para Triangulo actualiza PhongMaterial.DiffuseColor (MeshGeometryModel3D).
    ' Para Linea actualiza el color del LineGeometryModel3D.
    Public Sub UpdateGroupColor(key As EntityKey, argb As Integer)
        ' Dispatches on each registered model's type, since one key can hold spheres, meshes,
        ' lines or point clouds.
        If Not _modelsByKey.ContainsKey(key) Then Exit Sub
        For Each elem In _modelsByKey(key)
            If TypeOf elem Is PointSphereModel3D Then
                Dim ms = DirectCast(elem, PointSphereModel3D)
                Dim pg = _proyecto.Puntos.Groups(key.GroupIndex)
                ' Point spheres are recolored only when the group uses its group color. One
                ' instance parameter per center gets the same state-dependent color, and
                ' transparency follows that color's alpha.
                If pg.UseGroupColor Then
                    Dim c4 = PointStateColor3D(argb, ms.UnitActive, pg.Active)
                    ms.InstanceParamArray = Enumerable.Repeat(New HelixToolkit.SharpDX.InstanceParameter With {
                        .DiffuseColor = c4
                    }, ms.Centers.Count).ToList()
                    ms.IsTransparent = c4.Alpha < 0.999F
                End If
            ElseIf TypeOf elem Is HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D Then
                Dim mm = DirectCast(elem, HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D)
                Dim phong = TryCast(mm.Material, HelixToolkit.Wpf.SharpDX.PhongMaterial)
                If phong IsNot Nothing Then
                    ' Mesh models change only the DiffuseColor of a Phong material. Any other
                    ' material is left alone.
                    phong.DiffuseColor = ArgbToColor4(argb)
                End If
            ElseIf TypeOf elem Is HelixToolkit.Wpf.SharpDX.LineGeometryModel3D Then
                Dim lm = DirectCast(elem, HelixToolkit.Wpf.SharpDX.LineGeometryModel3D)
                lm.Color = ArgbToMediaColor(argb)
            ElseIf TypeOf elem Is HelixToolkit.Wpf.SharpDX.PointGeometryModel3D Then
                Dim pm = DirectCast(elem, HelixToolkit.Wpf.SharpDX.PointGeometryModel3D)
                ' For point groups using the group color, every vertex color is replaced. A plain
                ' PointGeometryModel3D that is not an activity model is treated as active.
                If key.Tipo = TipoEntidad.Punto AndAlso _proyecto.Puntos.Groups(key.GroupIndex).UseGroupColor Then
                    Dim geo = TryCast(pm.Geometry, HelixToolkit.SharpDX.PointGeometry3D)
                    If geo IsNot Nothing Then
                        Dim actividadPm = TryCast(pm, PointActivityModel3D)
                        Dim c4 = PointStateColor3D(argb, actividadPm Is Nothing OrElse actividadPm.UnitActive, _proyecto.Puntos.Groups(key.GroupIndex).Active)
                        geo.Colors = New Color4Collection(Enumerable.Repeat(c4, geo.Positions.Count))
                    End If
                ElseIf key.Tipo <> TipoEntidad.Punto Then
                    pm.Color = ArgbToMediaColor(argb)
                End If
            End If
        Next
    End Sub

    ' [Secr 3D] Ajusta el DiffuseColor del material de los triángulos en tiempo real.
    Public Sub UpdateGroupColorTriangulos(key As EntityKey, argb As Integer)
        If Not _modelsByKey.ContainsKey(key) Then Exit Sub

        ' The color is converted once and applied only to Phong-material mesh models under the
        ' key.
        Dim color = ArgbToColor4(argb)
        For Each elem In _modelsByKey(key)
            Dim mm = TryCast(elem, HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D)
            If mm Is Nothing Then Continue For

            Dim phong = TryCast(mm.Material, HelixToolkit.Wpf.SharpDX.PhongMaterial)
            If phong IsNot Nothing Then
                phong.DiffuseColor = color
            End If
        Next
    End Sub

    '
    '.  VER_TODO_3D
    '
    Public Sub VerTodo3D()
        ' The order decides what gets framed. A polyline being drawn wins first. Next, a project
        ' without 3D geometry but with live machines frames those machines. An empty viewport then
        ' does nothing. Otherwise the project bounds are used.
        If viewport Is Nothing OrElse _proyecto Is Nothing Then Exit Sub

        If EnfocarPolilineaEnCurso3D() Then Exit Sub

        If Not _proyecto.TieneGeometria3D() AndAlso _proyecto.LiveMachines.Count > 0 Then
            FocusLiveMachines3D()
            UpdateLiveMachines3D()
            Exit Sub
        End If

        If viewport.Items.Count = 0 Then Exit Sub

        _proyecto.RecalcularLimites3D()
        Dim nuevoCentro As Vector3
        Dim nuevoRadio As Single
        Dim tupla = _proyecto.GetCentroYRadio()
        nuevoCentro = tupla.Item1
        nuevoRadio = tupla.Item2
        Dim centroCambiado = ActualizarCentro3D(nuevoCentro, _proyecto.TieneGeometria3D())
        _radius = nuevoRadio
        ' Scene positions are stored relative to _center, so a moved center requires rebuilding
        ' every model from the project.
        If centroCambiado Then ReconstruirEscenaDesdeProyecto()

        ' Alterna vista (según proyección 3D activa)
        If ViewportState.Proyeccion3D = TipoProyeccion3D.Ortogonal Then
            ActivarVista3DOrtogonal()
        Else
            ActivarVista3DConica()
        End If
        ' Runs after the projection switch, so it fits whichever camera is now active using the
        ' new _radius.
        AjustarCamaraDesdeLimites()

        If viewport.IsLoaded AndAlso viewport.ActualWidth > 0 AndAlso viewport.ActualHeight > 0 Then
            If viewport.RenderHost IsNot Nothing Then
                Dim cam = viewport.Camera
            End If
        End If

    End Sub

    Public Function EnfocarPolilineaEnCurso3D() As Boolean
        ' Returns False when no tool is drawing or it has no vertices, which lets VerTodo3D fall
        ' through to its other cases.
        If _polyTool Is Nothing OrElse Not _polyTool.IsActive OrElse Not _polyTool.HasVertices Then
            Return False
        End If

        Dim vertices = _polyTool.GetPreviewData().Points _
                                .Select(Function(p) ToVec3(p)) _
                                .Where(Function(p) IsFiniteVector(p)) _
                                .ToList()

        ' Non-finite points were dropped above. If none remain, the caller frames the project
        ' instead.
        If vertices.Count = 0 Then Return False

        Dim xMin As Double = vertices.Min(Function(p) p.X)
        Dim xMax As Double = vertices.Max(Function(p) p.X)
        Dim yMin As Double = vertices.Min(Function(p) p.Y)
        Dim yMax As Double = vertices.Max(Function(p) p.Y)
        Dim zMin As Double = vertices.Min(Function(p) p.Z)
        Dim zMax As Double = vertices.Max(Function(p) p.Z)
        Dim center As New Media3D.Point3D((xMin + xMax) / 2, (yMin + yMax) / 2, (zMin + zMax) / 2)
        ' Radius is half the bounding-box diagonal, with a floor of 1. A 30×40×0 box gives a
        ' diagonal of 50 and a radius of 25, and a single point gives 1.
        Dim radius = Math.Max(1.0, Math.Sqrt(Math.Pow(xMax - xMin, 2) + Math.Pow(yMax - yMin, 2) + Math.Pow(zMax - zMin, 2)) / 2)

        Dim camera = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        If camera Is Nothing Then Return False

        Dim lookDirection = camera.LookDirection
        ' A non-finite or near-zero look direction is replaced by (0,1,-1) so normalizing cannot
        ' fail.
        If Not IsFinite(lookDirection.LengthSquared) OrElse lookDirection.LengthSquared <= 0.000000000001 Then
            lookDirection = New Media3D.Vector3D(0, 1, -1)
        End If
        lookDirection.Normalize()

        Dim aspect = If(viewport.ActualWidth > 0 AndAlso viewport.ActualHeight > 0,
                        viewport.ActualWidth / viewport.ActualHeight,
                        1.0)
        Dim distance = radius * 3.0
        Dim perspective = TryCast(camera, HelixToolkit.Wpf.SharpDX.PerspectiveCamera)
        If perspective IsNot Nothing Then
            ' FieldOfView × π/360 is the half angle in radians. Its tangent is divided by an
            ' aspect of at least 1 to get the narrower half angle. With FOV 90 and aspect 2: tan
            ' 45° = 1, halved to 0.5, atan gives 26.57°, and the sine is 0.447. A radius of 25
            ' then gives a distance of about 69.9.
            Dim halfFov = Math.Atan(Math.Tan(perspective.FieldOfView * Math.PI / 360.0) / Math.Max(1.0, aspect))
            distance = radius * 1.25 / Math.Sin(halfFov)
        Else
            Dim orthographic = TryCast(camera, HelixToolkit.Wpf.SharpDX.OrthographicCamera)
            ' Orthographic cameras fit by width instead of distance: 2.5 radii times the aspect,
            ' or 62.5 for radius 25 and aspect 1.
            If orthographic IsNot Nothing Then orthographic.Width = radius * 2.5 * Math.Max(1.0, aspect)
        End If

        camera.LookDirection = lookDirection * distance
        ' LookDirection carries the distance as its length, so subtracting it from the center
        ' places the camera target exactly on the center.
        camera.Position = center - camera.LookDirection

        camera.NearPlaneDistance = Math.Max(0.01, radius * 0.001)
        ' The far plane only ever grows here, so content framed earlier is not clipped.
        camera.FarPlaneDistance = Math.Max(camera.FarPlaneDistance, distance + radius * 10.0)

        ' Clearing the last hover point and the snap before refreshing the preview stops a stale
        ' hover position from being drawn after the view moves.
        _lastHoverWorld3D = Nothing
        _polyTool.confirmar_snap3D(Nothing)
        UpdatePreview3D(False)

        Return True
    End Function

End Class
