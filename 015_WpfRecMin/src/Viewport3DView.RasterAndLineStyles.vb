' Turns the project's triangle groups and line groups into Helix SharpDX models in the viewport,
' builds raster textures for triangle fills, and sets scene lighting from the sliders.
' AñadirEntidadNueva sends each entity type to its builder. Each builder adds models to
' viewport.Items and registers them under an EntityKey, so a repeated request for the same type
' and group is ignored. Triangle fills can take a composited texture whose stream is kept in
' _generatedTextureStreams. Raster textures are reused through a key that includes the pixel
' window and the file's write time. Dashed line outlines carry their pattern phase from one
' segment to the next.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Numerics
Imports System.Windows.Controls
Imports System.Windows.Media
Imports HelixToolkit
Imports HelixToolkit.Maths
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports GalvaRo
Imports GarmeRen

Partial Public Class Viewport3DView
    Inherits UserControl
    Implements IDisposable

    ' --- control de ítems ---


    ' ===== Triangulos =========================================================


    Private Sub AñadirTriangulos(groupIndex As Integer)
        ' Adds nothing when there is no project or triangle manager, when the index is out of
        ' range, or when the group is missing, deleted, hidden or empty.
        Dim tm = _proyecto?.Triangulos
        If tm Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= tm.Groups.Count Then Exit Sub

        Dim tg = tm.Groups(groupIndex)
        If tg Is Nothing OrElse tg.Deleted OrElse Not tg.Visible OrElse tg.Count = 0 Then Exit Sub

        ' Inactive groups are drawn at 30% of their clamped opacity. For example, opacity 0.8 on
        ' an inactive group gives 0.3 × 0.8 = 0.24; an active group keeps 0.8.
        Dim ItemFactor As Single = If(tg.Active, 1.0F, 0.3F)
        Dim OpacityFactor As Single = CSng(Math.Max(0.0, Math.Min(1.0, tg.Opacity)))
        Dim finalOpacity As Single = ItemFactor * OpacityFactor
        ' Back faces are culled unless the group asks to show them.
        Dim cullMode As SharpDX.Direct3D11.CullMode =
            If(tg.ShowBackFaces, SharpDX.Direct3D11.CullMode.None, SharpDX.Direct3D11.CullMode.Back)

        If tg.FillEnabled Then
            Dim textureLayers = GetTriangleTextureLayers(tg)
            Dim rasterResult As RasterTextureResult = Nothing

            ' A composite texture is built only when the group has texture layers and its XY
            ' bounds hold data. The longest side is capped at 4096 pixels.
            If textureLayers.Count > 0 Then
                Dim bounds = GetTriangleGroupBoundsXY(tm, groupIndex)
                If bounds.HasData Then
                    rasterResult = CreateCompositeTriangleTexture(
                        textureLayers,
                        bounds.MinX,
                        bounds.MinY,
                        bounds.MaxX,
                        bounds.MaxY,
                        4096)
                    ' The stream is added to _generatedTextureStreams so it stays available after
                    ' this method returns.
                    If rasterResult IsNot Nothing AndAlso rasterResult.TextureStream IsNot Nothing Then
                        _generatedTextureStreams.Add(rasterResult.TextureStream)
                    End If
                End If
            End If

            ' A single mesh is built here and shared by the colour fill, the natural texture and
            ' the raster overlay. Its per-vertex alpha comes from
            ' NaturalTextureCatalog.BaseOpacity applied to the final opacity.
            Dim mesh = ObtenerMallaTriangulos(tm,
                                              groupIndex,
                                              tg.Suavizado,
                                              tg.SmoothingMode,
                                              tg.SmoothingAngleDeg,
                                              CSng(NaturalTextureCatalog.BaseOpacity(finalOpacity, tg.NaturalTexture)),
                                              rasterResult)

            ' The diffuse colour is white and VertexColorBlendingFactor is 1, so the mesh's vertex
            ' colours set the hue while the material adds only opacity, ambient and a weak
            ' highlight.
            Dim colorMaterial = New PhongMaterial With {
                .DiffuseColor = New Color4(1.0F, 1.0F, 1.0F, finalOpacity),
                .VertexColorBlendingFactor = 1,
                .AmbientColor = New Color4(0.2F, 0.2F, 0.2F, finalOpacity),
                .SpecularColor = New Color4(0.1F, 0.1F, 0.1F, finalOpacity),
                .SpecularShininess = 40
            }

            ' The model is marked transparent only when the base opacity is below 0.999. Fully
            ' opaque fills stay out of the transparent pass.
            Dim ModeloColor = New MeshGeometryModel3D With {
                .Geometry = mesh,
                .Material = colorMaterial,
                .CullMode = cullMode,
                .IsTransparent = NaturalTextureCatalog.BaseOpacity(finalOpacity, tg.NaturalTexture) < 0.999
            }

            viewport.Items.Add(ModeloColor)
            ' The part names "fill" and "texture" keep this group's models apart under the same
            ' type and index.
            RegisterModel(New EntityKey(TipoEntidad.Triangulo, groupIndex, "fill"), ModeloColor)
            AddNaturalTriangleTexture(groupIndex, tg, mesh, finalOpacity, cullMode)

            ' The raster overlay is a second model on the same mesh. DepthBias −2 lets it pass the
            ' depth test over the coplanar colour fill.
            If rasterResult IsNot Nothing AndAlso rasterResult.Texture IsNot Nothing Then
                Dim rasterMaterial = New DiffuseMaterial With {
                    .DiffuseMap = rasterResult.Texture,
                    .DiffuseColor = New Color4(1.0F, 1.0F, 1.0F, finalOpacity)
                }

                Dim modeloRaster = New MeshGeometryModel3D With {
                    .Geometry = mesh,
                    .Material = rasterMaterial,
                    .CullMode = cullMode,
                    .IsTransparent = True,
                    .DepthBias = -2
                }


                viewport.Items.Add(modeloRaster)
                RegisterModel(New EntityKey(TipoEntidad.Triangulo, groupIndex, "texture"), modeloRaster)
            End If

        End If

        ' Edges are skipped when their width is zero or less. They are also skipped when
        ' EdgeSameAsFill is set and the fill is shown; with the fill disabled, edges are drawn
        ' even if EdgeSameAsFill is set.
        If tg.EdgeWidth <= 0 Then Exit Sub
        If tg.EdgeSameAsFill AndAlso tg.FillEnabled Then Exit Sub

        AñadirBordesTriangulos(groupIndex)

    End Sub

    ''' <summary>
    ''' Paints each triangle of the group in its colour onto a bitmap that covers the bounds, draws
    ''' the visible raster layers over it, encodes the result as PNG and wraps it in a TextureModel.
    ''' Returns Nothing when either side of the bounds is zero or negative. The timers only feed the
    ''' debug line.
    ''' </summary>
    Private Function CreateTriangleFinalTexture(
        triangleManager As TriangleManager,
        groupIndex As Integer,
        textureLayers As List(Of TriangleTextureLayer),
        bounds As Bounds2D,
        maxTextureSize As Integer) As RasterTextureResult
        Dim totalTimer = Stopwatch.StartNew()

        Dim worldSizeX As Double = bounds.MaxX - bounds.MinX
        Dim worldSizeY As Double = bounds.MaxY - bounds.MinY
        If worldSizeX <= 0 OrElse worldSizeY <= 0 Then
            Return Nothing
        End If

        ' The longer world side gets maxTextureSize pixels. For example, bounds 200 × 50 with a
        ' maximum of 4096 give a scale of 20.48, a width of 4096 and a height of 1024.
        Dim scale As Double
        If worldSizeX >= worldSizeY Then
            scale = maxTextureSize / worldSizeX
        Else
            scale = maxTextureSize / worldSizeY
        End If

        Dim textureWidth As Integer = Math.Max(1, CInt(Math.Ceiling(worldSizeX * scale)))
        Dim textureHeight As Integer = Math.Max(1, CInt(Math.Ceiling(worldSizeY * scale)))

        Dim finalBitmap As New Bitmap(
        textureWidth,
        textureHeight,
        System.Drawing.Imaging.PixelFormat.Format32bppArgb)

        Dim triangleColorTimer = Stopwatch.StartNew()
        Using graphics = System.Drawing.Graphics.FromImage(finalBitmap)
            graphics.Clear(System.Drawing.Color.Transparent)
            ' SourceCopy writes each triangle's colour, alpha included, directly over the
            ' transparent background without blending. With smoothing off, edges are written as
            ' hard pixels.
            graphics.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            graphics.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
            graphics.SmoothingMode = Drawing2D.SmoothingMode.None
            graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighSpeed

            For Each triangle In triangleManager.GetTrianglesOfGroup(groupIndex)
                Dim p0 = triangleManager.Vertices(triangle.V0).Position
                Dim p1 = triangleManager.Vertices(triangle.V1).Position
                Dim p2 = triangleManager.Vertices(triangle.V2).Position

                ' Converts world coordinates to pixels with Y flipped: a point at MaxY lands on
                ' row 0 and a point at MinY lands on the last row.
                Dim x0 = CSng((p0.X - bounds.MinX) / worldSizeX * textureWidth)
                Dim y0 = CSng((bounds.MaxY - p0.Y) / worldSizeY * textureHeight)

                Dim x1 = CSng((p1.X - bounds.MinX) / worldSizeX * textureWidth)
                Dim y1 = CSng((bounds.MaxY - p1.Y) / worldSizeY * textureHeight)

                Dim x2 = CSng((p2.X - bounds.MinX) / worldSizeX * textureWidth)
                Dim y2 = CSng((bounds.MaxY - p2.Y) / worldSizeY * textureHeight)

                Dim points = New PointF() {
                New PointF(x0, y0),
                New PointF(x1, y1),
                New PointF(x2, y2)
            }

                Dim triangleArgb = triangle.RenderColorArgb
                ' A render colour of 0 falls back to the triangle's own colour.
                If triangleArgb = 0 Then triangleArgb = triangle.ColorArgb

                Using brush As New SolidBrush(System.Drawing.Color.FromArgb(triangleArgb))
                    graphics.FillPolygon(brush, points)
                End Using
            Next
        End Using
        triangleColorTimer.Stop()

        Dim layerTimer = Stopwatch.StartNew()
        Using graphics = System.Drawing.Graphics.FromImage(finalBitmap)
            ' SourceOver blends each layer onto the triangle colours. Layers are drawn in
            ' ascending Order, so a higher Order ends up on top.
            graphics.CompositingMode = Drawing2D.CompositingMode.SourceOver
            graphics.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
            graphics.InterpolationMode = Drawing2D.InterpolationMode.Bilinear
            graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighSpeed

            For Each layer In textureLayers.OrderBy(Function(item As TriangleTextureLayer) item.Order)
                If layer Is Nothing Then Continue For
                If Not layer.Visible Then Continue For
                If String.IsNullOrWhiteSpace(layer.RasterPath) Then Continue For

                ' The raster is matched by exact file path; a layer whose path matches no raster
                ' is skipped.
                Dim raster = _proyecto.Rasters.Images.FirstOrDefault(Function(item As RasterImageEntity) item.FilePath = layer.RasterPath)
                If raster Is Nothing Then Continue For

                ' The returned bitmap reports its own world corners, which may differ from the
                ' bounds. It is therefore placed by those corners instead of being stretched over
                ' the whole texture.
                Dim renderResult = RasterRenderService.ReadWindow(
                raster,
                bounds.MinX,
                bounds.MinY,
                bounds.MaxX,
                bounds.MaxY,
                textureWidth,
                textureHeight,
                layer)

                If renderResult Is Nothing OrElse renderResult.Bitmap Is Nothing Then Continue For

                Using layerBitmap = renderResult.Bitmap
                    Dim p0 = renderResult.WorldTopLeft
                    Dim p1 = renderResult.WorldTopRight
                    Dim p2 = renderResult.WorldBottomLeft

                    Dim x0 = CSng((p0.X - bounds.MinX) / worldSizeX * textureWidth)
                    Dim y0 = CSng((bounds.MaxY - p0.Y) / worldSizeY * textureHeight)

                    Dim x1 = CSng((p1.X - bounds.MinX) / worldSizeX * textureWidth)
                    Dim y1 = CSng((bounds.MaxY - p1.Y) / worldSizeY * textureHeight)

                    Dim x2 = CSng((p2.X - bounds.MinX) / worldSizeX * textureWidth)
                    Dim y2 = CSng((bounds.MaxY - p2.Y) / worldSizeY * textureHeight)

                    ' DrawImage with three points maps the source rectangle onto a parallelogram
                    ' through top-left, top-right and bottom-left. This keeps a rotated or sheared
                    ' raster window correctly placed.
                    Dim dstParallelogram = New PointF() {
                    New PointF(x0, y0),
                    New PointF(x1, y1),
                    New PointF(x2, y2)
                }

                    Dim layerOpacity = CSng(Math.Max(0.0R, Math.Min(1.0R, layer.Opacity)))

                    Using imageAttributes As New ImageAttributes()
                        ' Matrix33 multiplies each pixel's alpha by the layer opacity, clamped to
                        ' the range 0 to 1.
                        Dim colorMatrix As New ColorMatrix()
                        colorMatrix.Matrix33 = layerOpacity
                        imageAttributes.SetColorMatrix(
                        colorMatrix,
                        ColorMatrixFlag.Default,
                        ColorAdjustType.Bitmap)

                        graphics.DrawImage(
                        layerBitmap,
                        dstParallelogram,
                        New RectangleF(0.0F, 0.0F, layerBitmap.Width, layerBitmap.Height),
                        GraphicsUnit.Pixel,
                        imageAttributes)
                    End Using
                End Using
            Next
        End Using
        layerTimer.Stop()

        Dim encodeTimer = Stopwatch.StartNew()
        Dim textureStream As New MemoryStream()
        ' The bitmap is freed once the PNG is encoded. The stream is rewound so
        ' TextureModel.Create reads it from the start.
        finalBitmap.Save(textureStream, ImageFormat.Png)
        finalBitmap.Dispose()
        textureStream.Position = 0

        Dim textureModel = HelixToolkit.SharpDX.TextureModel.Create(textureStream)
        encodeTimer.Stop()
        Debug.WriteLine(
            "CreateTriangleFinalTexture group=" & groupIndex.ToString() &
            " size=" & textureWidth.ToString() & "x" & textureHeight.ToString() &
            " colors=" & triangleColorTimer.Elapsed.TotalMilliseconds.ToString("0.000") &
            " layers=" & layerTimer.Elapsed.TotalMilliseconds.ToString("0.000") &
            " encode=" & encodeTimer.Elapsed.TotalMilliseconds.ToString("0.000") &
            " total=" & totalTimer.Elapsed.TotalMilliseconds.ToString("0.000"))

        ' The result carries world extents and sets UsesWorldBounds, unlike the raster cache
        ' results, which carry a source pixel window instead.
        Return New RasterTextureResult With {
                .Texture = textureModel,
                .TextureStream = textureStream,
                .TextureWidth = textureWidth,
                .TextureHeight = textureHeight,
                .UsesWorldBounds = True,
                .WorldMinX = bounds.MinX,
                .WorldMinY = bounds.MinY,
                .WorldMaxX = bounds.MaxX,
                .WorldMaxY = bounds.MaxY
            }

    End Function

    ''' <summary>
    ''' Returns a texture for the raster window, reusing a cached entry when the key matches. On a
    ''' hit or a new entry, the use counter is incremented and stored in LastUse, and InUse is set.
    ''' EstimatedBytes assumes 4 bytes per pixel, so 2048 × 1024 gives 8,388,608.
    ''' </summary>
    Private Function GetOrCreateRasterTexture(
        raster As RasterImageEntity,
        worldMinX As Double,
        worldMinY As Double,
        worldMaxX As Double,
        worldMaxY As Double,
        maxTextureSize As Integer) As RasterTextureResult
        Dim key As String = BuildRasterTextureCacheKey(
        raster,
        worldMinX,
        worldMinY,
        worldMaxX,
        worldMaxY,
        maxTextureSize)

        ' With no key (no raster, no path, or a window outside the image), Nothing is returned and
        ' the service is never called.
        If String.IsNullOrWhiteSpace(key) Then Return Nothing

        Dim cached As RasterTextureCacheEntry = Nothing
        If _rasterTextureCache.TryGetValue(key, cached) Then
            _rasterTextureCacheUseCounter += 1
            cached.LastUse = _rasterTextureCacheUseCounter
            cached.InUse = True

            ' On a hit, a new result is returned that holds the cached texture and stream objects
            ' themselves.
            Return New RasterTextureResult With {
            .Texture = cached.Texture,
            .TextureStream = cached.TextureStream,
            .SourceX = cached.SourceX,
            .SourceY = cached.SourceY,
            .SourceWidth = cached.SourceWidth,
            .SourceHeight = cached.SourceHeight,
            .TextureWidth = cached.TextureWidth,
            .TextureHeight = cached.TextureHeight
        }
        End If

        Dim result = RasterTextureService.CreateTexture(
        raster,
        worldMinX,
        worldMinY,
        worldMaxX,
        worldMaxY,
        maxTextureSize)

        ' Failed creations are not cached, so the next call tries again.
        If result Is Nothing OrElse result.Texture Is Nothing Then Return Nothing

        _rasterTextureCacheUseCounter += 1
        cached = New RasterTextureCacheEntry With {
        .Key = key,
        .Texture = result.Texture,
        .TextureStream = result.TextureStream,
        .SourceX = result.SourceX,
        .SourceY = result.SourceY,
        .SourceWidth = result.SourceWidth,
        .SourceHeight = result.SourceHeight,
        .TextureWidth = result.TextureWidth,
        .TextureHeight = result.TextureHeight,
        .EstimatedBytes = CLng(result.TextureWidth) * CLng(result.TextureHeight) * 4L,
        .LastUse = _rasterTextureCacheUseCounter,
        .InUse = True
    }

        ' Assigning through the indexer replaces any entry that already has this key.
        _rasterTextureCache(key) = cached
        Return result

    End Function

    ''' <summary>
    ''' Builds the key from the file path, the clipped pixel window, the size cap and the file's
    ''' last write time. A change to any of them, including an edit of the file, produces a
    ''' different key.
    ''' </summary>
    Private Function BuildRasterTextureCacheKey(
        raster As RasterImageEntity,
        worldMinX As Double,
        worldMinY As Double,
        worldMaxX As Double,
        worldMaxY As Double,
        maxTextureSize As Integer) As String
        If raster Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(raster.FilePath) Then Return Nothing

        Dim px0 As Double
        Dim py0 As Double
        Dim px1 As Double
        Dim py1 As Double
        Dim px2 As Double
        Dim py2 As Double
        Dim px3 As Double
        Dim py3 As Double

        ' All four world corners are converted because the raster's mapping may be rotated, and
        ' the window is their pixel bounding box. If any conversion fails, no key is built.
        If Not raster.TryWorldToPixel(worldMinX, worldMaxY, px0, py0) Then Return Nothing
        If Not raster.TryWorldToPixel(worldMaxX, worldMaxY, px1, py1) Then Return Nothing
        If Not raster.TryWorldToPixel(worldMaxX, worldMinY, px2, py2) Then Return Nothing
        If Not raster.TryWorldToPixel(worldMinX, worldMinY, px3, py3) Then Return Nothing

        Dim minPx = Math.Min(Math.Min(px0, px1), Math.Min(px2, px3))
        Dim maxPx = Math.Max(Math.Max(px0, px1), Math.Max(px2, px3))
        Dim minPy = Math.Min(Math.Min(py0, py1), Math.Min(py2, py3))
        Dim maxPy = Math.Max(Math.Max(py0, py1), Math.Max(py2, py3))

        ' The window is widened to whole pixels, then clipped to the image. For example, px 10.3
        ' to 50.7 on a 40-pixel-wide raster gives sourceX 10, right edge min(40, 51) = 40, and a
        ' width of 30.
        Dim sourceX = Math.Max(0, CInt(Math.Floor(minPx)))
        Dim sourceY = Math.Max(0, CInt(Math.Floor(minPy)))
        Dim sourceRight = Math.Min(raster.PixelWidth, CInt(Math.Ceiling(maxPx)))
        Dim sourceBottom = Math.Min(raster.PixelHeight, CInt(Math.Ceiling(maxPy)))
        Dim sourceWidth = sourceRight - sourceX
        Dim sourceHeight = sourceBottom - sourceY

        ' A window that lies wholly outside the image gives no key.
        If sourceWidth <= 0 OrElse sourceHeight <= 0 Then Return Nothing

        Dim lastWriteTicks As Long = 0
        ' If the write time cannot be read, it stays 0 and the key is still built.
        Try
            lastWriteTicks = File.GetLastWriteTimeUtc(raster.FilePath).Ticks
        Catch
        End Try

        Return raster.FilePath &
        "|" & sourceX.ToString() &
        "|" & sourceY.ToString() &
        "|" & sourceWidth.ToString() &
        "|" & sourceHeight.ToString() &
        "|" & maxTextureSize.ToString() &
        "|" & lastWriteTicks.ToString()

    End Function


    ' ===== iluminación ========================================================


    Private Sub ActualizarIluminacion()

        ' Does nothing unless all four lights exist.
        If _ambientLight Is Nothing OrElse
       _sunLight Is Nothing OrElse
       _fillLight Is Nothing OrElse
       _headLight Is Nothing Then
            Exit Sub
        End If

        ' Slider values act as factors on 255, and each channel is capped at 255.
        Dim ambientValue As Single = CSng(sldAmbient.Value)
        Dim diffuseValue As Single = CSng(sldDiffuse.Value)
        Dim specularValue As Single = CSng(sldSpecular.Value)

        Select Case _modoIluminacionActual

            ' In this mode ambient follows its slider. The sun uses the full diffuse value, the
            ' fill light 75% of it and the head light 55%. For example, diffuse 0.8 gives 204, 153
            ' and 112.
            Case ModoIluminacion3D.ColorTecnico

                _ambientLight.Color = System.Windows.Media.Color.FromRgb(
                CByte(Math.Min(255.0F, 255.0F * ambientValue)),
                CByte(Math.Min(255.0F, 255.0F * ambientValue)),
                CByte(Math.Min(255.0F, 255.0F * ambientValue)))

                _sunLight.Color = System.Windows.Media.Color.FromRgb(
                CByte(Math.Min(255.0F, 255.0F * diffuseValue)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue)),
                 CByte(Math.Min(255.0F, 255.0F * diffuseValue)))

                _fillLight.Color = System.Windows.Media.Color.FromRgb(
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.75F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.75F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.75F)))

                _headLight.Color = System.Windows.Media.Color.FromRgb(
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.55F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.55F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.55F)))

                ' Shininess grows with the specular slider as 8 + 20 × s; for example, s = 0.5
                ' gives 18.
                For Each material In _materials
                    material.SpecularColor = New Color4(specularValue, specularValue, specularValue, 1.0F)
                    material.SpecularShininess = 8.0F + (specularValue * 20.0F)
                Next

            Case ModoIluminacion3D.TexturaFoto

                ' In this mode ambient is at least 0.75 (191). The directional lights drop to 35%,
                ' 25% and 18% of diffuse, and specular highlights are removed from every material
                ' in _materials. Other modes leave the lights unchanged.
                _ambientLight.Color = System.Windows.Media.Color.FromRgb(
                CByte(Math.Min(255.0F, 255.0F * Math.Max(ambientValue, 0.75F))),
                CByte(Math.Min(255.0F, 255.0F * Math.Max(ambientValue, 0.75F))),
                CByte(Math.Min(255.0F, 255.0F * Math.Max(ambientValue, 0.75F))))

                _sunLight.Color = System.Windows.Media.Color.FromRgb(
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.35F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.35F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.35F)))

                _fillLight.Color = System.Windows.Media.Color.FromRgb(
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.25F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.25F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.25F)))

                _headLight.Color = System.Windows.Media.Color.FromRgb(
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.18F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.18F)),
                CByte(Math.Min(255.0F, 255.0F * diffuseValue * 0.18F)))

                For Each material In _materials
                    material.SpecularColor = New Color4(0.0F, 0.0F, 0.0F, 1.0F)
                    material.SpecularShininess = 1.0F
                Next

                Exit Select
        End Select

    End Sub


    ''' <summary>
    ''' Any model already registered for this type and group, whatever its part name, blocks the
    ''' call. A group must therefore be removed from _modelsByKey before it can be rebuilt. Types
    ''' not listed here are ignored.
    ''' </summary>
    Public Sub AñadirEntidadNueva(tipo As TipoEntidad, groupIndex As Integer)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 Then Exit Sub

        ' ✅ Evitar duplicados
        If _modelsByKey.Keys.Any(Function(k) k.Tipo = tipo AndAlso k.GroupIndex = groupIndex) Then
            Exit Sub
        End If

        Select Case tipo
            Case TipoEntidad.Linea
                AñadirLineas(groupIndex)

            Case TipoEntidad.Superficie
                AñadirSuperficies(groupIndex)

            Case TipoEntidad.Triangulo
                AñadirTriangulos(groupIndex)

            Case TipoEntidad.Capa
                AddCapas3D(groupIndex)

        End Select
    End Sub


    ''' <summary>
    ''' Adds nothing for a missing, deleted, hidden or empty group.
    ''' </summary>
    Private Sub AñadirLineas(groupIndex As Integer)
        Dim lm = _proyecto?.Lineas
        If lm Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= lm.Groups.Count Then Exit Sub

        Dim lg = lm.Groups(groupIndex)
        If lg Is Nothing OrElse lg.Deleted OrElse Not lg.Visible OrElse lg.Count = 0 Then Exit Sub

        ' A closed line with a fill style gets its fill first. The outline follows unless the
        ' stroke style is None.
        If lg.Closed AndAlso lg.FillMode <> LineFillStyle.None Then
            AñadirRellenoLinea3D(lm, lg, groupIndex)
        End If

        If lg.LineType = LineStrokeStyle.None Then Exit Sub

        Dim outlineGeometry = CreateStyledLineGeometry3D(lm, groupIndex, lg.LineType)
        If outlineGeometry Is Nothing OrElse
           outlineGeometry.Positions Is Nothing OrElse
           outlineGeometry.Positions.Count = 0 Then
            Exit Sub
        End If

        ' A colour of 0 falls back to the manager's default line colour. Inactive lines keep their
        ' RGB but use alpha 75.
        Dim lineColor = ArgbToMediaColor(If(lg.ColorArgb <> 0, lg.ColorArgb, lm.DefaultLineColor))
        If Not lg.Active Then lineColor = System.Windows.Media.Color.FromArgb(75, lineColor.R, lineColor.G, lineColor.B)

        ' Thickness is the line width times LineThickness3DFactor, with a floor of 0.5.
        Dim outlineModel = New LineGeometryModel3D With {
        .Geometry = outlineGeometry,
        .Color = lineColor,
        .Thickness = Math.Max(0.5, lg.LineWidth * LineThickness3DFactor)
    }

        viewport.Items.Add(outlineModel)
        RegisterModel(New EntityKey(TipoEntidad.Linea, groupIndex, "outline"), outlineModel)
    End Sub

    ''' <summary>
    ''' A None stroke gives empty geometry. A style with no pattern copies each segment as it is;
    ''' otherwise segments are cut into dashes.
    ''' </summary>
    Private Function CreateStyledLineGeometry3D(manager As LineManager, groupIndex As Integer, lineType As Integer) As LineGeometry3D
        Dim positions As New Vector3Collection()
        Dim indices As New IntCollection()

        If lineType = LineStrokeStyle.None Then
            Return New LineGeometry3D With {
            .Positions = positions,
            .Indices = indices
        }
        End If

        Dim pattern = GetLinePattern3D(lineType)
        If pattern Is Nothing OrElse pattern.Length = 0 Then
            For Each seg In manager.GetSegmentsOfGroup(groupIndex)
                AddLineGeometrySegment(positions, indices, ToVec3(seg.StartPoint), ToVec3(seg.EndPoint))
            Next

            Return New LineGeometry3D With {
            .Positions = positions,
            .Indices = indices
        }
        End If

        ' One pattern unit is 0.25% of _radius, with a floor of 0.0001. For example, a radius of
        ' 400 gives a unit of 1, so a dash line draws 4 and skips 2.
        Dim patternUnit = Math.Max(0.0001F, _radius * 0.0025F)
        ' The pattern index and the remaining length are passed by reference, so the dash phase
        ' continues across segment joints instead of restarting at each vertex.
        Dim patternIndex = 0
        Dim remainingPatternLength = pattern(0) * patternUnit

        For Each seg In manager.GetSegmentsOfGroup(groupIndex)
            AddPatternedLineSegment(
            positions,
            indices,
            ToVec3(seg.StartPoint),
            ToVec3(seg.EndPoint),
            pattern,
            patternUnit,
            patternIndex,
            remainingPatternLength)
        Next

        Return New LineGeometry3D With {
        .Positions = positions,
        .Indices = indices
    }
    End Function

    ''' <summary>
    ''' Lengths are in pattern units. Even indices are drawn and odd indices are gaps, and the
    ''' pattern repeats from index 0.
    ''' </summary>
    Private Shared Function GetLinePattern3D(lineType As Integer) As Single()
        Select Case CType(lineType, LineStrokeStyle)
            Case LineStrokeStyle.DashLine
                Return {4.0F, 2.0F}
            Case LineStrokeStyle.DotLine
                Return {0.5F, 1.5F}
            Case LineStrokeStyle.DashDotLine
                Return {4.0F, 1.5F, 0.5F, 1.5F}
            Case LineStrokeStyle.DashDotDotLine
                Return {4.0F, 1.25F, 0.5F, 1.25F, 0.5F, 1.25F}
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Walks the segment in pieces, each limited by the remaining length of the current pattern
    ''' step; only even steps emit geometry. For example, with unit 1, {4, 2} and a segment of
    ''' length 5 from step 0: 0 to 4 is drawn, 4 to 5 is gap, and 1 unit of gap carries into the
    ''' next segment.
    ''' </summary>
    Private Shared Sub AddPatternedLineSegment(
    positions As Vector3Collection,
    indices As IntCollection,
    startPoint As Vector3,
    endPoint As Vector3,
    pattern As Single(),
    patternUnit As Single,
    ByRef patternIndex As Integer,
    ByRef remainingPatternLength As Single)
        Dim direction = endPoint - startPoint
        Dim length = direction.Length()
        ' Zero-length segments are skipped without advancing the pattern.
        If length <= 0.0000001F Then Exit Sub

        direction /= length
        Dim consumed As Single = 0.0F

        ' The 1e-7 tolerance keeps float residue from producing vanishing pieces or an extra pass.
        While consumed < length - 0.0000001F
            ' Handles a phase passed in already used up by advancing to the next step before
            ' measuring.
            If remainingPatternLength <= 0.0000001F Then
                patternIndex = (patternIndex + 1) Mod pattern.Length
                remainingPatternLength = pattern(patternIndex) * patternUnit
            End If

            Dim piece = Math.Min(length - consumed, remainingPatternLength)
            If patternIndex Mod 2 = 0 AndAlso piece > 0.0000001F Then
                Dim a = startPoint + (direction * consumed)
                Dim b = startPoint + (direction * (consumed + piece))
                AddLineGeometrySegment(positions, indices, a, b)
            End If

            consumed += piece
            remainingPatternLength -= piece

            If remainingPatternLength <= 0.0000001F Then
                patternIndex = (patternIndex + 1) Mod pattern.Length
                remainingPatternLength = pattern(patternIndex) * patternUnit
            End If
        End While
    End Sub


End Class
