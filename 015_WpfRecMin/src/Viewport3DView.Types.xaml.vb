' Adds vertex marker drawing, light-change handlers and helper types to the 3D viewport control. A
' vertex marker is projected to screen space and placed on the editing overlay canvas. The
' ambient, diffuse and specular handlers all route to a single lighting refresh.
' RasterTextureService maps a world rectangle onto a raster's pixels, renders that window at a
' size capped by a maximum, and returns the result as a PNG-backed texture with its source window.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class Viewport3DView
    Inherits UserControl

#Region "Overlays"

    ''' <summary>
    ''' Draws nothing when the projection fails. A selected vertex gets an 8-pixel orange dot and
    ''' any other vertex a 5-pixel blue one. Subtracting half the size centres the dot: a selected
    ''' point at (100, 50) gets Left 96 and Top 46.
    ''' </summary>
    Private Sub DrawBenchedVertexMarker(point As GarmeRen.Point3D, selected As Boolean)
        Dim screenPoint As Point
        If ProjectBenched3DVertex(point, screenPoint) Then
            Dim size As Double = If(selected, 8.0, 5.0)
            Dim marker As New Ellipse With {.Width = size, .Height = size, .Fill = If(selected, Brushes.Orange, Brushes.RoyalBlue)}
            Canvas.SetLeft(marker, screenPoint.X - size / 2.0)
            Canvas.SetTop(marker, screenPoint.Y - size / 2.0)
            elementEditingOverlay.Children.Add(marker)
        End If
    End Sub

    ''' <summary>
    ''' Drops any measurement drag in progress by clearing the stored state.
    ''' </summary>
    Private Sub ClearMeasurementDrag()
        _measurementDrag = Nothing
    End Sub

    Private Sub HideLegendOverlays()
        HideAllLegendOverlays3D()
    End Sub

#End Region

#Region "Iluminación"

    ''' <summary>
    ''' The ambient, diffuse and specular handlers all do the same full lighting refresh, so
    ''' changing any one light rebuilds the whole lighting setup.
    ''' </summary>
    Private Sub OnAmbientLightChanged()
        ActualizarIluminacion()
    End Sub

    Private Sub OnDiffuseLightChanged()
        ActualizarIluminacion()
    End Sub

    Private Sub OnSpecularLightChanged()
        ActualizarIluminacion()
    End Sub

#End Region

