' Turns triangle groups and raster images into HelixToolkit SharpDX meshes and textures, builds a
' small marker image for snap points, and switches the 3D camera between orthographic and
' perspective projection. The mesh builders read vertices from a TriangleManager and shift them by
' _center. They either emit flat per-face vertices or share vertices to get smoothed normals, and
' they ask WorldToUV for texture coordinates. CreateCompositeTriangleTexture returns a
' RasterTextureResult in world-bounds mode, and WorldToUV reads that same result back to map world
' X/Y into the composite image. The camera switches copy the current pose into the new camera and
' then update ViewportState and the head light.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Numerics
Imports MelviLor
Imports GarmeRen
Imports HelixToolkit
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Wpf.SharpDX

Imports Point3D = System.Windows.Media.Media3D.Point3D
Imports Vector3D = System.Windows.Media.Media3D.Vector3D
Imports Color = System.Windows.Media.Color
Imports Color4 = HelixToolkit.Maths.Color4


Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl

#Region "Constantes y variables"

    ''' <summary>
    ''' Builds a vertex-coloured mesh for group gi, with an optional texture. It always passes
    ''' Nothing as the raster to WorldToUV, so texture coordinates are non-zero only when
    ''' textureResult uses world bounds. The smoothingMode and smoothingAngleDeg parameters do not
    ''' affect the result; only suavizar picks the flat or shared-vertex path.
    ''' </summary>
    Private Function CrearMallaDeGrupo_antes(triMgr As TriangleManager, gi As Integer,
                                             suavizar As Boolean,
                                             smoothingMode As TriangleSmoothingMode,
                                             smoothingAngleDeg As Double,
                                             Optional opacityFactor As Single = 1.0F,
                                             Optional textureResult As RasterTextureResult = Nothing) As HelixToolkit.SharpDX.MeshGeometry3D
        Dim mesh As New HelixToolkit.SharpDX.MeshGeometry3D
        Dim positions As New Vector3Collection
        Dim normals As New Vector3Collection
        Dim indices As New IntCollection
        Dim colors As New Color4Collection
        ' Texture coordinates are collected only when a texture is supplied, so untextured meshes
        ' leave TextureCoordinates unset.
        Dim textureCoords As Vector2Collection = Nothing
        If textureResult IsNot Nothing Then
            textureCoords = New Vector2Collection
        End If

        Dim tris = triMgr.GetTrianglesOfGroup(gi)

        ' Flat path: each triangle gets three vertices of its own, so the vertex count is exactly
        ' 3 × triangle count and capacities can be preset. Nothing is shared, which keeps hard
        ' edges between faces.
        If Not suavizar Then
            positions.Capacity = tris.Count() * 3
            normals.Capacity = tris.Count() * 3
            colors.Capacity = tris.Count() * 3
            indices.Capacity = tris.Count() * 3
            If textureCoords IsNot Nothing Then
                textureCoords.Capacity = tris.Count() * 3
            End If
            Dim vertexIndex As Integer = 0
            For Each tri As Triangle In tris
                Dim p0 = triMgr.Vertices(tri.V0).Position
                Dim p1 = triMgr.Vertices(tri.V1).Position
                Dim p2 = triMgr.Vertices(tri.V2).Position

                ' Subtracting _center in Double before narrowing to Single keeps coordinates small
                ' near the origin, so large world coordinates do not lose float precision.
                Dim v0 = New Vector3(CSng(p0.X - _center.X), CSng(p0.Y - _center.Y), CSng(p0.Z - _center.Z))
                Dim v1 = New Vector3(CSng(p1.X - _center.X), CSng(p1.Y - _center.Y), CSng(p1.Z - _center.Z))
                Dim v2 = New Vector3(CSng(p2.X - _center.X), CSng(p2.Y - _center.Y), CSng(p2.Z - _center.Z))

                positions.Add(v0)
                positions.Add(v1)
                positions.Add(v2)
                If textureCoords IsNot Nothing Then
                    textureCoords.Add(WorldToUV(p0, Nothing, textureResult))
                    textureCoords.Add(WorldToUV(p1, Nothing, textureResult))
                    textureCoords.Add(WorldToUV(p2, Nothing, textureResult))
                End If

                ' The face normal follows the V0→V1→V2 winding. A cross product with squared
                ' length at or below 1e-12 marks a degenerate sliver; it gets UnitZ because
                ' Normalize on a near-zero vector would produce NaN.
                Dim n = Vector3.Cross(v1 - v0, v2 - v0)
                If n.LengthSquared > 0.000000000001F Then
                    n = Vector3.Normalize(n)
                Else
                    n = Vector3.UnitZ
                End If
                normals.Add(n) : normals.Add(n) : normals.Add(n)


                ' Colores
                Dim col = ArgbToColor4(tri.ColorArgb)
                ' opacityFactor scales the triangle's own alpha. For example, alpha 255 (1.0) with
                ' factor 0.5 gives 0.5.
                col.Alpha = col.Alpha * opacityFactor
                colors.Add(col)
                colors.Add(col)
                colors.Add(col)

                indices.Add(vertexIndex) : indices.Add(vertexIndex + 1) : indices.Add(vertexIndex + 2)

                vertexIndex += 3
            Next

        Else
            ' Smooth path: the dictionary maps a TriangleManager vertex index to its index in this
            ' mesh, so each source vertex is emitted once and shared by every triangle of the
            ' group that uses it.
            Dim meshVertexIndex As New Dictionary(Of Integer, Integer)(4096)
            Dim normalAcc As New List(Of Vector3)(4096)

            For Each tri As Triangle In tris

                Dim triangleVertexIndices = {tri.V0, tri.V1, tri.V2}
                Dim localIdxs(2) As Integer

                For k As Integer = 0 To 2

                    Dim triangleVertexIndex = triangleVertexIndices(k)

                    ' On a hit, TryGetValue writes the existing mesh index straight into
                    ' localIdxs(k). On a miss, the new index is positions.Count, taken before the
                    ' Add, which keeps positions, normalAcc, colors and textureCoords
                    ' index-aligned.
                    If Not meshVertexIndex.TryGetValue(triangleVertexIndex, localIdxs(k)) Then

                        Dim pPos = triMgr.Vertices(triangleVertexIndex).Position

                        Dim p = New Vector3(CSng(pPos.X - _center.X), CSng(pPos.Y - _center.Y), CSng(pPos.Z - _center.Z))

                        localIdxs(k) = positions.Count
                        meshVertexIndex.Add(triangleVertexIndex, localIdxs(k))

                        positions.Add(p)
                        normalAcc.Add(Vector3.Zero)
                        If textureCoords IsNot Nothing Then
                            textureCoords.Add(WorldToUV(pPos, Nothing, textureResult))
                        End If

                        ' A shared vertex keeps the colour of the first triangle that introduced
                        ' it, so later triangles with other colours do not change it.
                        Dim c = ArgbToColor4(tri.ColorArgb)
                        c.Alpha = c.Alpha * opacityFactor
                        colors.Add(c)

                    End If

                Next

                ' indices caras
                indices.Add(localIdxs(0))
                indices.Add(localIdxs(1))
                indices.Add(localIdxs(2))

                ' normal geométrica unica de la cara
                Dim p0 = positions(localIdxs(0))
                Dim p1 = positions(localIdxs(1))
                Dim p2 = positions(localIdxs(2))

                ' The cross product is left unnormalized, so its length is twice the face area and
                ' bigger faces weigh more in the averaged vertex normal.
                Dim faceN =
    Vector3.Cross(p1 - p0, p2 - p0)

                ' acumular en los 3 vertices
                normalAcc(localIdxs(0)) += faceN
                normalAcc(localIdxs(1)) += faceN
                normalAcc(localIdxs(2)) += faceN

            Next
            ' normalAcc has one entry per emitted vertex, so normalizing it in order yields
            ' normals aligned with positions. A zero sum, for example from opposite faces
            ' cancelling, falls back to UnitZ.
            normals.Capacity = normalAcc.Count
            For i = 0 To normalAcc.Count - 1
                Dim n = normalAcc(i)

                If n.LengthSquared > 0.000000000001F Then
                    normals.Add(Vector3.Normalize(n))
                Else
                    normals.Add(Vector3.UnitZ)
                End If

            Next
        End If

        mesh.Positions = positions
        mesh.Normals = normals
        mesh.Indices = indices
        mesh.Colors = colors
        If textureCoords IsNot Nothing Then
            mesh.TextureCoordinates = textureCoords
        End If
        Return mesh

    End Function

    ''' <summary>
    ''' Maps a world point to texture UV. In world-bounds mode it maps linearly over the result's
    ''' box. Otherwise it goes through the raster's pixel grid and the source window. It returns
    ''' (0,0) whenever the needed data is missing or invalid.
    ''' </summary>
    Private Function WorldToUV(p As GarmeRen.Point3D, raster As RasterImageEntity, textureResult As RasterTextureResult) As Vector2
        If textureResult Is Nothing Then Return Vector2.Zero

        ' V is measured down from WorldMaxY because image rows grow downward while world Y grows
        ' upward. Example: bounds X 0..100 and Y 0..50, point (25, 40) gives u = 0.25 and v =
        ' (50−40)/50 = 0.2. Both are clamped to 0..1.
        If textureResult.UsesWorldBounds Then
            Dim worldWidth = textureResult.WorldMaxX - textureResult.WorldMinX
            Dim worldHeight = textureResult.WorldMaxY - textureResult.WorldMinY
            If worldWidth <= 0 OrElse worldHeight <= 0 Then Return Vector2.Zero

            Dim u = (p.X - textureResult.WorldMinX) / worldWidth
            Dim v = (textureResult.WorldMaxY - p.Y) / worldHeight
            u = Math.Max(0R, Math.Min(1.0R, u))
            v = Math.Max(0R, Math.Min(1.0R, v))
            Return New Vector2(CSng(u), CSng(v))
        End If

        ' Pixel mode needs the raster to convert world to pixel and a positive source window size,
        ' so divisions below never hit zero.
        If raster Is Nothing Then Return Vector2.Zero
        If textureResult.SourceWidth <= 0 OrElse textureResult.SourceHeight <= 0 Then Return Vector2.Zero

        Dim pixelX As Double
        Dim pixelY As Double
        If Not raster.TryWorldToPixel(p.X, p.Y, pixelX, pixelY) Then Return Vector2.Zero

        ' Adding 0.5 moves from the pixel's corner to its centre before normalizing. Example:
        ' pixel 9 in a window starting at 0 with width 20 gives (9.5−0)/20 = 0.475. These values
        ' are not clamped.
        pixelX += 0.5
        pixelY += 0.5

        Dim uEffective = (pixelX - textureResult.SourceX) / textureResult.SourceWidth
        Dim vEffective = (pixelY - textureResult.SourceY) / textureResult.SourceHeight
        Return New Vector2(CSng(uEffective), CSng(vEffective))
    End Function

    ''' <summary>
    ''' Paints every visible raster layer into one bitmap covering the given world box, then wraps
    ''' it as a texture. The returned result is marked UsesWorldBounds so WorldToUV maps vertices
    ''' with the same box. Returns Nothing for no layers or a non-positive box size.
    ''' </summary>
    Private Function CreateCompositeTriangleTexture(textureLayers As List(Of TriangleTextureLayer),
                                                    worldMinX As Double,
                                                    worldMinY As Double,
                                                    worldMaxX As Double,
                                                    worldMaxY As Double,
                                                    maxTextureSize As Integer) As RasterTextureResult
        If textureLayers Is Nothing OrElse textureLayers.Count = 0 Then Return Nothing

        Dim worldWidth = worldMaxX - worldMinX
        Dim worldHeight = worldMaxY - worldMinY
        If worldWidth <= 0 OrElse worldHeight <= 0 Then Return Nothing

        ' Scales so the longer side becomes maxTextureSize pixels and keeps the aspect ratio.
        ' Example: a 200×100 box with max 1024 gives scale 5.12, so the texture is 1024×512.
        ' Max(1, …) guarantees at least one pixel per side.
        Dim scale As Double
        If worldWidth >= worldHeight Then
            scale = maxTextureSize / worldWidth
        Else
            scale = maxTextureSize / worldHeight
        End If

        Dim textureWidth = Math.Max(1, CInt(Math.Ceiling(worldWidth * scale)))
        Dim textureHeight = Math.Max(1, CInt(Math.Ceiling(worldHeight * scale)))

        Dim composite As New System.Drawing.Bitmap(textureWidth, textureHeight, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(composite)
            g.Clear(System.Drawing.Color.Transparent)
            g.CompositingMode = CompositingMode.SourceOver
            g.CompositingQuality = CompositingQuality.HighSpeed
            g.InterpolationMode = InterpolationMode.Bilinear
            g.PixelOffsetMode = PixelOffsetMode.HighSpeed

            ' Layers are drawn in ascending Order with SourceOver, so higher Order values end up
            ' on top. Hidden layers, layers with no path and layers whose path matches no project
            ' raster (compared case-insensitively) are skipped.
            For Each layer In textureLayers.OrderBy(Function(item) item.Order)
                If layer Is Nothing OrElse Not layer.Visible OrElse String.IsNullOrWhiteSpace(layer.RasterPath) Then Continue For

                Dim raster = _proyecto.Rasters.Images.FirstOrDefault(Function(item) String.Equals(item.FilePath, layer.RasterPath, StringComparison.OrdinalIgnoreCase))
                If raster Is Nothing Then Continue For

                ' ReadWindow returns a bitmap plus the world positions of its corners. Only three
                ' corners are needed: DrawImage with a three-point destination maps top-left,
                ' top-right and bottom-left, and the fourth corner follows, so rotated or skewed
                ' rasters land correctly.
                Dim renderResult = RasterRenderService.ReadWindow(raster, worldMinX, worldMinY, worldMaxX, worldMaxY, textureWidth, textureHeight, layer)
                If renderResult Is Nothing OrElse renderResult.Bitmap Is Nothing Then Continue For

                Using bitmap = renderResult.Bitmap
                    Dim topLeft = renderResult.WorldTopLeft
                    Dim topRight = renderResult.WorldTopRight
                    Dim bottomLeft = renderResult.WorldBottomLeft

                    ' Each corner is converted from world units to composite pixels with the same
                    ' Y flip as WorldToUV, so sampling and painting agree.
                    Dim p0 As New PointF(CSng((topLeft.X - worldMinX) / worldWidth * textureWidth), CSng((worldMaxY - topLeft.Y) / worldHeight * textureHeight))
                    Dim p1 As New PointF(CSng((topRight.X - worldMinX) / worldWidth * textureWidth), CSng((worldMaxY - topRight.Y) / worldHeight * textureHeight))
                    Dim p2 As New PointF(CSng((bottomLeft.X - worldMinX) / worldWidth * textureWidth), CSng((worldMaxY - bottomLeft.Y) / worldHeight * textureHeight))

                    Dim destination = {p0, p1, p2}
                    ' Opacity is clamped to 0..1 and placed in Matrix33 of the colour matrix,
                    ' which multiplies each source pixel's alpha by it.
                    Dim alpha = CSng(Math.Max(0R, Math.Min(1.0R, layer.Opacity)))
                    Using attributes As New ImageAttributes()
                        Dim matrix As New ColorMatrix()
                        matrix.Matrix33 = alpha
                        attributes.SetColorMatrix(matrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
                        g.DrawImage(bitmap, destination,
                            New RectangleF(0F, 0F, bitmap.Width, bitmap.Height),
                            GraphicsUnit.Pixel, attributes)
                    End Using
                End Using
            Next
        End Using

        ' The composite is encoded as PNG so transparency survives. The stream is rewound before
        ' TextureModel.Create reads it. It is not disposed here but handed out in TextureStream,
        ' so its lifetime belongs to the result.
        Dim textureStream As New MemoryStream()
        composite.Save(textureStream, ImageFormat.Png)
        composite.Dispose()
        textureStream.Position = 0
        Dim texture = HelixToolkit.SharpDX.TextureModel.Create(textureStream)

        Return New RasterTextureResult With {
            .Texture = texture,
            .TextureStream = textureStream,
            .TextureWidth = textureWidth,
            .TextureHeight = textureHeight,
            .UsesWorldBounds = True,
            .WorldMinX = worldMinX,
            .WorldMinY = worldMinY,
            .WorldMaxX = worldMaxX,
            .WorldMaxY = worldMaxY
        }
    End Function

    ''' <summary>
    ''' Draws the snap marker as an orange ring around a filled dot on a transparent square and
    ''' returns it as a PNG stream at position 0; the caller owns the stream.
    ''' </summary>
    Private Function CrearTexturaSnap3D() As MemoryStream
        Dim size As Integer = Math.Max(8, _snapMarkerSize3D)
        Dim center As Single = CSng((size - 1) / 2.0)
        ' The ring radius stays 1.5 px inside the edge so the 2 px pen is not clipped. Example:
        ' size 16 gives centre 7.5 and radius 6.5. The inner dot radius is at least 1.5 px even if
        ' the configured inner size is tiny.
        Dim radius As Single = (size / 2.0F) - 1.5F
        Dim innerRadius As Single = Math.Max(1.5F, _snapMarkerInnerSize3D / 2.0F)

        Dim bmp As New Bitmap(size, size, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Drawing.Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' Dibujar un punto denso y fácilmente visible en la vista 3D
            Dim snapColor As Drawing.Color = Drawing.Color.FromArgb(255, 255, 140, 0)
            Using pen As New Drawing.Pen(snapColor, 2)
                g.DrawEllipse(pen, center - radius, center - radius, radius * 2.0F, radius * 2.0F)
            End Using
            Using brush As New Drawing.SolidBrush(snapColor)
                g.FillEllipse(brush, center - innerRadius, center - innerRadius, innerRadius * 2.0F, innerRadius * 2.0F)
            End Using

        End Using

        Dim ms As New MemoryStream()
        bmp.Save(ms, Imaging.ImageFormat.Png)
        bmp.Dispose()
        ms.Position = 0

        Return ms
    End Function

    ''' <summary>
    ''' Same geometry as the coloured builder, but it has no vertex colours and always has texture
    ''' coordinates. It passes the raster, so pixel-mode UVs work as well as world-bounds ones.
    ''' </summary>
    Private Function CrearMallaTexturizada(triMgr As TriangleManager, gi As Integer, raster As RasterImageEntity, textureResult As RasterTextureResult, suavizar As Boolean) As HelixToolkit.SharpDX.MeshGeometry3D
        Dim mesh As New HelixToolkit.SharpDX.MeshGeometry3D
        Dim positions As New Vector3Collection
        Dim normals As New Vector3Collection
        Dim indices As New IntCollection
        Dim textureCoords As New Vector2Collection

        ' Flat path: three unshared vertices per triangle, so each face keeps its own normal and
        ' its own UVs.
        If Not suavizar Then
            Dim vertexIndex As Integer = 0
            For Each tri As Triangle In triMgr.GetTrianglesOfGroup(gi)
                Dim p0 = triMgr.Vertices(tri.V0).Position
                Dim p1 = triMgr.Vertices(tri.V1).Position
                Dim p2 = triMgr.Vertices(tri.V2).Position

                Dim v0 = New Vector3(CSng(p0.X - _center.X), CSng(p0.Y - _center.Y), CSng(p0.Z - _center.Z))
                Dim v1 = New Vector3(CSng(p1.X - _center.X), CSng(p1.Y - _center.Y), CSng(p1.Z - _center.Z))
                Dim v2 = New Vector3(CSng(p2.X - _center.X), CSng(p2.Y - _center.Y), CSng(p2.Z - _center.Z))

                positions.Add(v0)
                positions.Add(v1)
                positions.Add(v2)

                textureCoords.Add(WorldToUV(p0, raster, textureResult))
                textureCoords.Add(WorldToUV(p1, raster, textureResult))
                textureCoords.Add(WorldToUV(p2, raster, textureResult))

                Dim n = Vector3.Cross(v1 - v0, v2 - v0)
                If n.LengthSquared > 0.000000000001F Then
                    n = Vector3.Normalize(n)
                Else
                    n = Vector3.UnitZ
                End If
                normals.Add(n)
                normals.Add(n)
                normals.Add(n)

                indices.Add(vertexIndex)
                indices.Add(vertexIndex + 1)
                indices.Add(vertexIndex + 2)
                vertexIndex += 3
            Next
        Else
            ' Shared-vertex path: each source vertex is emitted once with a single UV, and normals
            ' are averaged over adjacent faces, area-weighted by the raw cross products.
            Dim meshVertexIndex As New Dictionary(Of Integer, Integer)()
            Dim normalAcc As New List(Of Vector3)()
            For Each tri As Triangle In triMgr.GetTrianglesOfGroup(gi)
                Dim triangleVertexIndices = {tri.V0, tri.V1, tri.V2}
                Dim localIdxs(2) As Integer

                For k As Integer = 0 To 2
                    Dim triangleVertexIndex = triangleVertexIndices(k)
                    ' The new local index is positions.Count before the Add, which keeps
                    ' positions, textureCoords and normalAcc aligned by index.
                    If Not meshVertexIndex.TryGetValue(triangleVertexIndex, localIdxs(k)) Then
                        Dim pPos = triMgr.Vertices(triangleVertexIndex).Position
                        Dim p = New Vector3(CSng(pPos.X - _center.X), CSng(pPos.Y - _center.Y), CSng(pPos.Z - _center.Z))

                        localIdxs(k) = positions.Count
                        meshVertexIndex.Add(triangleVertexIndex, localIdxs(k))
                        positions.Add(p)
                        textureCoords.Add(WorldToUV(pPos, raster, textureResult))
                        normalAcc.Add(Vector3.Zero)
                    End If
                Next

                indices.Add(localIdxs(0))
                indices.Add(localIdxs(1))
                indices.Add(localIdxs(2))


                Dim p0 = positions(localIdxs(0))
                Dim p1 = positions(localIdxs(1))
                Dim p2 = positions(localIdxs(2))

                ' normal geométrica única de la cara
                Dim faceN = Vector3.Cross(p1 - p0, p2 - p0)

                ' acumulación en vértices compartidos
                normalAcc(localIdxs(0)) += faceN
                normalAcc(localIdxs(1)) += faceN
                normalAcc(localIdxs(2)) += faceN
            Next
            normals.Capacity = normalAcc.Count
            For i = 0 To normalAcc.Count - 1
                Dim n = normalAcc(i)
                If n.LengthSquared > 0.000000000001F Then
                    normals.Add(Vector3.Normalize(n))
                Else
                    normals.Add(Vector3.UnitZ)
                End If
            Next
        End If

        mesh.Positions = positions
        mesh.Normals = normals
        mesh.Indices = indices
        mesh.TextureCoordinates = textureCoords

        Return mesh
    End Function

    ''' <summary>
    ''' Splits a packed ARGB integer into 0..1 float channels. Example: &amp;H80FF0000 gives (1, 0,
    ''' 0, 128/255 ≈ 0.502).
    ''' </summary>
    Private Function ArgbToColor4(argb As Integer) As Color4
        Dim c = System.Drawing.Color.FromArgb(argb)
        Return New Color4(c.R / 255.0F, c.G / 255.0F, c.B / 255.0F, c.A / 255.0F)
    End Function

    ''' <summary>
    ''' Same unpacking as ArgbToColor4, but into a WPF Media colour that keeps 0..255 byte channels.
    ''' </summary>
    Private Function ArgbToMediaColor(argb As Integer) As Color
        Dim c = System.Drawing.Color.FromArgb(argb)
        Return Color.FromArgb(c.A, c.R, c.G, c.B)
    End Function

#End Region

#Region "Métodos públicos"

    ''' <summary>
    ''' Replaces a perspective camera with an orthographic one that keeps the same pose, sized to
    ''' show about the same view. If the camera is already orthographic, only ViewportState is
    ''' updated.
    ''' </summary>
    Public Sub ActivarVista3DOrtogonal()
        If _proyecto Is Nothing Then Return
        Dim currentCamera = TryCast(viewport.Camera, ProjectionCamera)
        If currentCamera Is Nothing Then Return
        If TypeOf currentCamera Is OrthographicCamera Then
            ViewportState.TipoVista = TipoVista.D3
            ViewportState.Lado = LadoVista.Libre
            ViewportState.Proyeccion3D = TipoProyeccion3D.Ortogonal
            Return
        End If

        Dim perspective = TryCast(currentCamera, PerspectiveCamera)
        Dim currentPosition As Point3D = currentCamera.Position
        Dim currentLookDirection As Vector3D = currentCamera.LookDirection
        Dim currentUpDirection As Vector3D = currentCamera.UpDirection
        Dim currentNearPlaneDistance As Double = currentCamera.NearPlaneDistance
        Dim currentFarPlaneDistance As Double = currentCamera.FarPlaneDistance

        ' The length of LookDirection is used as the distance to the viewed point. A near-zero
        ' length falls back to 2.5 × _radius, with 1 as the minimum.
        Dim distance As Double = currentLookDirection.Length
        If distance <= 0.000001 Then distance = Math.Max(_radius * 2.5, 1.0)

        ' SUN_ELEV_DEG is used as the field of view unless the current camera is a
        ' PerspectiveCamera, in which case its own field of view is used.
        Dim fovDeg As Double = SUN_ELEV_DEG
        If perspective IsNot Nothing Then fovDeg = perspective.FieldOfView
        ' Visible height at that distance is 2·d·tan(fov/2); fov·π/360 is half the angle in
        ' radians. Example: d = 10 and fov = 45° give 2·10·tan(22.5°) ≈ 8.28, used as the
        ' orthographic Width.
        Dim frustumHeight As Double = 2.0 * distance * Math.Tan(fovDeg * Math.PI / 360.0)
        If frustumHeight <= 0.000001 Then frustumHeight = Math.Max(_radius * 2.0, 1.0)

        Dim orthographicCamera As New OrthographicCamera With {
            .Position = currentPosition,
            .LookDirection = currentLookDirection,
            .UpDirection = currentUpDirection,
            .Width = frustumHeight,
            .NearPlaneDistance = currentNearPlaneDistance,
            .FarPlaneDistance = currentFarPlaneDistance
        }

        ' Both invalidations are requested so the SharpDX render loop and WPF layout redraw with
        ' the new camera.
        viewport.Camera = orthographicCamera
        viewport.InvalidateRender()
        viewport.InvalidateVisual()

        ViewportState.TipoVista = TipoVista.D3
        ViewportState.Lado = LadoVista.Libre
        ViewportState.Proyeccion3D = TipoProyeccion3D.Ortogonal
        ' Called after the camera swap so the head light is computed from the new camera.
        ActualizarHeadLight()
    End Sub

    ''' <summary>
    ''' Replaces an orthographic camera with a perspective one that has the same position,
    ''' directions and clip planes, and uses SUN_ELEV_DEG as its field of view. If the camera is
    ''' already perspective, only ViewportState is updated.
    ''' </summary>
    Public Sub ActivarVista3DConica()
        If _proyecto Is Nothing Then Return
        Dim currentCamera = TryCast(viewport.Camera, ProjectionCamera)
        If currentCamera Is Nothing Then Return
        If TypeOf currentCamera Is PerspectiveCamera Then
            ViewportState.TipoVista = TipoVista.D3
            ViewportState.Lado = LadoVista.Libre
            ViewportState.Proyeccion3D = TipoProyeccion3D.Conica
            Return
        End If

        Dim currentPosition As Point3D = currentCamera.Position
        Dim currentLookDirection As Vector3D = currentCamera.LookDirection
        Dim currentUpDirection As Vector3D = currentCamera.UpDirection
        Dim currentNearPlaneDistance As Double = currentCamera.NearPlaneDistance
        Dim currentFarPlaneDistance As Double = currentCamera.FarPlaneDistance

        Dim distance As Double = currentLookDirection.Length
        If distance <= 0.000001 Then distance = Math.Max(_radius * 2.5, 1.0)

        ' The orthographic Width is not converted back, so the apparent zoom after switching
        ' depends only on position and field of view.
        Dim perspectiveCamera As New PerspectiveCamera With {
            .Position = currentPosition,
            .LookDirection = currentLookDirection,
            .UpDirection = currentUpDirection,
            .FieldOfView = SUN_ELEV_DEG,
            .NearPlaneDistance = currentNearPlaneDistance,
            .FarPlaneDistance = currentFarPlaneDistance
        }

        viewport.Camera = perspectiveCamera
        viewport.InvalidateRender()
        viewport.InvalidateVisual()

        ViewportState.TipoVista = TipoVista.D3
        ViewportState.Lado = LadoVista.Libre
        ViewportState.Proyeccion3D = TipoProyeccion3D.Conica
        ActualizarHeadLight()
    End Sub

#End Region

End Class