#Region "Clases auxiliares"

    ''' <summary>
    ''' Holds the panel, icon, label and trail drawn for one machine. The trail is not hit-test
    ''' visible, so clicks on it reach the elements beneath.
    ''' </summary>
    Private NotInheritable Class LiveMachineVisual
        Public Panel As StackPanel
        Public Icon As Image
        Public Label As TextBlock
        Public Trail As New Polyline With {.StrokeThickness = 2.0, .IsHitTestVisible = False}
    End Class

    ''' <summary>
    ''' Point geometry model that carries an active flag, which starts as True.
    ''' </summary>
    Private Class PointActivityModel3D
        Inherits HelixToolkit.Wpf.SharpDX.PointGeometryModel3D

        Public Sub New()
            UnitActive = True
        End Sub

        Public Property UnitActive As Boolean
    End Class

    ''' <summary>
    ''' Instanced mesh model for point spheres. Each one keeps its centres and diameters, and its
    ''' active flag starts as True.
    ''' </summary>
    Private Class PointSphereModel3D
        Inherits HelixToolkit.Wpf.SharpDX.InstancingMeshGeometryModel3D

        Public Sub New()
            UnitActive = True
        End Sub

        Public Property UnitActive As Boolean
        Public Property Centers As List(Of System.Numerics.Vector3)
        Public Property Diameters As List(Of Double)
    End Class

    ''' <summary>
    ''' Cached vertex, angle and extended meshes, each with the alpha, texture flag, colour sources
    ''' and versions it was built with. Alphas and the angle start as NaN, which equals nothing, and
    ''' versions start at -1, so they read as not yet built.
    ''' </summary>
    Private Class TriangleMeshCache
        Public VertexMesh As HelixToolkit.SharpDX.MeshGeometry3D
        Public AngleMesh As HelixToolkit.SharpDX.MeshGeometry3D
        Public ExtendedMesh As HelixToolkit.SharpDX.MeshGeometry3D
        Public ExtendedAlpha As Single = Single.NaN
        Public ExtendedTextured As Boolean
        Public ExtendedColorSources As Integer()
        Public ExtendedColorVersion As Long = -1L
        Public AngleDeg As Double = Double.NaN
        Public VertexAlpha As Single = Single.NaN
        Public AngleAlpha As Single = Single.NaN
        Public VertexTextured As Boolean
        Public AngleTextured As Boolean
        Public MeshVersion As Long = -1L
        Public VertexColorSources As Integer()
        Public AngleColorSources As Integer()
        Public VertexColorVersion As Long = -1L
        Public AngleColorVersion As Long = -1L
    End Class

    ''' <summary>
    ''' Cache record for one raster texture: its key, the source and texture sizes, the estimated
    ''' memory use, a last-use counter and an in-use flag.
    ''' </summary>
    Private Class RasterTextureCacheEntry
        Public Property Key As String
        Public Property Texture As HelixToolkit.SharpDX.TextureModel
        Public Property TextureStream As MemoryStream
        Public Property SourceX As Integer
        Public Property SourceY As Integer
        Public Property SourceWidth As Integer
        Public Property SourceHeight As Integer
        Public Property TextureWidth As Integer
        Public Property TextureHeight As Integer
        Public Property EstimatedBytes As Long
        Public Property LastUse As Long
        Public Property InUse As Boolean
    End Class

    ''' <summary>
    ''' UsesWorldBounds starts as False. CreateTexture never sets it or the World fields, so they
    ''' keep their defaults unless a caller fills them in.
    ''' </summary>
    Public Class RasterTextureResult
        Public Sub New()
            UsesWorldBounds = False
        End Sub

        Public Property Texture As HelixToolkit.SharpDX.TextureModel
        Public Property TextureStream As MemoryStream
        Public Property SourceX As Integer
        Public Property SourceY As Integer
        Public Property SourceWidth As Integer
        Public Property SourceHeight As Integer
        Public Property TextureWidth As Integer
        Public Property TextureHeight As Integer
        Public Property UsesWorldBounds As Boolean
        Public Property WorldMinX As Double
        Public Property WorldMinY As Double
        Public Property WorldMaxX As Double
        Public Property WorldMaxY As Double
    End Class

    ''' <summary>
    ''' The private constructor blocks instances, so the service is used only through its shared
    ''' function.
    ''' </summary>
    Public NotInheritable Class RasterTextureService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing when the raster or file is missing, the size cap is not positive, a
        ''' corner cannot be mapped, the window is empty, or the render fails.
        ''' </summary>
        Public Shared Function CreateTexture(raster As GarmeRen.RasterImageEntity, worldMinX As Double, worldMinY As Double, worldMaxX As Double, worldMaxY As Double, maxTextureSize As Integer) As RasterTextureResult
            If raster Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(raster.FilePath) Then Return Nothing
            If Not File.Exists(raster.FilePath) Then Return Nothing
            If maxTextureSize <= 0 Then Return Nothing

            Dim topLeftX, topLeftY, topRightX, topRightY, bottomRightX, bottomRightY, bottomLeftX, bottomLeftY As Double
            ' All four corners are mapped, not just two. The world-to-pixel transform may rotate
            ' or flip the image, so the pixel bounding box has to come from the extremes of every
            ' corner.
            If Not raster.TryWorldToPixel(worldMinX, worldMaxY, topLeftX, topLeftY) Then Return Nothing
            If Not raster.TryWorldToPixel(worldMaxX, worldMaxY, topRightX, topRightY) Then Return Nothing
            If Not raster.TryWorldToPixel(worldMaxX, worldMinY, bottomRightX, bottomRightY) Then Return Nothing
            If Not raster.TryWorldToPixel(worldMinX, worldMinY, bottomLeftX, bottomLeftY) Then Return Nothing

            Dim minPixelX As Double = Math.Min(Math.Min(topLeftX, topRightX), Math.Min(bottomRightX, bottomLeftX))
            Dim maxPixelX As Double = Math.Max(Math.Max(topLeftX, topRightX), Math.Max(bottomRightX, bottomLeftX))
            Dim minPixelY As Double = Math.Min(Math.Min(topLeftY, topRightY), Math.Min(bottomRightY, bottomLeftY))
            Dim maxPixelY As Double = Math.Max(Math.Max(topLeftY, topRightY), Math.Max(bottomRightY, bottomLeftY))

            ' Floor and ceiling take in pixels that are only partly covered. The clamp keeps the
            ' window inside the raster.
            Dim startX As Integer = Math.Max(0, CInt(Math.Floor(minPixelX)))
            Dim startY As Integer = Math.Max(0, CInt(Math.Floor(minPixelY)))
            Dim endX As Integer = Math.Min(raster.PixelWidth, CInt(Math.Ceiling(maxPixelX)))
            Dim endY As Integer = Math.Min(raster.PixelHeight, CInt(Math.Ceiling(maxPixelY)))
            Dim windowWidth As Integer = endX - startX
            Dim windowHeight As Integer = endY - startY
            ' A world rectangle wholly outside the raster clamps to a zero or negative size.
            If windowWidth <= 0 OrElse windowHeight <= 0 Then Return Nothing

            ' The scale is capped at 1, so the image is never enlarged. A 4000x1000 window with a
            ' cap of 2048 gives a scale of 0.512 and a 2048x512 texture.
            Dim scale As Double = Math.Min(1.0, Math.Min(CDbl(maxTextureSize) / CDbl(windowWidth), CDbl(maxTextureSize) / CDbl(windowHeight)))
            Dim targetWidth As Integer = Math.Max(1, CInt(Math.Ceiling(windowWidth * scale)))
            Dim targetHeight As Integer = Math.Max(1, CInt(Math.Ceiling(windowHeight * scale)))

            ' The render is asked for the target size. The source window it reports back is stored
            ' in the result, not the one computed here.
            Dim rendered As MelviLor.RasterRenderResult = MelviLor.RasterRenderService.ReadWindow(raster, worldMinX, worldMinY, worldMaxX, worldMaxY, targetWidth, targetHeight, Nothing)
            If rendered Is Nothing OrElse rendered.Bitmap Is Nothing Then Return Nothing

            ' Using disposes the bitmap once it is encoded. The memory stream is not disposed here
            ' because it goes into the result with the texture.
            Using bmp As System.Drawing.Bitmap = rendered.Bitmap
                Dim stream As New MemoryStream()
                bmp.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                ' Rewinds the stream after Save so the texture reads the PNG from its first byte.
                stream.Position = 0
                Dim textureModel As HelixToolkit.SharpDX.TextureModel = HelixToolkit.SharpDX.TextureModel.Create(stream)
                Return New RasterTextureResult With {
                    .Texture = textureModel,
                    .TextureStream = stream,
                    .SourceX = rendered.SourceX,
                    .SourceY = rendered.SourceY,
                    .SourceWidth = rendered.SourceWidth,
                    .SourceHeight = rendered.SourceHeight,
                    .TextureWidth = targetWidth,
                    .TextureHeight = targetHeight
                }
            End Using
        End Function
    End Class

#End Region

End Class
