' Draws a project's geometry into a GDI+ Graphics for one 2D orthographic view (XY, XZ or YZ, seen
' from either side). Render is the entry point. It counts the visible entities to choose the
' smoothing level, clears the background, draws the grid, then walks the project's ordered draw
' items and hands each group to the drawer for its entity type. Every drawer projects world points
' through WorldToScreen, which reads the current view from RenderView on each call. Two caches
' persist between frames: natural-texture bitmaps keyed by texture id and alpha, and raster
' windows keyed by file path and evicted least-recently-used once their estimated size passes a
' byte limit. ClearRasterCache releases both caches, and RenderSelection draws dashed selection
' boxes as a separate pass.
Imports System.Globalization
Imports GalvaRo.Capas
Imports RMFreeCore.Common
Imports RMFreeCore.IO.Files
Imports GarmeRen

''' <summary>
''' Holds one project and renders it on request; the caches below make an instance stateful across
''' frames, so one renderer is reused per view rather than rebuilt per paint.
''' </summary>
Public Class Renderer

    ''' <summary>
    ''' Records one raster window read from disk: the padded world extent actually read, the
    ''' resolution actually obtained, its estimated memory cost and a use stamp that drives
    ''' eviction.
    ''' </summary>
    Private Class RasterCacheEntry
        Public Property FilePath As String
        Public Property Result As RasterRenderResult
        ''' <summary>
        ''' Extent of the padded window that was read, not of the view that asked for it;
        ''' GetRasterRenderResult reuses the entry only while the requested view lies fully inside
        ''' these bounds.
        ''' </summary>
        Public Property WorldMinX As Double
        Public Property WorldMinY As Double
        Public Property WorldMaxX As Double
        Public Property WorldMaxY As Double
        ''' <summary>
        ''' Measured from the returned bitmap's size, and compared against the resolution a new
        ''' request needs, with a 1.25 tolerance.
        ''' </summary>
        Public Property WorldUnitsPerPixelX As Double
        Public Property WorldUnitsPerPixelY As Double
        ''' <summary>
        ''' Width times height times 4 bytes, summed over all entries and compared with
        ''' MaxRasterCacheBytes.
        ''' </summary>
        Public Property EstimatedBytes As Long
        ''' <summary>
        ''' Copy of _rasterCacheUseCounter at the last hit or reload; the entry with the smallest
        ''' value is evicted first.
        ''' </summary>
        Public Property LastUse As Long
    End Class

    ''' <summary>
    ''' Pre-faded texture bitmaps keyed "textureId:alpha". Once 16 entries exist the whole cache is
    ''' disposed and emptied. Bitmaps handed out stay owned by this dictionary, so callers must not
    ''' dispose them.
    ''' </summary>
    Private ReadOnly _naturalTextureCache As New Dictionary(Of String, Bitmap)

    ''' <summary>
    ''' Source of every group, view and selection drawn; set once in the constructor.
    ''' </summary>
    Private ReadOnly _proyecto As ProyectoGeom

    ''' <summary>
    ''' Consulted only when ViewProvider is Nothing; when both are Nothing the project's own view is
    ''' used.
    ''' </summary>
    Public Property ViewOverride As ViewState
    ''' <summary>
    ''' When set, it takes priority over ViewOverride and is invoked on every RenderView read, which
    ''' happens many times per frame.
    ''' </summary>
    Public Property ViewProvider As Func(Of ViewState)

    ''' <summary>
    ''' When False, Render draws over whatever the Graphics already holds instead of filling it with
    ''' _backgroundColor first.
    ''' </summary>
    Public Property ClearBackground As Boolean = True

    ''' <summary>
    ''' Forces antialiasing even when the visible entity count reaches the 5,000,000 threshold in
    ''' Render.
    ''' </summary>
    Public Property ForceHighQuality As Boolean

    ''' <summary>
    ''' Paths that differ only in letter case share one entry.
    ''' </summary>
    Private ReadOnly _rasterCache As New Dictionary(Of String, RasterCacheEntry)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Compared with the sum of EstimatedBytes, not with real process memory.
    ''' </summary>
    Private Const MaxRasterCacheBytes As Long = 256L * 1024 * 1024 ' Caché limitada a 256 MB
    ''' <summary>
    ''' Increases by one on every cache hit or reload, giving a recency order; ClearRasterCache
    ''' resets it to 0.
    ''' </summary>
    Private _rasterCacheUseCounter As Long = 0

    ''' <summary>
    ''' The renderer keeps the project reference and reads everything it draws from it at render
    ''' time.
    ''' </summary>
    Public Sub New(proyecto As ProyectoGeom)
        _proyecto = proyecto
    End Sub

    ''' <summary>
    ''' Builds the display triangles of one layer group, sorts them by CapaFaceDepth in ascending
    ''' order so later faces paint over earlier ones, and fills each triangle with its colour faded
    ''' by the group opacity. Each triangle is also outlined unless the group is ExteriorOnly, and
    ''' outlines of inactive units are dotted.
    ''' </summary>
    Private Sub DrawCapaGroup(graphics As Graphics, index As Integer)
        Dim capaGroup = _proyecto.Capas.Groups(index)
        ' ToArray materialises the sorted sequence once before drawing; the depth key reads
        ' RenderView for every face during the sort.
        For Each displayFace In CapaDisplayGeometry.Build(capaGroup).OrderBy(Function(f) CapaFaceDepth(f.Face)).ToArray()
            Dim face = displayFace.Face
            Dim baseColor = Color.FromArgb(CapaDisplayGeometry.ColorArgb(capaGroup, displayFace))
            ' Opacity is clamped to 0..1 and multiplies the base alpha, e.g. alpha 200 with
            ' opacity 0.5 gives 100.
            Dim faceColor = ApplyAlphaFactor(
                baseColor,
                Clamp(capaGroup.Opacity, 0.0, 1.0))
            Dim points = New PointF() {
                WorldToScreen(face.A),
                WorldToScreen(face.B),
                WorldToScreen(face.C)
            }

            Using brush As New SolidBrush(faceColor)
                ' The outline keeps the fill's RGB but its alpha is capped at 180, so an opaque
                ' face (255) gets a 180 edge while a face at 100 keeps 100.
                Using pen As New Pen(Color.FromArgb(Math.Min(180, CInt(faceColor.A)), faceColor), 0.5F)
                    ' Inactive units stay visible but with a dotted outline, distinguishing them
                    ' from active ones without changing the fill.
                    If Not capaGroup.Units(displayFace.UnitIndex).Active Then
                        pen.DashStyle = Drawing2D.DashStyle.Dot
                    End If
                    graphics.FillPolygon(brush, points)
                    ' ExteriorOnly suppresses the per-triangle edges, which would otherwise show
                    ' the internal triangulation.
                    If Not capaGroup.ExteriorOnly Then
                        graphics.DrawPolygon(pen, points)
                    End If
                End Using
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Sort key along the view normal: the sum of the three vertex coordinates on the axis the view
    ''' looks along. The sign flips with the viewing side so the draw order reverses. Example in XY
    ''' from above: faces with Z sums 3 and 9 are drawn 3 then 9; seen from Inferior the keys become
    ''' -3 and -9, so 9 is drawn first. The sum is not divided by 3 because only the ordering
    ''' matters.
    ''' </summary>
    Private Function CapaFaceDepth(face As CapaFace) As Double
        Dim view = RenderView
        Select Case view.TipoVista
            Case TipoVista.XZ
                Return (face.A.Y + face.B.Y + face.C.Y) * If(view.Lado = LadoVista.Norte, 1R, -1R)
            Case TipoVista.YZ
                Return (face.A.X + face.B.X + face.C.X) * If(view.Lado = LadoVista.Oeste, -1R, 1R)
            Case Else
                Return (face.A.Z + face.B.Z + face.C.Z) * If(view.Lado = LadoVista.Inferior, -1R, 1R)
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing when the group's texture is unavailable or fully transparent. Otherwise it
    ''' returns a cached copy of the template image whose alpha channel is scaled by alpha times
    ''' texture opacity, building and caching that copy on a miss.
    ''' </summary>
    Private Function NaturalTextureBitmap(group As TriangleGroup, alpha As Double) As Bitmap
        If Not NaturalTextureCatalog.IsAvailable(group.NaturalTexture) OrElse group.NaturalTexture.Opacity <= 0 Then
            Return Nothing
        End If
        ' "R" with the invariant culture gives a round-trippable text form of the combined alpha,
        ' so the same factor always maps to the same key regardless of locale; alpha 1 and opacity
        ' 0.5 gives a key ending in ":0.5".
        Dim key = group.NaturalTexture.Id & ":" & (alpha * group.NaturalTexture.Opacity).ToString("R", CultureInfo.InvariantCulture)
        Dim cached As Bitmap = Nothing
        If _naturalTextureCache.TryGetValue(key, cached) Then
            Return cached
        End If
        ' Clearing disposes every cached bitmap, so a bitmap obtained earlier from this method is
        ' invalid after a later miss; DrawTriangleGroup fetches its texture once per group, before
        ' drawing.
        If _naturalTextureCache.Count >= 16 Then
            ClearNaturalTextureCache()
        End If
        ' The template is disposed when the Using ends, after its pixels have been drawn into the
        ' new bitmap that is cached and returned.
        Using template = NaturalTextureCatalog.CreateBitmap(group.NaturalTexture.Id)
            ' Premultiplied ARGB is the format GDI+ blends fastest, which matters because the
            ' bitmap is drawn once per triangle.
            Dim result = New Bitmap(template.Width, template.Height, Imaging.PixelFormat.Format32bppPArgb)
            Using textureGraphics = Graphics.FromImage(result)
                Using attributes = New Imaging.ImageAttributes()
                    ' A new ColorMatrix is the identity, so setting only Matrix33 scales the alpha
                    ' channel and leaves the colour channels untouched.
                    Dim matrix = New Imaging.ColorMatrix With {.Matrix33 = CSng(alpha * group.NaturalTexture.Opacity)}
                    attributes.SetColorMatrix(matrix)
                    textureGraphics.DrawImage(
                        template,
                        New Rectangle(0, 0, result.Width, result.Height),
                        0, 0, template.Width, template.Height,
                        GraphicsUnit.Pixel,
                        attributes)
                End Using
            End Using
            _naturalTextureCache.Add(key, result)
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Disposes every cached texture bitmap before emptying the dictionary, so no GDI+ image
    ''' outlives its entry.
    ''' </summary>
    Private Sub ClearNaturalTextureCache()
        For Each bitmap In _naturalTextureCache.Values
            bitmap.Dispose()
        Next
        _naturalTextureCache.Clear()
    End Sub

    ''' <summary>
    ''' Fills one screen triangle with a tiled texture, aligned so that each vertex's texture
    ''' coordinate lands on its screen point. The affine map from texture space to screen space is
    ''' solved from the two triangle edges, and the call returns silently when either space is
    ''' degenerate.
    ''' </summary>
    Private Shared Sub DrawNaturalTexture(
            g As Graphics,
            bitmap As Bitmap,
            definition As NaturalTextureDefinition,
            a As Point3D, b As Point3D, c As Point3D,
            points As PointF())

        ' Three (u, v) pairs, one per vertex. The brush matrix below divides by the bitmap size,
        ' so one texture unit spans one whole bitmap tile.
        Dim textureCoordinates = NaturalTextureCatalog.Coordinates(a, b, c, definition)
        Dim du1 = textureCoordinates(1).Item1 - textureCoordinates(0).Item1
        Dim dv1 = textureCoordinates(1).Item2 - textureCoordinates(0).Item2
        Dim du2 = textureCoordinates(2).Item1 - textureCoordinates(0).Item1
        Dim dv2 = textureCoordinates(2).Item2 - textureCoordinates(0).Item2
        ' Determinant of the two texture-space edge vectors; it is zero when the texture
        ' coordinates are collinear, leaving no unique mapping, so the triangle gets no texture.
        Dim denominator = du1 * dv2 - du2 * dv1
        If Not IsFinite(denominator) OrElse Math.Abs(denominator) < 1.0E-20 Then
            Return
        End If

        Dim x1 = CDbl(points(1).X) - CDbl(points(0).X)
        Dim y1 = CDbl(points(1).Y) - CDbl(points(0).Y)
        Dim x2 = CDbl(points(2).X) - CDbl(points(0).X)
        Dim y2 = CDbl(points(2).Y) - CDbl(points(0).Y)
        ' Cramer's rule gives the screen displacement per unit of u (m11, m12) and per unit of v
        ' (m21, m22). With texture edges (1,0) and (0,1) the denominator is 1 and the result is
        ' simply m11=x1, m12=y1, m21=x2, m22=y2.
        Dim m11 = (x1 * dv2 - x2 * dv1) / denominator
        Dim m12 = (y1 * dv2 - y2 * dv1) / denominator
        Dim m21 = (x2 * du1 - x1 * du2) / denominator
        Dim m22 = (y2 * du1 - y1 * du2) / denominator

        ' A near-zero determinant means the triangle collapses on screen, so the transform could
        ' not be inverted by GDI+; it is skipped.
        If Math.Abs(m11 * m22 - m12 * m21) < 0.000000000001 Then
            Return
        End If

        Using brush = New TextureBrush(bitmap, Drawing2D.WrapMode.Tile)
            ' The first four elements convert bitmap pixels to texture units and then to screen
            ' space. The translation makes the texture point of vertex 0 land exactly on screen
            ' point 0.
            Using matrix = New Drawing2D.Matrix(
                CSng(m11 / bitmap.Width),
                CSng(m12 / bitmap.Width),
                CSng(m21 / bitmap.Height),
                CSng(m22 / bitmap.Height),
                CSng(points(0).X - textureCoordinates(0).Item1 * m11 - textureCoordinates(0).Item2 * m21),
                CSng(points(0).Y - textureCoordinates(0).Item1 * m12 - textureCoordinates(0).Item2 * m22))
                brush.Transform = matrix
                g.FillPolygon(brush, points)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws every note of one group. Text colour comes from the group when UseGroupColor is set,
    ''' otherwise from the note. Near-black text on a dark backdrop is lightened, and inactive
    ''' groups are faded before NoteDrawing places the note.
    ''' </summary>
    Private Sub DrawNoteGroup(graphics As Graphics, groupIndex As Integer)
        Dim group = _proyecto.Notas.Groups(groupIndex)
        For Each note In _proyecto.Notas.GetNotesOfGroup(groupIndex)
            Dim textColor = Color.FromArgb(If(group.UseGroupColor, group.ColorArgb, note.ColorArgb))
            ' The backdrop counts as the note's own background only when the note is outlined and
            ' that background is more than half opaque; otherwise the renderer's background colour
            ' is assumed.
            Dim background = If(note.Outline <> 0 AndAlso Color.FromArgb(note.BackgroundArgb).A > 128, Color.FromArgb(note.BackgroundArgb), _backgroundColor)
            ' Example: text (20,20,20) over a backdrop of brightness 0.2 becomes (235,235,235)
            ' with its original alpha, keeping it readable.
            If textColor.R < 45 AndAlso textColor.G < 45 AndAlso textColor.B < 45 AndAlso background.GetBrightness() < 0.35 Then
                textColor = Color.FromArgb(CInt(textColor.A), 235, 235, 235)
            End If
            If Not group.Active Then
                ' The alpha is replaced by 90, not multiplied, so an already faint colour may
                ' become more opaque.
                textColor = Color.FromArgb(90, CInt(textColor.R), CInt(textColor.G), CInt(textColor.B))
            End If
            NoteDrawing.Draw(graphics, note, WorldToScreen(note.Position), textColor, group.Active)
        Next
    End Sub

    ''' <summary>
    ''' Draws a drill-hole name as a glyph path, first stroked with a contrasting 1.8 px outline and
    ''' then filled, so it stays legible over any geometry. The caller's smoothing mode is restored
    ''' in Finally even if drawing throws.
    ''' </summary>
    Private Sub DrawSondeoName(graphics As Graphics, text As String, font As Font, position As PointF, format As StringFormat, alpha As Integer)
        Dim textColor = SondeoSampleLegendResolver.TextColor(_backgroundColor)
        ' Only the red channel is tested: when the resolver picked a text colour with red 255 the
        ' outline is black, otherwise white.
        Dim outlineColor = If(textColor.R = 255, Color.Black, Color.White)
        Dim previousSmoothing = graphics.SmoothingMode
        Try
            graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using path As New Drawing2D.GraphicsPath()
                Using outlinePen As New Pen(Color.FromArgb(alpha, outlineColor), 1.8F) With {.LineJoin = Drawing2D.LineJoin.Round}
                    Using fillBrush As New SolidBrush(Color.FromArgb(alpha, textColor))
                        ' AddString expects the em size in the Graphics' units rather than points,
                        ' hence points times DpiY over 72; a 10 pt font at 96 dpi becomes about
                        ' 13.3.
                        path.AddString(text, font.FontFamily, CInt(font.Style), font.SizeInPoints * graphics.DpiY / 72.0F, position, format)
                        ' The outline is drawn before the fill so the fill covers its inner half
                        ' and only the outer rim shows.
                        graphics.DrawPath(outlinePen, path)
                        graphics.FillPath(fillBrush, path)
                    End Using
                End Using
            End Using
        Finally
            graphics.SmoothingMode = previousSmoothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds the drill-hole name font from the current settings. An unknown family name
    ''' (FontFamily throws ArgumentException) falls back to Arial, and a style the family lacks
    ''' falls back to Regular. The caller owns the returned Font; every caller in this class
    ''' disposes it.
    ''' </summary>
    Friend Shared Function CreateSondeoNameFont() As Font
        Dim settings = RMFreeCore.Configuration.SondeoNameStyle.Current
        ' Bold and Italic are OR-ed as flags; both False leaves Regular.
        Dim style = If(settings.SondeoNameBold, FontStyle.Bold, FontStyle.Regular) Or If(settings.SondeoNameItalic, FontStyle.Italic, FontStyle.Regular)
        Dim family As FontFamily
        Try
            family = New FontFamily(settings.SondeoNameFontFamily)
        Catch ex As ArgumentException
            family = New FontFamily("Arial")
        End Try
        Using f = family
            If Not f.IsStyleAvailable(style) Then
                style = FontStyle.Regular
            End If
            Return New Font(f, CSng(settings.SondeoNameFontSize), style, GraphicsUnit.Point)
        End Using
    End Function

    ''' <summary>
    ''' Resolves the view for the current draw. A set ViewProvider always wins, even if it returns
    ''' Nothing; otherwise ViewOverride is used, and the project's Vista when that is Nothing too.
    ''' </summary>
    Private ReadOnly Property RenderView As ViewState
        Get
            Dim view As ViewState
            If ViewProvider Is Nothing Then
                view = ViewOverride
                If view Is Nothing Then Return _proyecto.Vista
            Else
                view = ViewProvider.Invoke()
            End If
            Return view
        End Get
    End Property

    ''' <summary>
    ''' Used to clear the canvas and, in notes and drill-hole names, to pick contrasting text
    ''' colours.
    ''' </summary>
    Private _backgroundColor As Color = Color.WhiteSmoke
    ''' <summary>
    ''' Opaque orange used for the dashed selection rectangles.
    ''' </summary>
    Private ReadOnly _selectionBoxColor As Color = Color.FromArgb(255, 140, 0)
    Private Const SelectionBoxWidth As Single = 2.0F
    Private Const SelectionBoxPadding As Single = 2.0F

    ''' <summary>
    ''' Takes a packed ARGB integer, alpha included; the new colour applies from the next Render.
    ''' </summary>
    Public Sub SetBackgroundColor(argb As Integer)
        _backgroundColor = Color.FromArgb(argb)
    End Sub

    ''' <summary>
    ''' Draws dashed boxes around every selected entity with one shared pen. It returns early when
    ''' there is no Graphics, no project or an empty selection.
    ''' </summary>
    Public Sub RenderSelection(g As Graphics, clientRect As Rectangle)
        If g Is Nothing OrElse _proyecto Is Nothing Then Return
        If _proyecto.SelectedEntities Is Nothing OrElse _proyecto.SelectedEntities.Count = 0 Then Return

        Using selectionPen As New Pen(_selectionBoxColor, SelectionBoxWidth)
            selectionPen.DashStyle = Drawing2D.DashStyle.Dash
            For Each selected In _proyecto.SelectedEntities
                DrawSelectionBounds2D(g, selected, selectionPen)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Projects a world point onto the screen. It picks the two world axes that belong to the view
    ''' type, subtracts the view origin, mirrors the horizontal axis when seen from the opposite
    ''' side, then scales by Zoom and adds the pixel offset. Example: XY view, origin (100,200),
    ''' zoom 2, offset (400,300): point (110,190) gives wx=10, wy=-10, screen (420,320). View types
    ''' not listed leave wx and wy at 0, so every point lands on the offset.
    ''' </summary>
    Private Function WorldToScreen(p As Point3D) As PointF
        Dim wx As Double
        Dim wy As Double
        Dim v = RenderView

        Select Case v.TipoVista
            Case TipoVista.XY
                wx = p.X - v.OrigenX
                wy = p.Y - v.OrigenY
                If v.Lado = LadoVista.Inferior Then wx = -wx

            Case TipoVista.XZ
                wx = p.X - v.OrigenX
                wy = p.Z - v.OrigenY
                If v.Lado = LadoVista.Norte Then wx = -wx

            Case TipoVista.YZ
                wx = p.Y - v.OrigenX
                wy = p.Z - v.OrigenY
                If v.Lado = LadoVista.Oeste Then wx = -wx
        End Select

        ' The origin is subtracted in Double before the Single conversion, which keeps precision
        ' for large map coordinates.
        Dim sx = CSng(wx * v.Zoom + v.OffsetX)
        ' Screen Y grows downward, so the world vertical is negated to point up.
        Dim sy = CSng(-wy * v.Zoom + v.OffsetY)

        Return New PointF(sx, sy)
    End Function

    ''' <summary>
    ''' Assumes 4 bytes per pixel whatever the real pixel format; widening to Long first avoids
    ''' Integer overflow, e.g. 30000 x 30000 x 4 = 3.6e9.
    ''' </summary>
    Private Shared Function EstimateBitmapBytes(bitmap As Bitmap) As Long
        If bitmap Is Nothing Then Return 0
        Return CLng(bitmap.Width) * bitmap.Height * 4L
    End Function

    ''' <summary>
    ''' Evicts least-recently-used raster entries until the summed estimate fits under
    ''' MaxRasterCacheBytes. The protected path is never chosen, so an entry just loaded survives
    ''' even if it alone exceeds the limit; the loop stops when only protected entries remain.
    ''' </summary>
    Private Sub EnforceRasterCacheLimit(Optional protectedFilePath As String = Nothing)
        Dim total As Long = 0
        For Each entry In _rasterCache.Values
            total += entry.EstimatedBytes
        Next

        ' Example: entries of 200 MB (LastUse 3) and 100 MB (LastUse 5, protected) total 300 MB,
        ' above 256 MB, so the first is evicted and the total drops to 100 MB.
        While total > MaxRasterCacheBytes
            Dim victimKey As String = Nothing
            Dim victim As RasterCacheEntry = Nothing
            For Each entry In _rasterCache
                If protectedFilePath IsNot Nothing AndAlso String.Equals(entry.Key, protectedFilePath, StringComparison.OrdinalIgnoreCase) Then Continue For
                If victim Is Nothing OrElse entry.Value.LastUse < victim.LastUse Then
                    victimKey = entry.Key
                    victim = entry.Value
                End If
            Next

            ' No eligible victim means everything left is protected; exiting avoids an endless
            ' loop.
            If victim Is Nothing Then Exit While
            total -= victim.EstimatedBytes
            ' The bitmap is disposed and its reference cleared, so anyone still holding the same
            ' result object sees Nothing rather than a disposed image.
            If victim.Result IsNot Nothing AndAlso victim.Result.Bitmap IsNot Nothing Then
                victim.Result.Bitmap.Dispose()
                victim.Result.Bitmap = Nothing
            End If
            _rasterCache.Remove(victimKey)
        End While
    End Sub

    ''' <summary>
    ''' Maps a pixel column and row to world coordinates with a six-term affine geotransform, x =
    ''' GT0 + col*GT1 + row*GT2 and y = GT3 + col*GT4 + row*GT5. Example: GT0=1000, GT1=2, GT2=0,
    ''' GT3=5000, GT4=0, GT5=-2 at col 10, row 5 gives (1020, 4990). Z is 0.
    ''' </summary>
    Private Function PixelToWorld(img As RasterImageEntity,
                                  col As Double,
                                  row As Double) As Point3D
        Dim wx As Double = img.GT0 + col * img.GT1 + row * img.GT2
        Dim wy As Double = img.GT3 + col * img.GT4 + row * img.GT5

        Return New Point3D(wx, wy, 0.0R)
    End Function

    ''' <summary>
    ''' Draws one frame: chooses the smoothing quality, clears, draws the grid, then draws each
    ''' visible, non-deleted item in the project's draw order so that later items cover earlier
    ''' ones.
    ''' </summary>
    Public Sub Render(g As Graphics, clientRect As Rectangle)
        Dim ln = _proyecto.Lineas
        Dim pt = _proyecto.Puntos
        Dim sf = _proyecto.Superficies
        Dim tri = _proyecto.Triangulos
        Dim blkM = _proyecto.Bloques
        Dim Sondeos = _proyecto.Sondeos

        ' Counts are summed as Long over visible, non-deleted groups only; a Nothing manager
        ' contributes 0.
        Dim byLines = If(ln Is Nothing, 0L, ln.Groups.Where(Function(gg) gg.Visible AndAlso Not gg.Deleted).Sum(Function(gg) CLng(gg.Count)))
        Dim byPoints = If(pt Is Nothing, 0L, pt.Groups.Where(Function(gg) gg.Visible AndAlso Not gg.Deleted).Sum(Function(gg) CLng(gg.Count)))
        Dim bySurfaces = If(sf Is Nothing, 0L, sf.Groups.Where(Function(gg) gg.Visible AndAlso Not gg.Deleted).Sum(Function(gg) CLng(gg.Count)))
        Dim byTriangles = If(tri Is Nothing, 0L, tri.Groups.Where(Function(gg) gg.Visible AndAlso Not gg.Deleted).Sum(Function(gg) CLng(gg.Count)))
        Dim byBlocks = If(blkM Is Nothing, 0L, blkM.Groups.Where(Function(gg) gg.Visible AndAlso Not gg.Deleted).Sum(Function(gg) CLng(gg.Count)))
        Dim bySondeos = If(Sondeos Is Nothing, 0L, Sondeos.Groups.Where(Function(gg) gg.Visible AndAlso Not gg.Deleted).Sum(Function(gg) CLng(gg.Count)))
        Dim totalEntities As Long = byLines + byPoints + bySurfaces + byTriangles + byBlocks + bySondeos
        ' Example: 6,000,000 visible entities without ForceHighQuality selects HighSpeed
        ' smoothing, and the same flag also turns off triangle and block antialiasing further
        ' down.
        Dim highQuality = ForceHighQuality OrElse totalEntities < 5000000

        g.SmoothingMode = If(highQuality, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.HighSpeed)
        If ClearBackground Then g.Clear(_backgroundColor)

        ' The grid is drawn after clearing and before any entity, so entities cover it.
        DibujarRejilla(g, clientRect)

        For Each item In _proyecto.GetDrawItemsOrdered()
            If Not item.Visible OrElse item.Deleted Then Continue For

            ' Inactive items continue only for the listed types, whose drawers render them dimmed
            ' or dotted; inactive layers, images and any other type are skipped entirely.
            If Not item.Active Then
                Select Case item.Key.Tipo
                    Case TipoEntidad.Linea, TipoEntidad.Superficie, TipoEntidad.Punto, TipoEntidad.Nota, TipoEntidad.Triangulo, TipoEntidad.Sondeo, TipoEntidad.Bloque
                    Case Else
                        Continue For
                End Select
            End If

            ' Dispatch by entity type; the group index selects the group inside the matching
            ' manager, and unknown types draw nothing.
            Select Case item.Key.Tipo
                Case TipoEntidad.Capa
                    DrawCapaGroup(g, item.Key.GroupIndex)
                Case TipoEntidad.Nota
                    DrawNoteGroup(g, item.Key.GroupIndex)
                Case TipoEntidad.Triangulo
                    DrawTriangleGroup(g, tri, item.Key.GroupIndex, highQuality)
                Case TipoEntidad.Linea
                    DrawLineGroup(g, ln, item.Key.GroupIndex)
                Case TipoEntidad.Punto
                    DrawPointGroup(g, pt, item.Key.GroupIndex)
                Case TipoEntidad.Superficie
                    DrawSurfaceGroup(g, sf, item.Key.GroupIndex)
                Case TipoEntidad.Bloque
                    DrawBlockGroup(g, _proyecto.Bloques, item.Key.GroupIndex, highQuality)
                Case TipoEntidad.Sondeo
                    DrawSondeoGroup(g, _proyecto.Sondeos, item.Key.GroupIndex)
                Case TipoEntidad.Imagen
                    DrawRasterGroup(g, _proyecto.Rasters, item.Key.GroupIndex)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Clamps the factor to 0..1 and multiplies only the alpha. CInt rounds half to even, so alpha
    ''' 255 with factor 0.5 (127.5) becomes 128, while RGB stays unchanged.
    ''' </summary>
    Private Shared Function ApplyAlphaFactor(sourceColor As Color, factor As Double) As Color
        factor = Math.Max(0.0, Math.Min(1.0, factor))
        Return Color.FromArgb(CInt(sourceColor.A * factor), CInt(sourceColor.R), CInt(sourceColor.G), CInt(sourceColor.B))
    End Function

    ''' <summary>
    ''' Returns a bitmap window of a raster covering the requested world rectangle at roughly the
    ''' target resolution. The cached window is reused when it contains the request and is at most
    ''' 25% coarser than needed. Otherwise a window padded by 25% on each side is read, replaces the
    ''' entry (disposing the old bitmap), and the cache limit is enforced while protecting this
    ''' file. Invalid input returns Nothing without touching the cache.
    ''' </summary>
    Private Function GetRasterRenderResult(
        raster As RasterImageEntity,
        worldMinX As Double,
        worldMinY As Double,
        worldMaxX As Double,
        worldMaxY As Double,
        targetWidth As Integer,
        targetHeight As Integer) As RasterRenderResult

        If raster Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(raster.FilePath) Then Return Nothing

        Dim worldWidth = worldMaxX - worldMinX
        Dim worldHeight = worldMaxY - worldMinY

        If worldWidth <= 0.0R OrElse worldHeight <= 0.0R Then Return Nothing
        If targetWidth <= 0 OrElse targetHeight <= 0 Then Return Nothing

        ' World units covered by one output pixel; 1000 world units across 500 px gives 2.
        Dim neededWorldUnitsPerPixelX = worldWidth / targetWidth
        Dim neededWorldUnitsPerPixelY = worldHeight / targetHeight

        Dim cacheEntry As RasterCacheEntry = Nothing
        If _rasterCache.TryGetValue(raster.FilePath, cacheEntry) Then
            Dim cachedContainsView =
                worldMinX >= cacheEntry.WorldMinX AndAlso
                worldMaxX <= cacheEntry.WorldMaxX AndAlso
                worldMinY >= cacheEntry.WorldMinY AndAlso
                worldMaxY <= cacheEntry.WorldMaxY

            ' Example: needed 2 units/px accepts a cached 2.5 (2 x 1.25). Zooming in to a needed
            ' 1.5 lowers the bound to 1.875 and forces a reload. A finer cached bitmap is always
            ' accepted, so zooming out keeps reusing it while the extent still fits.
            Dim cachedLooksAdequate =
                cacheEntry.WorldUnitsPerPixelX <= neededWorldUnitsPerPixelX * 1.25 AndAlso
                cacheEntry.WorldUnitsPerPixelY <= neededWorldUnitsPerPixelY * 1.25

            ' A hit moves the entry to most-recently-used.
            If cachedContainsView AndAlso cachedLooksAdequate AndAlso cacheEntry.Result IsNot Nothing AndAlso cacheEntry.Result.Bitmap IsNot Nothing Then
                _rasterCacheUseCounter += 1
                cacheEntry.LastUse = _rasterCacheUseCounter
                Return cacheEntry.Result
            End If
        End If

        ' A 25% margin per side makes the read 1.5 times the view in each direction, so small pans
        ' stay inside the cached window. Example: a 1000 x 600 view at 2 units/px reads 1500 x 900
        ' world units into a 750 x 450 bitmap.
        Dim marginX = worldWidth * 0.25
        Dim marginY = worldHeight * 0.25

        Dim readerWorldMinX = worldMinX - marginX
        Dim readerWorldMinY = worldMinY - marginY
        Dim readerWorldMaxX = worldMaxX + marginX
        Dim readerWorldMaxY = worldMaxY + marginY

        Dim readerWorldWidth = readerWorldMaxX - readerWorldMinX
        Dim readerWorldHeight = readerWorldMaxY - readerWorldMinY

        ' Ceiling keeps the whole padded extent covered, and the minimum of 1 keeps the request
        ' valid for tiny windows.
        Dim readerWidth = Math.Max(1, CInt(Math.Ceiling(readerWorldWidth / neededWorldUnitsPerPixelX)))
        Dim readerHeight = Math.Max(1, CInt(Math.Ceiling(readerWorldHeight / neededWorldUnitsPerPixelY)))

        Dim result = RasterRenderService.ReadWindow(
            raster,
            readerWorldMinX,
            readerWorldMinY,
            readerWorldMaxX,
            readerWorldMaxY,
            readerWidth,
            readerHeight,
            Nothing)

        If result Is Nothing OrElse result.Bitmap Is Nothing Then
            Return Nothing
        End If

        ' Resolution is recomputed from the bitmap actually returned, since it may differ from the
        ' requested size; Max(1, ...) guards against a zero dimension.
        Dim actualWorldUnitsPerPixelX = readerWorldWidth / Math.Max(1, result.Bitmap.Width)
        Dim actualWorldUnitsPerPixelY = readerWorldHeight / Math.Max(1, result.Bitmap.Height)

        ' A new entry is inserted before the limit check so its bytes are counted; a reused
        ' entry's old bitmap is disposed before being replaced.
        If cacheEntry Is Nothing Then
            cacheEntry = New RasterCacheEntry With {.FilePath = raster.FilePath}
            _rasterCache(raster.FilePath) = cacheEntry
        ElseIf cacheEntry.Result IsNot Nothing AndAlso cacheEntry.Result.Bitmap IsNot Nothing Then
            cacheEntry.Result.Bitmap.Dispose()
        End If

        cacheEntry.Result = result
        cacheEntry.WorldMinX = readerWorldMinX
        cacheEntry.WorldMinY = readerWorldMinY
        cacheEntry.WorldMaxX = readerWorldMaxX
        cacheEntry.WorldMaxY = readerWorldMaxY
        cacheEntry.WorldUnitsPerPixelX = actualWorldUnitsPerPixelX
        cacheEntry.WorldUnitsPerPixelY = actualWorldUnitsPerPixelY
        cacheEntry.EstimatedBytes = EstimateBitmapBytes(result.Bitmap)
        _rasterCacheUseCounter += 1
        cacheEntry.LastUse = _rasterCacheUseCounter
        ' The file just loaded is protected so eviction cannot discard the bitmap about to be
        ' returned.
        EnforceRasterCacheLimit(raster.FilePath)

        Return result
    End Function

    ''' <summary>
    ''' Turns a stored assay value into a number, or Nothing for null, DBNull or text no culture
    ''' parses. The invariant culture is tried first, then the current culture.
    ''' </summary>
    Private Shared Function GetNumericAssayValue2D(value As Object) As Double?
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return Nothing
        End If

        Dim result As Double
        If Double.TryParse(value.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
            Return result
        End If

        If Double.TryParse(value.ToString(), NumberStyles.Any, CultureInfo.CurrentCulture, result) Then
            Return result
        End If

        Return Nothing
    End Function

    ' Dibuja el recuadro de selección de una entidad en 2D.
    Private Sub DrawSelectionBounds2D(g As Graphics, selected As EntityRef, pen As Pen)
        ' Hidden, deleted or unknown groups get no box.
        Dim grp = _proyecto.GetGroup(selected.Tipo, selected.GroupIndex)
        If grp Is Nothing OrElse grp.Deleted OrElse Not grp.Visible Then Return

        ' Item1 and Item2 are opposite corners of the group's bounds and Item3 says whether they
        ' are valid; an empty group reports no bounds and is skipped.
        Dim bounds = _proyecto.GetGroupBoundingBox(selected.Tipo, selected.GroupIndex)
        If Not bounds.Item3 Then Return

        Dim p1 As PointF
        Dim p2 As PointF
        ' Only the two in-plane coordinates of each corner are kept; the third is zeroed because
        ' WorldToScreen ignores it. Views other than XY, XZ and YZ draw no box.
        Select Case RenderView.TipoVista
            Case TipoVista.XY
                p1 = WorldToScreen(New Point3D(bounds.Item1.X, bounds.Item1.Y, 0))
                p2 = WorldToScreen(New Point3D(bounds.Item2.X, bounds.Item2.Y, 0))
            Case TipoVista.XZ
                p1 = WorldToScreen(New Point3D(bounds.Item1.X, 0, bounds.Item1.Z))
                p2 = WorldToScreen(New Point3D(bounds.Item2.X, 0, bounds.Item2.Z))
            Case TipoVista.YZ
                p1 = WorldToScreen(New Point3D(0, bounds.Item1.Y, bounds.Item1.Z))
                p2 = WorldToScreen(New Point3D(0, bounds.Item2.Y, bounds.Item2.Z))
            Case Else
                Return
        End Select

        ' Min and max are taken on screen because mirroring and the Y flip can swap which corner
        ' ends up top-left.
        Dim left = Math.Min(p1.X, p2.X)
        Dim top = Math.Min(p1.Y, p2.Y)
        Dim right = Math.Max(p1.X, p2.X)
        Dim bottom = Math.Max(p1.Y, p2.Y)
        ' Padding of 2 px on every side, with width and height kept at least 1, so a single-point
        ' group still shows a small box.
        left -= SelectionBoxPadding
        top -= SelectionBoxPadding
        right += SelectionBoxPadding
        bottom += SelectionBoxPadding

        Dim width = Math.Max(1.0F, right - left)
        Dim height = Math.Max(1.0F, bottom - top)
        g.DrawRectangle(pen, left, top, width, height)
    End Sub

    ''' <summary>
    ''' Draws one block-model group. Oriented blocks are filled as the 2D hull of their projected
    ''' corners; axis-aligned blocks as screen rectangles culled against the visible area. Block
    ''' size is scaled by DrawSizePercent about each centre, and colours are faded by opacity and
    ''' activity.
    ''' </summary>
    Private Sub DrawBlockGroup(g As Graphics,
                               blkMgr As BlockManager,
                               gi As Integer,
                               highQuality As Boolean)
        If blkMgr Is Nothing Then Return

        Dim grp = blkMgr.Groups(gi)
        If grp.Deleted OrElse Not grp.Visible OrElse grp.Count <= 0 Then Return

        ' DrawSizePercent maps to a factor clamped to 0.01..1: 50 gives 0.5, 0 gives 0.01, 150
        ' gives 1.
        Dim displayScale = CSng(Math.Max(0.01, Math.Min(1.0, grp.DrawSizePercent / 100.0)))
        ' Example: opacity 0.8 on an inactive group gives 0.8 x 0.3 = 0.24.
        Dim effectiveAlpha As Double = Math.Max(0.0, Math.Min(1.0, grp.Opacity)) * If(grp.Active, 1.0, 0.3)
        Dim displayedBlocks = blkMgr.GetBlocksOfGroup(gi).Where(Function(b) grp.IsBlockDisplayed(b))
        Dim blockVisibility = _proyecto.GetBlockRenderVisibility(gi)
        ' When the project supplies a visibility model with no inactive blocks and the view is 2D,
        ' a precomputed projection along the view axis replaces drawing every block; otherwise all
        ' displayed blocks are depth-sorted.
        If blockVisibility IsNot Nothing AndAlso Not blockVisibility.HasInactiveBlocks AndAlso RenderView.TipoVista <> TipoVista.D3 Then
            Dim projectionAxis As BlockSliceAxis
            Dim projectionLowerSide As Boolean
            Select Case RenderView.TipoVista
                Case TipoVista.XY
                    projectionAxis = BlockSliceAxis.Z
                    ' The projection axis is the one the view looks along, and the side flag is
                    ' derived from the viewing side so the projection returns the blocks facing
                    ' the viewer.
                    projectionLowerSide = RenderView.Lado <> LadoVista.Inferior
                Case TipoVista.XZ
                    projectionAxis = BlockSliceAxis.Y
                    projectionLowerSide = RenderView.Lado = LadoVista.Norte
                Case Else
                    projectionAxis = BlockSliceAxis.X
                    projectionLowerSide = RenderView.Lado <> LadoVista.Oeste
            End Select
            ' The projection yields indices into blkMgr.Blocks, and these replace the filtered
            ' sequence built above.
            displayedBlocks = blockVisibility _
                .GetProjection(projectionAxis, projectionLowerSide) _
                .Select(Function(index) blkMgr.Blocks(index))
        Else
            ' Painter's order: blocks are sorted by centre along the view axis with a sign chosen
            ' by the viewing side, mirroring CapaFaceDepth. The sort is deferred and runs when the
            ' loop starts.
            Select Case RenderView.TipoVista
                Case TipoVista.XY
                    displayedBlocks = displayedBlocks.OrderBy(Function(x) x.Center.Z * If(RenderView.Lado = LadoVista.Inferior, -1, 1))
                Case TipoVista.XZ
                    displayedBlocks = displayedBlocks.OrderBy(Function(x) x.Center.Y * If(RenderView.Lado = LadoVista.Norte, 1, -1))
                Case TipoVista.YZ
                    displayedBlocks = displayedBlocks.OrderBy(Function(x) x.Center.X * If(RenderView.Lado = LadoVista.Oeste, -1, 1))
            End Select
        End If

        For Each b In displayedBlocks
            ' Oriented blocks go through the hull path and skip the rectangle culling below.
            If BlockSolid.IsOriented(b) Then

                Dim orientedCorners = BlockSolid.Corners(b, displayScale) _
                .Select(Function(p) WorldToScreen(p)) _
                .ToArray()

                Dim orientedColor = ApplyAlphaFactor(
                    Color.FromArgb(UnitActivityAppearance.Apply(b.ColorArgb, b.Active)),
                    effectiveAlpha)

                Using brush As New SolidBrush(orientedColor)
                    ' Hull2D reduces the projected corners to their outline; fewer than 3 hull
                    ' points means a degenerate projection and nothing is filled.
                    Dim orientedHull = BlockSolid.Hull2D(orientedCorners)
                    If orientedHull.Length >= 3 Then
                        g.FillPolygon(brush, orientedHull)
                    End If
                End Using

                Continue For
            End If

            ' Full extents after scaling; half of each is used on either side of the centre.
            Dim wx As Double = b.SizeX * displayScale
            Dim wy As Double = b.SizeY * displayScale
            Dim wz As Double = b.SizeZ * displayScale

            Dim p1 As Point3D, p2 As Point3D
            Select Case RenderView.TipoVista
                Case TipoVista.XY
                    p1 = New Point3D(b.Center.X - wx / 2.0R, b.Center.Y - wy / 2.0R, 0)
                    p2 = New Point3D(b.Center.X + wx / 2.0R, b.Center.Y + wy / 2.0R, 0)

                Case TipoVista.XZ
                    ' plano XZ: pinta X×Z (sin Y)
                    p1 = New Point3D(b.Center.X - wx / 2.0R, 0, b.Center.Z - wz / 2.0R)
                    p2 = New Point3D(b.Center.X + wx / 2.0R, 0, b.Center.Z + wz / 2.0R)

                Case TipoVista.YZ
                    ' plano YZ: pinta Y×Z (sin X)
                    p1 = New Point3D(0, b.Center.Y - wy / 2.0R, b.Center.Z - wz / 2.0R)
                    p2 = New Point3D(0, b.Center.Y + wy / 2.0R, b.Center.Z + wz / 2.0R)
            End Select

            Dim s1 = WorldToScreen(p1)
            Dim s2 = WorldToScreen(p2)

            ' The rectangle is normalised because mirroring or the Y flip can reverse the corner
            ' order.
            Dim sr As New RectangleF(
        Math.Min(s1.X, s2.X),
        Math.Min(s1.Y, s2.Y),
        Math.Abs(s2.X - s1.X),
        Math.Abs(s2.Y - s1.Y))

            ' Rectangles lying wholly outside 0..width or 0..height of the visible clip are
            ' skipped, which saves GDI+ calls on large models.
            If sr.Right < 0 OrElse sr.Left > g.VisibleClipBounds.Width OrElse
               sr.Bottom < 0 OrElse sr.Top > g.VisibleClipBounds.Height Then
                Continue For
            End If

            ' Per-block activity styling first, then the group's combined alpha.
            Dim col = Color.FromArgb(UnitActivityAppearance.Apply(b.ColorArgb, b.Active))
            col = ApplyAlphaFactor(col, effectiveAlpha)

            Using br As New SolidBrush(col)
                g.FillRectangle(br, sr)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Draws one triangle group with per-group smoothing, fill, optional natural-texture overlay
    ''' and edges. Brushes and pens are cached per ARGB value for the duration of this call, each
    ''' cache capped at 256 entries. Finally restores smoothing and disposes everything created
    ''' here.
    ''' </summary>
    Private Sub DrawTriangleGroup(g As Graphics, triangleManager As TriangleManager, groupIndex As Integer, highQuality As Boolean)
        If triangleManager Is Nothing Then Return
        If groupIndex < 0 OrElse groupIndex >= triangleManager.Groups.Count Then Return

        Dim group = triangleManager.Groups(groupIndex)
        If group Is Nothing Then Return
        If group.Deleted OrElse Not group.Visible OrElse group.Count <= 0 Then Return

        Dim previousSmoothing = g.SmoothingMode
        ' Antialiasing needs both the frame-level quality flag and the group's Suavizado setting;
        ' otherwise smoothing is turned off entirely.
        g.SmoothingMode = If(highQuality AndAlso group.Suavizado, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None)

        Dim activeAlpha = If(group.Active, 1.0, 0.3)
        ' Example: an inactive group at opacity 0.5 gives 0.3 x 0.5 = 0.15.
        Dim effectiveAlpha = activeAlpha * Clamp(group.Opacity, 0R, 1R)
        ' Edges are drawn only with a positive width, and only when they use their own colour or
        ' the fill is off; an edge in the fill colour over a fill would add nothing.
        Dim drawEdges = group.EdgeWidth > 0 AndAlso (Not group.EdgeSameAsFill OrElse Not group.FillEnabled)

        Dim clipBounds = g.VisibleClipBounds
        ' The clip is grown by at least 2 px, or 10 times the edge width, so wide edges of
        ' triangles just outside the view are still drawn; width 0.5 gives 5 px.
        clipBounds.Inflate(Math.Max(2.0F, group.EdgeWidth * 10.0F), Math.Max(2.0F, group.EdgeWidth * 10.0F))
        ' One three-point buffer is reused for every triangle; each fill and outline call finishes
        ' with it before it is overwritten.
        Dim screen(2) As PointF
        Dim fills As New Dictionary(Of Integer, SolidBrush)
        Dim pens As New Dictionary(Of Integer, Pen)
        ' Fetched once per group and owned by the texture cache, so it is not disposed here.
        Dim naturalTexture = If(group.FillEnabled, NaturalTextureBitmap(group, effectiveAlpha), Nothing)
        Try
            For Each triangle In triangleManager.GetTrianglesOfGroup(groupIndex)
                screen(0) = WorldToScreen(triangleManager.Vertices(triangle.V0).Position)
                screen(1) = WorldToScreen(triangleManager.Vertices(triangle.V1).Position)
                screen(2) = WorldToScreen(triangleManager.Vertices(triangle.V2).Position)

                ' Bounding-box rejection: a triangle whose screen extent lies entirely on one side
                ' of the inflated clip is skipped.
                If Math.Max(screen(0).X, Math.Max(screen(1).X, screen(2).X)) < clipBounds.Left OrElse
                    Math.Min(screen(0).X, Math.Min(screen(1).X, screen(2).X)) > clipBounds.Right OrElse
                    Math.Max(screen(0).Y, Math.Max(screen(1).Y, screen(2).Y)) < clipBounds.Top OrElse
                    Math.Min(screen(0).Y, Math.Min(screen(1).Y, screen(2).Y)) > clipBounds.Bottom Then
                    Continue For
                End If

                ' A non-zero RenderColorArgb overrides the stored colour; zero means no override.
                Dim colorArgb = If(triangle.RenderColorArgb <> 0, triangle.RenderColorArgb, triangle.ColorArgb)
                If group.FillEnabled Then
                    ' The fill alpha comes from NaturalTextureCatalog.BaseOpacity applied to the
                    ' effective alpha and the group's texture, not from effectiveAlpha directly.
                    Dim fillColor = ApplyAlphaFactor(
                        Color.FromArgb(colorArgb),
                        NaturalTextureCatalog.BaseOpacity(effectiveAlpha, group.NaturalTexture))
                    Dim brush As SolidBrush = Nothing
                    If Not fills.TryGetValue(fillColor.ToArgb(), brush) Then
                        ' Reaching 256 distinct fill colours disposes and forgets all cached
                        ' brushes, bounding the GDI+ objects alive at once.
                        If fills.Count >= 256 Then
                            For Each oldBrush In fills.Values
                                oldBrush.Dispose()
                            Next
                            fills.Clear()
                        End If
                        brush = New SolidBrush(fillColor)
                        fills.Add(fillColor.ToArgb(), brush)
                    End If
                    g.FillPolygon(brush, screen)
                    ' The texture is painted over the solid fill, so the fill shows through
                    ' wherever the texture is transparent.
                    If naturalTexture IsNot Nothing Then
                        DrawNaturalTexture(
                            g,
                            naturalTexture,
                            group.NaturalTexture,
                            triangleManager.Vertices(triangle.V0).Position,
                            triangleManager.Vertices(triangle.V1).Position,
                            triangleManager.Vertices(triangle.V2).Position,
                            screen)
                    End If
                End If

                If drawEdges Then
                    Dim edgeColor = Color.FromArgb(If(group.EdgeSameAsFill, colorArgb, group.EdgeColorArgb))
                    ' Edge alpha is scaled by activity only, not by group opacity.
                    edgeColor = Color.FromArgb(CInt(edgeColor.A * activeAlpha), CInt(edgeColor.R), CInt(edgeColor.G), CInt(edgeColor.B))
                    Dim pen As Pen = Nothing
                    If Not pens.TryGetValue(edgeColor.ToArgb(), pen) Then
                        If pens.Count >= 256 Then
                            For Each oldPen In pens.Values
                                oldPen.Dispose()
                            Next
                            pens.Clear()
                        End If
                        ' Pens are keyed by colour alone because width is constant within a group.
                        pen = New Pen(edgeColor, group.EdgeWidth)
                        pens.Add(edgeColor.ToArgb(), pen)
                    End If
                    g.DrawPolygon(pen, screen)
                End If
            Next
        Finally
            ' Restores the caller's smoothing even when drawing throws, and disposes every cached
            ' brush and pen.
            g.SmoothingMode = previousSmoothing
            For Each brush In fills.Values
                brush.Dispose()
            Next
            For Each pen In pens.Values
                pen.Dispose()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Loads a named legend from the application's drawing folder. A blank name returns Nothing,
    ''' and any exception while reading also returns Nothing, so a missing or unreadable legend
    ''' leaves those values unstyled instead of stopping the frame.
    ''' </summary>
    Private Shared Function LoadAssayLegend(legendName As String) As LegendDefinition
        If String.IsNullOrWhiteSpace(legendName) Then Return Nothing

        Try
            Return RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(
                RMFreeCore.Common.RecMinPaths.AppDrawPath,
                legendName)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Draws a drill-hole group in two passes, active holes first and inactive ones second; the
    ''' second pass runs only when an inactive hole exists, and it paints inactive holes over active
    ''' ones.
    ''' </summary>
    Private Sub DrawSondeoGroup(g As Graphics, mgr As SondeoManager, groupIndex As Integer)
        If mgr Is Nothing Then Return
        If groupIndex < 0 OrElse groupIndex >= mgr.Groups.Count Then Return

        DrawSondeoState(g, mgr, groupIndex, True)
        If mgr IsNot Nothing AndAlso mgr.GetSondeosOfGroup(groupIndex).Any(Function(h) Not h.Active) Then
            DrawSondeoState(g, mgr, groupIndex, False)
        End If
    End Sub

    ''' <summary>
    ''' Draws every hole of one group whose activity equals unitActive: collar, axis, names,
    ''' lithology bands, assay bars, then the group's zones. Colours fade to alpha 75 for an
    ''' inactive group and then go through the unit-activity styling.
    ''' </summary>
    Private Sub DrawSondeoState(g As Graphics, mgr As SondeoManager, groupIndex As Integer, unitActive As Boolean)
        If mgr Is Nothing Then Return
        If groupIndex < 0 OrElse groupIndex >= mgr.Groups.Count Then Return

        Dim grp As SondeoGroup = mgr.Groups(groupIndex)
        If grp Is Nothing Then Return
        If grp.Deleted OrElse Not grp.Visible OrElse grp.Count <= 0 Then Return

        ' Runs before the right and left display settings are read below.
        grp.EnsureAssayDisplaySettings()
        Dim rightSettings As SondeoAssayDisplaySettings = grp.RightAssayDisplay
        Dim leftSettings As SondeoAssayDisplaySettings = grp.LeftAssayDisplay
        Dim rightLegend As LegendDefinition = Nothing
        Dim leftLegend As LegendDefinition = Nothing
        ' Legends are loaded once per pass for enabled sides only, not once per interval.
        If rightSettings IsNot Nothing AndAlso rightSettings.Enabled Then
            rightLegend = LoadAssayLegend(SondeoAssayLegends.GetLegendName(grp, rightSettings, grp.ColorFieldName1, grp.ColorLegendName1))
        End If
        If leftSettings IsNot Nothing AndAlso leftSettings.Enabled Then
            leftLegend = LoadAssayLegend(SondeoAssayLegends.GetLegendName(grp, leftSettings, grp.ColorFieldName2, grp.ColorLegendName2))
        End If

        ' A blank display field falls back to the group's colour field, ColorFieldName1 for the
        ' right side and ColorFieldName2 for the left.
        Dim rightField = rightSettings.FieldName
        If String.IsNullOrWhiteSpace(rightField) Then rightField = grp.ColorFieldName1
        Dim leftField = leftSettings.FieldName
        If String.IsNullOrWhiteSpace(leftField) Then leftField = grp.ColorFieldName2

        Dim rightFieldIndex = -1
        Dim leftFieldIndex = -1
        ' Fields are matched by name, ignoring case, only when assays are drawn; an unmatched or
        ' blank name leaves the index at -1, which disables that side.
        If grp.DrawAssays Then
            If Not String.IsNullOrWhiteSpace(rightField) Then
                rightFieldIndex = grp.AssayFields.FindIndex(Function(field) String.Equals(field.Name, rightField, StringComparison.OrdinalIgnoreCase))
            End If
            If Not String.IsNullOrWhiteSpace(leftField) Then
                leftFieldIndex = grp.AssayFields.FindIndex(Function(field) String.Equals(field.Name, leftField, StringComparison.OrdinalIgnoreCase))
            End If
        End If

        ' True only when both sides resolve; passed to DibujarBarraAssay as splitEndOn, so end-on
        ' intervals show two half rings when both sides draw and a full ring otherwise.
        Dim canDrawAssayBars =
            rightFieldIndex >= 0 AndAlso
            leftFieldIndex >= 0 AndAlso
            rightSettings.Enabled AndAlso
            leftSettings.Enabled

        ' A zero colour means unset: the axis defaults to orange and the collar to red.
        Dim uniformLineColor = Color.FromArgb(If(grp.ColorArgb <> 0, grp.ColorArgb, Color.Orange.ToArgb()))
        Dim uniformInicioColor = Color.FromArgb(If(grp.ColorArgbInicio <> 0, grp.ColorArgbInicio, Color.Red.ToArgb()))
        If Not grp.Active Then
            uniformLineColor = Color.FromArgb(75, CInt(uniformLineColor.R), CInt(uniformLineColor.G), CInt(uniformLineColor.B))
            uniformInicioColor = Color.FromArgb(75, CInt(uniformInicioColor.R), CInt(uniformInicioColor.G), CInt(uniformInicioColor.B))
        End If
        ' The group-level fade is applied before unit activity, so both can affect the result.
        uniformLineColor = Color.FromArgb(UnitActivityAppearance.Apply(uniformLineColor.ToArgb(), unitActive))
        uniformInicioColor = Color.FromArgb(UnitActivityAppearance.Apply(uniformInicioColor.ToArgb(), unitActive))

        ' The lithology band's half width in world units, with a 0.001 floor so a zero width still
        ' gives a thin band; width 2 gives 1.
        Dim lithologyHalfWidth = Math.Max(0.001, grp.LithologyWidth) / 2.0

        Using lineaPen As New Pen(uniformLineColor, 1)
            ' Axes of inactive holes are dotted, matching the capa outlines.
            If Not unitActive Then lineaPen.DashStyle = Drawing2D.DashStyle.Dot

            Using collarBrush As New SolidBrush(uniformInicioColor)

                For Each s In mgr.GetSondeosOfGroup(groupIndex).Where(Function(h) h.Active = unitActive)

                    If s.Puntos3D Is Nothing OrElse s.Puntos3D.Count = 0 Then Continue For

                    ' Dibujar punto de inicio (collar)
                    Dim scrInicio = WorldToScreen(s.Puntos3D(0))
                    ' The collar radius is in world units and scales with zoom; radius 0.5 at zoom
                    ' 4 gives a 4 px circle centred on the first hole point.
                    g.FillEllipse(collarBrush, scrInicio.X - CSng(grp.CollarRadius * RenderView.Zoom), scrInicio.Y - CSng(grp.CollarRadius * RenderView.Zoom), CSng(2 * grp.CollarRadius * RenderView.Zoom), CSng(2 * grp.CollarRadius * RenderView.Zoom))

                    ' Dibujar línea del eje del sondeo
                    If grp.DrawAxis AndAlso s.Puntos3D.Count >= 2 Then
                        ' The axis is a polyline through consecutive survey points, one segment
                        ' per pair.
                        For i = 1 To s.Puntos3D.Count - 1
                            g.DrawLine(lineaPen, WorldToScreen(s.Puntos3D(i - 1)), WorldToScreen(s.Puntos3D(i)))
                        Next
                    End If

                    ' Dibujar nombre
                    If grp.DrawNames AndAlso Not String.IsNullOrWhiteSpace(s.Nombre) Then
                        ' Each anchor gives a world position (Item1) and a flag (Item2): True
                        ' places the name above the point (far alignment, 4 px up), False below it
                        ' (near alignment, 4 px down).
                        For Each anchor In grp.GetNameAnchors(s)
                            Dim pos = anchor.Item1
                            Dim p = WorldToScreen(pos)
                            ' The font is created and disposed per anchor so the current name
                            ' style settings are picked up.
                            Using f = CreateSondeoNameFont()
                                Using sf As New StringFormat With {
                                .Alignment = StringAlignment.Center,
                                .LineAlignment = If(anchor.Item2, StringAlignment.Far, StringAlignment.Near)
                            }
                                    DrawSondeoName(
                                g,
                                s.Nombre,
                                f,
                                New PointF(p.X, p.Y + If(anchor.Item2, -4, 4)),
                                sf,
                                uniformLineColor.A)
                                End Using
                            End Using
                        Next
                    End If

                    If grp.DrawLithology AndAlso s.Lithologias IsNot Nothing Then
                        ' (du, dv, dw) is the view normal: (0,0,1) for XY, (0,-1,0) for XZ,
                        ' (1,0,0) for YZ; the default matches XY.
                        Dim du As Double = 0
                        Dim dv As Double = 0
                        Dim dw As Double = 1

                        Select Case RenderView.TipoVista
                            Case TipoVista.XY
                                du = 0
                                dv = 0
                                dw = 1
                            Case TipoVista.XZ
                                du = 0
                                dv = -1
                                dw = 0
                            Case TipoVista.YZ
                                du = 1
                                dv = 0
                                dw = 0
                        End Select

                        ' Intervals are sorted by IntervalViewDepth so nearer intervals paint over
                        ' farther ones.
                        For Each lithInterval In (New SondeoZoneDisplay(s, grp)) _
                                .LithologyIntervals() _
                                .Where(Function(iv) iv IsNot Nothing) _
                                .OrderBy(Function(iv) IntervalViewDepth(iv.PuntoInicio, iv.PuntoFin))

                            ' Colour pipeline: interval colour, then the alpha-75 group fade, then
                            ' unit activity, then the zone display colour.
                            Dim litColor = Color.FromArgb(SondeoIntervalColor.ToArgb(lithInterval.ColorArgb))
                            If Not grp.Active Then litColor = Color.FromArgb(75, CInt(litColor.R), CInt(litColor.G), CInt(litColor.B))
                            litColor = Color.FromArgb(UnitActivityAppearance.Apply(litColor.ToArgb(), unitActive))
                            litColor = Color.FromArgb(SondeoZoneDisplay.DisplayColor(litColor.ToArgb(), lithInterval))

                            Dim p0 = lithInterval.PuntoInicio
                            Dim p1 = lithInterval.PuntoFin
                            Dim ux = p1.X - p0.X
                            Dim uy = p1.Y - p0.Y
                            Dim uz = p1.Z - p0.Z
                            Dim len = Math.Sqrt(ux * ux + uy * uy + uz * uz)
                            ' A zero-length interval has no direction and is skipped.
                            If len <= 0 Then Continue For

                            ' Normalizar
                            ux /= len : uy /= len : uz /= len

                            ' Ahora necesitamos un vector perpendicular a u en el plano de la vista
                            ' Ese plano tiene normal (du, dv, dw)
                            ' Vector perpendicular = n × u
                            Dim nx = dv * uz - dw * uy
                            Dim ny = dw * ux - du * uz
                            Dim nz = du * uy - dv * ux
                            ' The band direction is n x u, which vanishes when the interval runs
                            ' along the view normal. Example in XY with u=(0,0,-1): nx = 0*-1 -
                            ' 1*0 = 0, ny = 1*0 - 0*-1 = 0, nz = 0. Such an interval is drawn
                            ' end-on as a disk instead.
                            Dim nl = Math.Sqrt(nx * nx + ny * ny + nz * nz)
                            If nl <= 0.000001 Then
                                ' Inner radius 0 and side 0 give a full disk of the band's half
                                ' width at the interval start.
                                FillEndOnInterval(g, p0, lithologyHalfWidth, 0, 0, litColor)
                                Continue For
                            End If
                            nx /= nl : ny /= nl : nz /= nl

                            ' The band extends w on each side of the axis, so its full width
                            ' equals LithologyWidth.
                            Dim w = lithologyHalfWidth

                            ' Crear los 4 puntos de la banda rectangular en mundo
                            Dim a1 = New Point3D(p0.X + nx * w, p0.Y + ny * w, p0.Z + nz * w)
                            Dim a2 = New Point3D(p1.X + nx * w, p1.Y + ny * w, p1.Z + nz * w)
                            Dim a3 = New Point3D(p1.X - nx * w, p1.Y - ny * w, p1.Z - nz * w)
                            Dim a0 = New Point3D(p0.X - nx * w, p0.Y - ny * w, p0.Z - nz * w)

                            ' The corner order runs along one side and back along the other,
                            ' forming a simple quadrilateral instead of a bow-tie.
                            Dim pts2D = New PointF() {
                        WorldToScreen(a1),
                        WorldToScreen(a2),
                        WorldToScreen(a3),
                        WorldToScreen(a0)
                    }

                            Using brHI As New SolidBrush(litColor)
                                g.FillPolygon(brHI, pts2D)

                                ' A disk of the band's half width at the joint fills the
                                ' wedge-shaped gaps that appear where consecutive bands meet at an
                                ' angle.
                                If SondeoZoneDisplay.LithologyJointAtStart(lithInterval) Then
                                    Dim collar = WorldToScreen(p0)
                                    ' Zoom is taken as an absolute value so the joint radius stays
                                    ' positive.
                                    Dim joint = CSng(lithologyHalfWidth * Math.Abs(RenderView.Zoom))
                                    g.FillEllipse(brHI, collar.X - joint, collar.Y - joint, 2.0F * joint, 2.0F * joint)
                                End If
                            End Using
                        Next
                    End If

                    ' Each assay interval can draw a right bar (side +1) and a left bar (side -1);
                    ' the interval order is the same depth order used for lithology.
                    If grp.DrawAssays AndAlso s.Assays IsNot Nothing Then
                        For Each assayInterval In (New SondeoZoneDisplay(s, grp)) _
                            .AssayIntervals() _
                            .Where(Function(iv) iv IsNot Nothing) _
                            .OrderBy(Function(iv) IntervalViewDepth(iv.PuntoInicio, iv.PuntoFin))

                            If assayInterval IsNot Nothing Then
                                If rightSettings IsNot Nothing AndAlso rightSettings.Enabled AndAlso rightFieldIndex >= 0 Then
                                    Dim rightAssayValue = assayInterval.GetAssayValue(rightFieldIndex)
                                    Dim rightNumericValue As Double
                                    ' Values that are missing or do not convert to a number
                                    ' produce no bar.
                                    If rightAssayValue IsNot Nothing AndAlso TryConvertAssayValue(rightAssayValue.Value, rightNumericValue) Then
                                        DibujarBarraAssay(g, assayInterval, rightAssayValue, rightNumericValue, 1, grp, rightSettings, lithologyHalfWidth, rightLegend, canDrawAssayBars, unitActive)
                                    End If
                                End If

                                If leftSettings IsNot Nothing AndAlso leftSettings.Enabled AndAlso leftFieldIndex >= 0 Then
                                    Dim leftAssayValue = assayInterval.GetAssayValue(leftFieldIndex)
                                    Dim leftNumericValue As Double
                                    If leftAssayValue IsNot Nothing AndAlso TryConvertAssayValue(leftAssayValue.Value, leftNumericValue) Then
                                        DibujarBarraAssay(g, assayInterval, leftAssayValue, leftNumericValue, -1, grp, leftSettings, lithologyHalfWidth, leftLegend, canDrawAssayBars, unitActive)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End Using
        End Using
        ' Zones are drawn after all holes of this activity state, so they sit on top of them.
        DrawSondeoZones(g, mgr, groupIndex, unitActive)
    End Sub

    ''' <summary>
    ''' Draws the zone paths and labels of every hole of one activity state. Nothing is drawn when
    ''' ZoneSelection is 0. Paths are 5 px round-capped strokes that are only drawn when assays are
    ''' off, and labels are drawn when DrawZoneNames is set.
    ''' </summary>
    Private Sub DrawSondeoZones(g As Graphics, manager As SondeoManager, index As Integer, unitActive As Boolean)

        Dim grp = manager.Groups(index)
        If grp.ZoneSelection = 0 Then Return
        For Each s In manager.GetSondeosOfGroup(index).Where(Function(h) h.Active = unitActive)
            For Each zone In (New SondeoZoneDisplay(s, grp)).Zones
                Dim c = Color.FromArgb(UnitActivityAppearance.Apply(zone.ColorArgb, unitActive))
                ' An inactive group keeps 30% of the zone alpha.
                If Not grp.Active Then c = Color.FromArgb(CInt(c.A * 0.3R), c)
                ' The pen, brush and font are created per zone and disposed at the end of each
                ' iteration.
                Using pen As New Pen(c, 5.0F), brush As New SolidBrush(c), fuente = CreateSondeoNameFont()
                    pen.StartCap = Drawing2D.LineCap.Round
                    pen.EndCap = Drawing2D.LineCap.Round
                    If Not grp.DrawAssays Then
                        For k = 1 To zone.Path.Count - 1
                            Dim a = WorldToScreen(zone.Path(k - 1))
                            Dim b = WorldToScreen(zone.Path(k))
                            g.DrawLine(pen, a, b)
                            ' A segment shorter than 0.1 px in Manhattan length would be invisible
                            ' as a line, so a 6 px dot marks it.
                            If Math.Abs(a.X - b.X) + Math.Abs(a.Y - b.Y) < 0.1 Then
                                g.FillEllipse(brush, a.X - 3, a.Y - 3, 6.0F, 6.0F)
                            End If
                        Next
                    End If
                    If grp.DrawZoneNames Then
                        Dim c2 = WorldToScreen(zone.LabelPoint)
                        ' The label is placed 6 px right and 2 px below the zone's label point.
                        g.DrawString(zone.Name, fuente, brush, c2.X + 6, c2.Y + 2)
                    End If
                End Using
            Next
        Next
    End Sub

    ''' <summary>
    ''' Converts an assay value to Double. Typed numbers convert directly; anything else is trimmed
    ''' and parsed with the invariant culture and then the current culture. result is 0 whenever
    ''' False is returned.
    ''' </summary>
    Private Shared Function TryConvertAssayValue(value As Object, ByRef result As Double) As Boolean
        result = 0
        If value Is Nothing OrElse value Is DBNull.Value Then Return False

        If TypeOf value Is Double Then
            result = CDbl(value)
            Return True
        ElseIf TypeOf value Is Single Then
            ' Widening Single to Double keeps the Single's binary value, e.g. 0.1F becomes about
            ' 0.100000001490116.
            result = CSng(value)
            Return True
        ElseIf TypeOf value Is Decimal Then
            result = Convert.ToDouble(CDec(value))
            Return True
        ElseIf TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short Then
            result = Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Return True
        Else
            Dim txt = value.ToString().Trim()
            If Double.TryParse(txt, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return True
            End If
            ' The current culture is tried only when invariant parsing fails, so the result of
            ' invariant parsing wins when both could accept the text.
            Return Double.TryParse(txt, NumberStyles.Any, CultureInfo.CurrentCulture, result)
        End If
    End Function

    ''' <summary>
    ''' Applies a stored line-style number to a pen. Unknown values draw solid. InsideFrame also
    ''' draws inset, so the stroke stays inside the shape's boundary. Every style gets flat caps and
    ''' round joins.
    ''' </summary>
    Private Shared Sub ConfigureLinePen(pen As Pen, lineType As Integer)
        Select Case CType(lineType, LineStrokeStyle)
            Case LineStrokeStyle.DashLine
                pen.DashStyle = Drawing2D.DashStyle.Dash
            Case LineStrokeStyle.DotLine
                pen.DashStyle = Drawing2D.DashStyle.Dot
            Case LineStrokeStyle.DashDotLine
                pen.DashStyle = Drawing2D.DashStyle.DashDot
            Case LineStrokeStyle.DashDotDotLine
                pen.DashStyle = Drawing2D.DashStyle.DashDotDot
            Case LineStrokeStyle.InsideFrame
                pen.DashStyle = Drawing2D.DashStyle.Solid
                pen.Alignment = Drawing2D.PenAlignment.Inset
            Case Else
                pen.DashStyle = Drawing2D.DashStyle.Solid
        End Select
        pen.StartCap = Drawing2D.LineCap.Flat
        pen.EndCap = Drawing2D.LineCap.Flat
        pen.LineJoin = Drawing2D.LineJoin.Round
    End Sub

    ''' <summary>
    ''' Drops the last point when it lies within 0.01 px of the first, so a closed ring is not
    ''' filled with a duplicate vertex; [A,B,C,A] becomes [A,B,C]. Fewer than 2 points returns an
    ''' empty array.
    ''' </summary>
    Private Shared Function RemoveRepeatedClosingPoint(points As PointF()) As PointF()
        If points Is Nothing OrElse points.Length < 2 Then Return Array.Empty(Of PointF)()

        Dim count = points.Length
        Dim first = points(0)
        Dim last = points(count - 1)
        If Math.Abs(first.X - last.X) <= 0.01F AndAlso Math.Abs(first.Y - last.Y) <= 0.01F Then
            count -= 1
        End If

        ' count - 1 is the upper bound, so the array holds exactly count points.
        Dim result(count - 1) As PointF
        Array.Copy(points, result, count)
        Return result
    End Function

    ''' <summary>
    ''' Builds the fill brush of a closed line from its fill mode, colour and opacity, or returns
    ''' Nothing when the mode is None or unknown. The caller owns and disposes the brush.
    ''' </summary>
    Private Shared Function CreateLineFillBrush(group As LineGroup) As Brush
        If group Is Nothing OrElse group.FillMode = LineFillStyle.None Then Return Nothing

        Dim fillColor = Color.FromArgb(group.FillColorArgb)
        Dim opacity = Math.Min(100, Math.Max(1, group.FillOpacityPercent))
        Dim activeFactor = If(group.Active, 1.0, 0.3)
        ' Opacity is clamped to 1..100 percent and inactive groups keep 30%. Example: alpha 255 at
        ' 50% and inactive gives 255 x 0.5 x 0.3 = 38.25, which becomes 38.
        Dim alpha = CInt(fillColor.A * opacity / 100.0 * activeFactor)
        alpha = Math.Min(255, Math.Max(0, alpha))
        Dim resolvedFillColor = Color.FromArgb(
            alpha,
            CInt(fillColor.R),
            CInt(fillColor.G),
            CInt(fillColor.B))

        Select Case CType(group.FillMode, LineFillStyle)
            Case LineFillStyle.Solid
                Return New SolidBrush(resolvedFillColor)
            Case LineFillStyle.Horizontal
                ' Hatch brushes use a transparent background, so only the hatch lines cover what
                ' lies beneath.
                Return New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Horizontal, resolvedFillColor, Color.Transparent)
            Case LineFillStyle.Vertical
                Return New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Vertical, resolvedFillColor, Color.Transparent)
            Case LineFillStyle.DiagonalDown
                Return New Drawing2D.HatchBrush(Drawing2D.HatchStyle.ForwardDiagonal, resolvedFillColor, Color.Transparent)
            Case LineFillStyle.DiagonalUp
                Return New Drawing2D.HatchBrush(Drawing2D.HatchStyle.BackwardDiagonal, resolvedFillColor, Color.Transparent)
            Case LineFillStyle.Cross
                Return New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Cross, resolvedFillColor, Color.Transparent)
            Case LineFillStyle.DiagonalCross
                Return New Drawing2D.HatchBrush(Drawing2D.HatchStyle.DiagonalCross, resolvedFillColor, Color.Transparent)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Builds the screen polyline of a line group from segments validated for the given closed
    ''' state, with a 1e-6 tolerance. The polyline is the first segment's start followed by every
    ''' segment's end, so three chained segments give four points. Returns False when the segments
    ''' cannot be built or fewer than two points result.
    ''' </summary>
    Private Function TryGetLineScreenPoints(
            lineManager As LineManager,
            groupIndex As Integer,
            closed As Boolean,
            ByRef screenPoints As PointF()) As Boolean

        ' Set before any exit so callers never receive Nothing.
        screenPoints = Array.Empty(Of PointF)()
        Dim segments As List(Of LineSegment) = Nothing
        Dim validationError As LineGeometryValidationError = Nothing
        If Not lineManager.TryBuildSegmentsForClosedState(
                groupIndex,
                closed,
                segments,
                validationError,
                0.000001) OrElse
                segments Is Nothing OrElse
                segments.Count = 0 Then
            Return False
        End If

        Dim points As New List(Of PointF) From {WorldToScreen(segments(0).StartPoint)}
        For Each segment In segments
            points.Add(WorldToScreen(segment.EndPoint))
        Next

        screenPoints = points.ToArray()
        Return screenPoints.Length >= 2
    End Function

    ' Dibuja una barra perpendicular a la litología con un valor numérico.
    ' El lado queda marcado por side = +1 o -1; la magnitud sale del valor leído.
    '
    ' IMPORTANTE:
    ' el alto de la barra NO debe acumular el alto anterior sumado.
    ' Debe crecer desde la cara de la litología hacia fuera, pero SIEMPRE partiendo
    ' desde la misma cara base. Eso produce una barra única, con color único.
    Private Sub DibujarBarraAssay(
    g As Graphics,
    iv As SondeoIntervaloMulti,
    assayValue As SondeoAssayValue,
    numericValue As Double,
    side As Integer,
    grp As SondeoGroup,
    settings As SondeoAssayDisplaySettings,
    halfLithologyWidth As Double,
    legend As LegendDefinition,
    splitEndOn As Boolean,
    Optional unitActive As Boolean = True)

        ' Nothing is drawn for a disabled side.
        If settings Is Nothing OrElse Not settings.Enabled Then Return

        ' The settings turn the numeric value into a world-unit bar length; zero, negative or
        ' non-finite lengths draw no bar.
        Dim drawValue = settings.CalculateDisplayWidth(numericValue)

        If drawValue <= 0.0R OrElse Double.IsNaN(drawValue) OrElse Double.IsInfinity(drawValue) Then
            Return
        End If

        ' The bar starts at the lithology band's edge when lithology is drawn; otherwise it starts
        ' 0.05 world units from the axis so it does not cover the axis line.
        Dim baseOffset = If(grp.DrawLithology, halfLithologyWidth, 0.05)

        ' Vector axial del intervalo
        Dim p0 = iv.PuntoInicio
        Dim p1 = iv.PuntoFin

        Dim ux = p1.X - p0.X
        Dim uy = p1.Y - p0.Y
        Dim uz = p1.Z - p0.Z

        Dim d = Math.Sqrt(ux * ux + uy * uy + uz * uz)
        If d <= 0 Then Return

        ux /= d : uy /= d : uz /= d

        ' Normal del plano de la vista
        Dim du As Double = 0
        Dim dv As Double = 0
        Dim dw As Double = 1
        Select Case RenderView.TipoVista
            Case TipoVista.XY
                du = 0
                dv = 0
                dw = 1
            Case TipoVista.XZ
                du = 0
                dv = -1
                dw = 0
            Case TipoVista.YZ
                du = 1
                dv = 0
                dw = 0
        End Select

        ' Dirección perpendicular al eje dentro del plano de la vista
        Dim nx = dv * uz - dw * uy
        Dim ny = dw * ux - du * uz
        Dim nz = du * uy - dv * ux
        Dim nl = Math.Sqrt(nx * nx + ny * ny + nz * nz)
        ' End-on interval: the bar becomes a ring between baseOffset and baseOffset + drawValue
        ' around the interval start. It is split into a half ring on this bar's side only when
        ' both sides can draw (splitEndOn), so the two bars do not overlap.
        If nl <= 0.000001 Then
            Dim endOnColor As Color = Color.FromArgb(assayValue.ColorArgb)
            If Not grp.Active Then endOnColor = Color.FromArgb(75, CInt(endOnColor.R), CInt(endOnColor.G), CInt(endOnColor.B))
            endOnColor = Color.FromArgb(UnitActivityAppearance.Apply(endOnColor.ToArgb(), unitActive))
            endOnColor = Color.FromArgb(SondeoZoneDisplay.DisplayColor(endOnColor.ToArgb(), iv))
            FillEndOnInterval(g, p0, baseOffset + drawValue, baseOffset, If(splitEndOn, side, 0), endOnColor)
            Return
        End If

        ' Multiplying by side flips the offset direction, placing side -1 bars opposite side +1
        ' bars.
        nx = nx / nl * side
        ny = ny / nl * side
        nz = nz / nl * side

        ' Base de la barra fija al borde del bloquecillo de litología
        Dim bl = New Point3D(p0.X + nx * baseOffset, p0.Y + ny * baseOffset, p0.Z + nz * baseOffset)
        Dim br = New Point3D(p1.X + nx * baseOffset, p1.Y + ny * baseOffset, p1.Z + nz * baseOffset)

        ' Offset absoluto desde el eje del sondeo
        Dim outerOffset = baseOffset + drawValue

        ' Banda perpendicular en mundo, extendida a lo largo del intervalo
        Dim tl = New Point3D(p0.X + nx * outerOffset, p0.Y + ny * outerOffset, p0.Z + nz * outerOffset)
        Dim tr = New Point3D(p1.X + nx * outerOffset, p1.Y + ny * outerOffset, p1.Z + nz * outerOffset)

        ' The quad runs from the base edge to the outer edge along the whole interval. Example:
        ' baseOffset 1 and drawValue 3 give a band 1 to 4 world units from the axis, so the bar's
        ' length on screen is proportional to drawValue.
        Dim pts = New PointF() {
        WorldToScreen(bl),
        WorldToScreen(br),
        WorldToScreen(tr),
        WorldToScreen(tl)
    }

        ' Same colour pipeline as lithology: assay colour, then group fade, then unit activity,
        ' then zone display colour.
        Dim col As Color = Color.FromArgb(assayValue.ColorArgb)
        If Not grp.Active Then col = Color.FromArgb(75, CInt(col.R), CInt(col.G), CInt(col.B))
        col = Color.FromArgb(UnitActivityAppearance.Apply(col.ToArgb(), unitActive))
        col = Color.FromArgb(SondeoZoneDisplay.DisplayColor(col.ToArgb(), iv))

        Using barBrush As New SolidBrush(col)
            g.FillPolygon(barBrush, pts)
        End Using

    End Sub

    ''' <summary>
    ''' Depth of an interval's midpoint along the view normal, signed by the viewing side so that
    ''' ascending order paints nearer intervals last. Example: Z 100 and 90 in XY from above gives
    ''' 95, and from Inferior -95. Other views return 0, and OrderBy then keeps the original order.
    ''' </summary>
    Private Function IntervalViewDepth(a As Point3D, b As Point3D) As Double
        Select Case RenderView.TipoVista
            Case TipoVista.XY
                Return (a.Z + b.Z) * If(RenderView.Lado = LadoVista.Inferior, -0.5R, 0.5R)
            Case TipoVista.XZ
                Return (a.Y + b.Y) * If(RenderView.Lado = LadoVista.Norte, 0.5R, -0.5R)
            Case TipoVista.YZ
                Return (a.X + b.X) * If(RenderView.Lado = LadoVista.Oeste, -0.5R, 0.5R)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Fills a disk, ring, half disk or half ring around a world point; radii are world units
    ''' scaled by the absolute zoom. Side 0 draws the full shape, while side &gt; 0 draws the right
    ''' half and side &lt; 0 the left half. Example: outer 2, inner 1 at zoom 10 gives a ring from
    ''' 10 to 20 px.
    ''' </summary>
    Private Sub FillEndOnInterval(g As Graphics, point As Point3D, outerRadius As Double, innerRadius As Double, side As Integer, color As Color)
        Dim rOuter = outerRadius * Math.Abs(RenderView.Zoom)
        Dim rInner = innerRadius * Math.Abs(RenderView.Zoom)
        ' Non-finite, non-positive or excessively large outer radii are rejected, as is an inner
        ' radius that reaches the outer one, because no ring would remain.
        If Not IsFinite(rOuter) OrElse rOuter <= 0 OrElse rOuter > 8.5070586659632215E+37 OrElse rInner >= rOuter Then Return
        Dim center = WorldToScreen(point)
        Using brush As New SolidBrush(color)
            If side = 0 Then
                ' With Alternate fill mode the inner ellipse becomes a hole, turning the disk into
                ' a ring.
                Using path As New Drawing2D.GraphicsPath(Drawing2D.FillMode.Alternate)
                    path.AddEllipse(CSng(center.X - rOuter), CSng(center.Y - rOuter), CSng(rOuter * 2), CSng(rOuter * 2))
                    If rInner > 0 Then
                        path.AddEllipse(CSng(center.X - rInner), CSng(center.Y - rInner), CSng(rInner * 2), CSng(rInner * 2))
                    End If
                    g.FillPath(brush, path)
                End Using
                Return
            End If

            Using path As New Drawing2D.GraphicsPath()
                ' GDI+ measures angles clockwise from the positive x axis, so starting at -90
                ' (top) and sweeping 180 covers the right half, and starting at 90 (bottom) covers
                ' the left half.
                Dim start = If(side > 0, -90.0F, 90.0F)
                path.AddArc(CSng(center.X - rOuter), CSng(center.Y - rOuter), CSng(rOuter * 2), CSng(rOuter * 2), start, 180.0F)
                If rInner > 0 Then
                    ' The inner arc is traced backwards so the outer and inner arcs join into one
                    ' closed half-ring outline.
                    path.AddArc(CSng(center.X - rInner), CSng(center.Y - rInner), CSng(rInner * 2), CSng(rInner * 2), start + 180.0F, -180.0F)
                Else
                    ' Without an inner radius a line back to the centre closes the outline as a
                    ' half disk.
                    path.AddLine(path.GetLastPoint(), center)
                End If
                path.CloseFigure()
                g.FillPath(brush, path)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws one line group. A closed group with a fill mode is filled first from its validated
    ''' polyline, when that has at least three distinct points, using Winding so self-overlapping
    ''' parts stay filled. The outline is then drawn as one polyline when the topology is available,
    ''' otherwise as raw segments. LineType None still allows the fill.
    ''' </summary>
    Private Sub DrawLineGroup(g As Graphics, lineMgr As LineManager, groupIndex As Integer)
        If lineMgr Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= lineMgr.Groups.Count Then Return

        Dim group = lineMgr.Groups(groupIndex)
        If group Is Nothing OrElse group.Deleted OrElse Not group.Visible OrElse group.Count <= 0 Then Return

        Dim screenPoints As PointF() = Nothing
        Dim hasLineageTopology =
            TryGetLineScreenPoints(lineMgr, groupIndex, group.Closed, screenPoints)

        If group.Closed AndAlso group.FillMode <> LineFillStyle.None Then
            If hasLineageTopology Then
                Dim fillPoints = RemoveRepeatedClosingPoint(screenPoints)
                If fillPoints.Length >= 3 Then
                    Using fillBrush = CreateLineFillBrush(group)
                        If fillBrush IsNot Nothing Then g.FillPolygon(fillBrush, fillPoints, Drawing2D.FillMode.Winding)
                    End Using
                End If
            End If
        End If

        If group.LineType = LineStrokeStyle.None Then Return

        ' A zero colour falls back to the manager default; inactive groups get alpha 75.
        Dim baseColor = Color.FromArgb(If(group.ColorArgb <> 0, group.ColorArgb, lineMgr.DefaultLineColor))
        If Not group.Active Then baseColor = Color.FromArgb(75, CInt(baseColor.R), CInt(baseColor.G), CInt(baseColor.B))
        Dim width = Math.Max(1.0F, CSng(group.LineWidth))

        Using pen As New Pen(baseColor, width)
            ConfigureLinePen(pen, group.LineType)

            ' DrawLines draws the whole polyline with proper joins at the vertices, which separate
            ' DrawLine calls would not produce.
            If hasLineageTopology AndAlso screenPoints.Length >= 2 Then
                g.DrawLines(pen, screenPoints)
                Return
            End If

            For Each segment In lineMgr.GetSegmentsOfGroup(groupIndex)
                g.DrawLine(pen, WorldToScreen(segment.StartPoint), WorldToScreen(segment.EndPoint))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Draws the points of one group as filled circles whose size and label come from PointDisplay,
    ''' with an optional Arial label to the right. Brushes are cached per final ARGB for this call,
    ''' and the font and brushes are disposed in Finally.
    ''' </summary>
    Private Sub DrawPointGroup(g As Graphics, pointsManager As PointsManager, groupIndex As Integer)
        If pointsManager Is Nothing OrElse
                groupIndex < 0 OrElse
                groupIndex >= pointsManager.Groups.Count Then Return

        Dim group = pointsManager.Groups(groupIndex)
        If group.Deleted OrElse Not group.Visible OrElse group.Count = 0 Then Return

        Dim assayFieldIndex = PointDisplay.FieldIndex(group)
        Dim pointCounter = 0
        Dim brushes As New Dictionary(Of Integer, SolidBrush)
        Dim labelFont As Font = Nothing
        If group.LabelMode <> PointLabelMode.None Then
            ' Label size is in pixels, clamped to 6..48.
            labelFont = New Font("Arial", CSng(Clamp(group.LabelFontSize, 6.0, 48.0)), FontStyle.Regular, GraphicsUnit.Pixel)
        End If

        Try
            For Each pt In pointsManager.GetPointsOfGroup(groupIndex)
                Dim scr = WorldToScreen(pt.Position)
                Dim radioPantalla = CSng(PointDisplay.Size(group, PointDisplay.Value(pt, assayFieldIndex)))
                Dim labelText = PointDisplay.Label(group, pt, pointCounter, assayFieldIndex)
                ' The counter advances for every point, including ones skipped below, so numbered
                ' labels stay tied to each point's position in the group.
                pointCounter += 1

                ' Points whose projection is not finite cannot be placed and are skipped.
                If Not IsFinite(scr.X) OrElse
                        Not IsFinite(scr.Y) Then Continue For

                Dim rec As New RectangleF(scr.X - radioPantalla / 2.0F,
                              scr.Y - radioPantalla / 2.0F,
                              radioPantalla,
                              radioPantalla)

                ' Culling
                If Not g.VisibleClipBounds.IntersectsWith(rec) AndAlso
                       labelText.Length = 0 Then Continue For

                ' A point's own colour is used when the group does not force its colour and the
                ' point has a colour or the group names a colour legend; otherwise the group
                ' colour, or the manager default when that is zero.
                Dim argb = If(Not group.UseGroupColor AndAlso
                              (pt.ColorArgb <> 0 OrElse
                               Not String.IsNullOrEmpty(group.ColorLegendName)),
                              pt.ColorArgb,
                              If(group.ColorArgb <> 0,
                                 group.ColorArgb,
                                 pointsManager.DefaultColor))

                argb = UnitActivityAppearance.Apply(argb, pt.Active)
                If Not group.Active Then
                    Dim c0 As Color = Color.FromArgb(argb)
                    ' An inactive group keeps 30% of the alpha after the per-point activity
                    ' styling.
                    argb = Color.FromArgb(CInt(c0.A * 0.3R), c0).ToArgb()
                End If

                Dim br As SolidBrush = Nothing
                If Not brushes.TryGetValue(argb, br) Then
                    br = New SolidBrush(Color.FromArgb(argb))
                    brushes.Add(argb, br)
                End If

                g.FillEllipse(br, rec)
                If labelText.Length > 0 Then
                    ' The label starts 3 px right of the circle edge and is raised by half the
                    ' font size so it is roughly centred vertically.
                    g.DrawString(labelText,
                                 labelFont,
                                 br,
                                 scr.X + radioPantalla / 2.0F + 3.0F,
                                 scr.Y - CSng(group.LabelFontSize) / 2.0F)
                End If
            Next
        Finally
            If labelFont IsNot Nothing Then labelFont.Dispose()
            For Each br In brushes.Values
                br.Dispose()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Draws one surface group as wireframe segments. Nothing is drawn when the group is hidden,
    ''' deleted, empty, not flagged for rendering, or its line type is None.
    ''' </summary>
    Private Sub DrawSurfaceGroup(g As Graphics, surfaceManager As SurfaceManager, groupIndex As Integer)
        If surfaceManager Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= surfaceManager.Groups.Count Then Return

        Dim group As SurfaceGroup = surfaceManager.Groups(groupIndex)
        If group Is Nothing OrElse group.Deleted OrElse Not group.Visible OrElse Not group.RenderFlag OrElse group.Count <= 0 OrElse group.LineType = LineStrokeStyle.None Then Return

        Dim baseColor As Color = Color.FromArgb(If(group.ColorArgb <> 0, group.ColorArgb, surfaceManager.DefaultColor))
        If Not group.Active Then
            baseColor = Color.FromArgb(75, CInt(baseColor.R), CInt(baseColor.G), CInt(baseColor.B))
        End If

        Dim width = Math.Max(1.0F, CSng(group.LineWidth))
        Using pen As New Pen(baseColor, width)
            ConfigureLinePen(pen, CInt(group.LineType))

            Dim clipBounds = g.VisibleClipBounds
            ' The clip is inflated by twice the pen width plus 2 px so thick lines just outside
            ' the edge are still drawn.
            clipBounds.Inflate(width * 2.0F + 2.0F, width * 2.0F + 2.0F)

            For Each segment In surfaceManager.GetSegmentsOfGroup(groupIndex)
                Dim a = WorldToScreen(segment.StartPoint)
                Dim b = WorldToScreen(segment.EndPoint)

                If Math.Max(a.X, b.X) < clipBounds.Left OrElse
                   Math.Min(a.X, b.X) > clipBounds.Right OrElse
                   Math.Max(a.Y, b.Y) < clipBounds.Top OrElse
                   Math.Min(a.Y, b.Y) > clipBounds.Bottom Then
                    Continue For
                End If

                g.DrawLine(pen, a, b)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Draws the raster images of one group, in plan (XY) view only. The visible clip is converted
    ''' to a world rectangle, each image's cached window is fetched at clip resolution, and the
    ''' bitmap is mapped onto the screen through three corner points, so rotated or skewed rasters
    ''' keep their shape.
    ''' </summary>
    Private Sub DrawRasterGroup(g As Graphics,
                                rasMgr As RasterImageManager,
                                gi As Integer)

        If rasMgr Is Nothing Then Return
        If _proyecto Is Nothing Then Return
        If RenderView Is Nothing Then Return
        If RenderView.TipoVista <> TipoVista.XY Then Return

        If gi < 0 OrElse gi >= rasMgr.Groups.Count Then Return

        Dim grp = rasMgr.Groups(gi)
        If grp.Deleted OrElse Not grp.Visible OrElse grp.Count <= 0 Then Return

        Dim clip = g.VisibleClipBounds

        ' True means the clip has no area and there is nothing to draw.
        Dim viewArea = (clip.Width <= 0.0F OrElse clip.Height <= 0.0F)
        If viewArea Then Return

        ' All four corners are converted because mirroring can swap them; min and max give the
        ' world rectangle regardless of side.
        Dim p0 = ScreenToWorld(New PointF(clip.Left, clip.Top))
        Dim p1 = ScreenToWorld(New PointF(clip.Right, clip.Top))
        Dim p2 = ScreenToWorld(New PointF(clip.Left, clip.Bottom))
        Dim p3 = ScreenToWorld(New PointF(clip.Right, clip.Bottom))

        Dim viewMinX = Math.Min(Math.Min(p0.X, p1.X), Math.Min(p2.X, p3.X))
        Dim viewMaxX = Math.Max(Math.Max(p0.X, p1.X), Math.Max(p2.X, p3.X))
        Dim viewMinY = Math.Min(Math.Min(p0.Y, p1.Y), Math.Min(p2.Y, p3.Y))
        Dim viewMaxY = Math.Max(Math.Max(p0.Y, p1.Y), Math.Max(p2.Y, p3.Y))

        If viewMaxX <= viewMinX OrElse viewMaxY <= viewMinY Then Return

        Dim targetW = Math.Max(1, CInt(Math.Ceiling(clip.Width)))
        Dim targetH = Math.Max(1, CInt(Math.Ceiling(clip.Height)))
        ' Images are stored contiguously from StartIndex; indices outside the image list are
        ' skipped.
        Dim endIndex = grp.StartIndex + grp.Count - 1

        For i = grp.StartIndex To endIndex
            If i < 0 OrElse i >= rasMgr.Images.Count Then Continue For

            Dim img = rasMgr.Images(i)
            If img Is Nothing OrElse Not img.Visible Then Continue For
            If String.IsNullOrWhiteSpace(img.FilePath) Then Continue For
            ' Missing files are skipped before any cache lookup or read.
            If Not IO.File.Exists(img.FilePath) Then Continue For

            Dim renderResult = GetRasterRenderResult(
            img,
            viewMinX,
            viewMinY,
            viewMaxX,
            viewMaxY,
            targetW,
            targetH)

            If renderResult Is Nothing OrElse renderResult.Bitmap Is Nothing Then Continue For

            Dim bmp = renderResult.Bitmap
            If bmp Is Nothing Then Continue For

            Dim tl = WorldToScreen(renderResult.WorldTopLeft)
            Dim tr = WorldToScreen(renderResult.WorldTopRight)
            Dim bl = WorldToScreen(renderResult.WorldBottomLeft)

            ' DrawImage with three points maps the bitmap's top-left, top-right and bottom-left
            ' corners; GDI+ infers the fourth, giving a parallelogram.
            Dim dest() As PointF = {tl, tr, bl}

            ' Example: image opacity 0.8, group opacity 0.5 and an inactive group give 0.8 x 0.5 x
            ' 0.3 = 0.12.
            Dim alpha As Double = Math.Max(0.0R, Math.Min(1.0R, img.Opacity))
            alpha *= Math.Max(0.0R, Math.Min(1.0R, grp.Opacity))
            If Not grp.Active Then alpha *= 0.3R

            ' Below 0.999 the alpha is applied through a colour matrix; otherwise the image is
            ' drawn directly, avoiding the attributes overhead.
            If alpha < 0.999R Then

                Dim cm As New System.Drawing.Imaging.ColorMatrix()
                cm.Matrix33 = CSng(alpha)

                Using ia As New System.Drawing.Imaging.ImageAttributes()
                    ia.SetColorMatrix(cm)

                    g.DrawImage(
                    bmp,
                    dest,
                    New Rectangle(0, 0, bmp.Width, bmp.Height),
                    GraphicsUnit.Pixel,
                    ia)
                End Using

            Else

                g.DrawImage(
                bmp,
                dest,
                New Rectangle(0, 0, bmp.Width, bmp.Height),
                GraphicsUnit.Pixel)

            End If


        Next

    End Sub

    ''' <summary>
    ''' Releases both caches: the natural textures and every raster bitmap, then empties the raster
    ''' dictionary and restarts the use counter.
    ''' </summary>
    Public Sub ClearRasterCache()
        ClearNaturalTextureCache()
        For Each entry In _rasterCache.Values
            If entry IsNot Nothing AndAlso entry.Result IsNot Nothing AndAlso entry.Result.Bitmap IsNot Nothing Then
                entry.Result.Bitmap.Dispose()
                entry.Result.Bitmap = Nothing
            End If
        Next
        _rasterCache.Clear()
        _rasterCacheUseCounter = 0
    End Sub

    '------------------------------------- Panel de rejilla
    Private Sub DibujarRejilla(g As Graphics, clientRect As Rectangle)
        ' Draws the grid of the current view when it has GridSettings. The pen, label brush and
        ' font are created here and disposed after the per-view drawer returns; views other than
        ' XY, XZ and YZ get no grid.
        Dim vista As ViewState = RenderView
        Dim grid As GridSettings = vista.Grid
        If grid Is Nothing Then Return

        Dim colorGrid As Color = Color.FromArgb(grid.LineColor)
        Using pen As New Pen(colorGrid, grid.LineWidth)
            pen.DashStyle = grid.LineDashStyle

            Dim labelBrush As Brush = Nothing
            Dim labelFont As Font = Nothing
            If grid.ShowLabels Then
                labelBrush = New SolidBrush(Color.FromArgb(grid.LabelColor))
                labelFont = New Font(grid.LabelFontName, grid.LabelFontSize, FontStyle.Regular)
            End If

            Select Case vista.TipoVista
                Case TipoVista.XY
                    DibujarRejillaXY(g, vista, grid, pen, labelFont, labelBrush)
                Case TipoVista.XZ
                    DibujarRejillaXZ(g, vista, grid, pen, labelFont, labelBrush)
                Case TipoVista.YZ
                    DibujarRejillaYZ(g, vista, grid, pen, labelFont, labelBrush)
            End Select

            If labelFont IsNot Nothing Then labelFont.Dispose()
            If labelBrush IsNot Nothing Then labelBrush.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Inverse of WorldToScreen for the three 2D views: undoes offset and zoom, flips the vertical
    ''' back, un-mirrors the horizontal for the opposite side and adds the origin. The off-plane
    ''' coordinate is 0. Example with origin (100,200), zoom 2, offset (400,300): screen (420,320)
    ''' gives world (110,190).
    ''' </summary>
    Private Function ScreenToWorld(p As PointF) As Point3D
        Dim v = RenderView
        Dim wx = (p.X - v.OffsetX) / v.Zoom
        Dim wy = -(p.Y - v.OffsetY) / v.Zoom

        Dim result As New Point3D()

        Select Case v.TipoVista
            Case TipoVista.XY
                ' aplicar lado
                If v.Lado = LadoVista.Inferior Then
                    wx = -wx
                End If
                result.X = wx + v.OrigenX
                result.Y = wy + v.OrigenY
                result.Z = 0.0R


            Case TipoVista.XZ
                If v.Lado = LadoVista.Norte Then
                    wx = -wx
                End If
                result.X = wx + v.OrigenX
                result.Z = wy + v.OrigenY
                result.Y = 0.0R


            Case TipoVista.YZ
                If v.Lado = LadoVista.Oeste Then
                    wx = -wx
                End If
                result.Y = wx + v.OrigenX
                result.Z = wy + v.OrigenY
                result.X = 0.0R

        End Select

        Return result
    End Function

    ''' <summary>
    ''' Draws the XZ grid. The world X and Z range visible in the clip is found from its four
    ''' corners, lines are drawn at every multiple of each axis step across that range, and labels
    ''' appear at the top and bottom for X and at the left and right for Z.
    ''' </summary>
    Private Sub DibujarRejillaXZ(g As Graphics, vista As ViewState, grid As GridSettings, pen As Pen, labelFont As Font, labelBrush As Brush)
        Dim w = CInt(g.VisibleClipBounds.Width)
        Dim h = CInt(g.VisibleClipBounds.Height)
        Dim topLeft = ScreenToWorld(New PointF(0, 0))
        Dim topRight = ScreenToWorld(New PointF(w, 0))
        Dim bottomLeft = ScreenToWorld(New PointF(0, h))
        Dim bottomRight = ScreenToWorld(New PointF(w, h))

        Dim worldMinX = Math.Min(Math.Min(topLeft.X, topRight.X), Math.Min(bottomLeft.X, bottomRight.X))
        Dim worldMaxX = Math.Max(Math.Max(topLeft.X, topRight.X), Math.Max(bottomLeft.X, bottomRight.X))
        Dim worldMinZ = Math.Min(Math.Min(topLeft.Z, topRight.Z), Math.Min(bottomLeft.Z, bottomRight.Z))
        Dim worldMaxZ = Math.Max(Math.Max(topLeft.Z, topRight.Z), Math.Max(bottomLeft.Z, bottomRight.Z))
        If worldMaxX <= worldMinX OrElse worldMaxZ <= worldMinZ Then Return

        Dim clip = g.VisibleClipBounds
        Dim labelBottom = clip.Bottom - 2.0F
        Dim labelTop = clip.Top + 2.0F

        If grid.X.Visible AndAlso grid.X.Step > 0 Then
            ' Floor and ceiling snap the range outward to whole steps; step 50 over X 123..377
            ' gives lines from 100 to 400.
            Dim xStart = Math.Floor(worldMinX / grid.X.Step) * grid.X.Step
            Dim xEnd = Math.Ceiling(worldMaxX / grid.X.Step) * grid.X.Step

            For Each x As Double In GridSettings.LineCoordinates(xStart, xEnd, grid.X.Step)
                ' Líneas verticales (recta perpendicular a X)
                Dim pInicio = New Point3D(x, 0, worldMinZ)
                Dim pFin = New Point3D(x, 0, worldMaxZ)
                Dim screenStart = WorldToScreen(pInicio)
                Dim screenEnd = WorldToScreen(pFin)
                g.DrawLine(pen, screenStart, screenEnd)

                ' Dibujar etiquetas en el eje X
                If grid.ShowLabels AndAlso labelFont IsNot Nothing AndAlso labelBrush IsNot Nothing Then
                    ' Labels show up to two decimals in the current culture.
                    Dim label = x.ToString("0.##")
                    Dim labelSize = g.MeasureString(label, labelFont)
                    Dim pCentro = New Point3D(x, 0, (worldMinZ + worldMaxZ) / 2)
                    Dim screenCenter = WorldToScreen(pCentro)

                    ' Inferior: centrada en screenCenter.X, por debajo del punto final
                    Dim xLabelBot = screenCenter.X - labelSize.Height * 0.9F
                    ' Save and Restore confine the translation and rotation to this label, leaving
                    ' the transform used for later drawing untouched.
                    Dim gst = g.Save()
                    g.TranslateTransform(xLabelBot, labelBottom)
                    ' After a -90 degree rotation the text runs upward from its origin, so the
                    ' bottom label rises from just above the clip's lower edge.
                    g.RotateTransform(-90.0F)
                    g.DrawString(label, labelFont, labelBrush, 0.0F, 0.0F)
                    g.Restore(gst)

                    ' Superior: centrada en screenCenter.X, por encima del punto final
                    Dim xLabelTop = labelTop + labelSize.Width + 2.0F
                    ' The top label's origin is moved down by the label width, so the
                    ' upward-running text ends 2 px below the clip's top.
                    Dim gstT = g.Save()
                    g.TranslateTransform(xLabelBot, xLabelTop) ' altura ligeramente mayor
                    g.RotateTransform(-90.0F)
                    g.DrawString(label, labelFont, labelBrush, 0.0F, 0.0F)
                    g.Restore(gstT)
                End If
            Next
        End If

        If grid.Z.Visible AndAlso grid.Z.Step > 0 Then
            Dim zStart = Math.Floor(worldMinZ / grid.Z.Step) * grid.Z.Step
            Dim zEnd = Math.Ceiling(worldMaxZ / grid.Z.Step) * grid.Z.Step
            For Each z As Double In GridSettings.LineCoordinates(zStart, zEnd, grid.Z.Step)
                ' Líneas horizontales (recta perpendicular a Z)
                Dim pWorldLeft = New Point3D(worldMinX, 0, z)
                Dim pWorldRight = New Point3D(worldMaxX, 0, z)
                Dim screenLeft = WorldToScreen(pWorldLeft)
                Dim screenRight = WorldToScreen(pWorldRight)
                g.DrawLine(pen, screenLeft, screenRight)

                ' --- Dibujar etiqueta en el eje Z  ---
                If grid.ShowLabels AndAlso labelFont IsNot Nothing AndAlso labelBrush IsNot Nothing Then
                    Dim label = z.ToString("0.##")
                    Dim labelSize = g.MeasureString(label, labelFont)

                    Dim pWorldLabel = New Point3D(worldMinX, 0, z)

                    Dim screenLabel = WorldToScreen(pWorldLabel)
                    ' Z labels are raised by 0.9 of their height so they sit just above their
                    ' line.
                    screenLabel.Y = screenLabel.Y - labelSize.Height * 0.9F
                    g.DrawString(label, labelFont, labelBrush, screenLabel)

                    ' --- Etiqueta en el lado opuesto ---
                    Dim pWorldOppositeLabel = New Point3D(worldMaxX, 0, z)

                    Dim screenOppositeLabel = WorldToScreen(pWorldOppositeLabel)
                    screenOppositeLabel.Y = screenOppositeLabel.Y - labelSize.Height * 0.9F
                    ' The right-edge label is shifted left by its own width so it ends at the view
                    ' edge instead of past it.
                    screenOppositeLabel.X = screenOppositeLabel.X - labelSize.Width
                    g.DrawString(label, labelFont, labelBrush, screenOppositeLabel)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Draws the YZ grid the same way as the XZ grid, with world Y on the horizontal axis: rotated
    ''' Y labels top and bottom, and Z labels at both ends of each horizontal line.
    ''' </summary>
    Private Sub DibujarRejillaYZ(g As Graphics, vista As ViewState, grid As GridSettings, pen As Pen, labelFont As Font, labelBrush As Brush)
        Dim w = CInt(g.VisibleClipBounds.Width)
        Dim h = CInt(g.VisibleClipBounds.Height)

        Dim topLeft As Point3D = ScreenToWorld(New PointF(0, 0))
        Dim topRight As Point3D = ScreenToWorld(New PointF(w, 0))
        Dim bottomLeft As Point3D = ScreenToWorld(New PointF(0, h))
        Dim bottomRight As Point3D = ScreenToWorld(New PointF(w, h))

        Dim worldMinY = Math.Min(Math.Min(topLeft.Y, topRight.Y), Math.Min(bottomLeft.Y, bottomRight.Y))
        Dim worldMaxY = Math.Max(Math.Max(topLeft.Y, topRight.Y), Math.Max(bottomLeft.Y, bottomRight.Y))

        Dim worldMinZ = Math.Min(Math.Min(topLeft.Z, topRight.Z), Math.Min(bottomLeft.Z, bottomRight.Z))
        Dim worldMaxZ = Math.Max(Math.Max(topLeft.Z, topRight.Z), Math.Max(bottomLeft.Z, bottomRight.Z))

        If worldMaxY <= worldMinY OrElse worldMaxZ <= worldMinZ Then Return

        Dim clip = g.VisibleClipBounds
        Dim labelBottom = clip.Bottom - 2.0F
        Dim labelTop = clip.Top + 2.0F

        If grid.Y.Visible AndAlso grid.Y.Step > 0 Then
            Dim yStart = Math.Floor(worldMinY / grid.Y.Step) * grid.Y.Step
            Dim yEnd = Math.Ceiling(worldMaxY / grid.Y.Step) * grid.Y.Step
            ' Y lines run vertically from the lowest to the highest visible Z, one per step
            ' multiple.
            For Each y As Double In GridSettings.LineCoordinates(yStart, yEnd, grid.Y.Step)

                Dim pInicio = New Point3D(0, y, worldMinZ)
                Dim pFin = New Point3D(0, y, worldMaxZ)

                Dim screenStart = WorldToScreen(pInicio)
                Dim screenEnd = WorldToScreen(pFin)

                g.DrawLine(pen, screenStart, screenEnd)

                ' Dibujar etiquetas en el eje Y
                If grid.ShowLabels AndAlso labelFont IsNot Nothing AndAlso labelBrush IsNot Nothing Then
                    Dim label = y.ToString("0.##")
                    Dim labelSize = g.MeasureString(label, labelFont)
                    Dim pCentro = New Point3D(0, y, (worldMinZ + worldMaxZ) / 2)
                    Dim screenCenter = WorldToScreen(pCentro)

                    ' Inferior: centrada en screenCenter.X, por debajo del punto final
                    Dim xLabelBot = screenCenter.X - labelSize.Height * 0.9F
                    Dim gst = g.Save()
                    g.TranslateTransform(xLabelBot, labelBottom)
                    g.RotateTransform(-90.0F)
                    g.DrawString(label, labelFont, labelBrush, 0.0F, 0.0F)
                    g.Restore(gst)

                    ' Superior: centrada en screenCenter.X, por encima del punto final
                    Dim xLabelTop = labelTop + labelSize.Width + 2.0F
                    Dim gstT = g.Save()
                    g.TranslateTransform(xLabelBot, xLabelTop) ' altura ligeramente mayor
                    g.RotateTransform(-90.0F)
                    g.DrawString(label, labelFont, labelBrush, 0.0F, 0.0F)
                    g.Restore(gstT)
                End If
            Next
        End If

        If grid.Z.Visible AndAlso grid.Z.Step > 0 Then
            Dim zStart = Math.Floor(worldMinZ / grid.Z.Step) * grid.Z.Step
            Dim zEnd = Math.Ceiling(worldMaxZ / grid.Z.Step) * grid.Z.Step
            ' Z lines run horizontally across the visible Y range.
            For Each z As Double In GridSettings.LineCoordinates(zStart, zEnd, grid.Z.Step)

                Dim pWorldLeft = New Point3D(0, worldMinY, z)
                Dim pWorldRight = New Point3D(0, worldMaxY, z)

                Dim screenLeft = WorldToScreen(pWorldLeft)
                Dim screenRight = WorldToScreen(pWorldRight)

                g.DrawLine(pen, screenLeft, screenRight)

                ' --- Dibujar etiqueta en el eje Z ---
                If grid.ShowLabels AndAlso labelFont IsNot Nothing AndAlso labelBrush IsNot Nothing Then
                    Dim label = z.ToString("0.##")
                    Dim labelSize = g.MeasureString(label, labelFont)

                    Dim pWorldLabel = New Point3D(0, worldMinY, z)
                    Dim screenLabel = WorldToScreen(pWorldLabel)
                    screenLabel.Y = screenLabel.Y - labelSize.Height * 0.9F
                    g.DrawString(label, labelFont, labelBrush, screenLabel)

                    ' --- Etiqueta en el lado opuesto ---
                    Dim pWorldLabelOpposite = New Point3D(0, worldMaxY, z)
                    Dim screenLabelOpposite = WorldToScreen(pWorldLabelOpposite)
                    screenLabelOpposite.Y = screenLabelOpposite.Y - labelSize.Height * 0.9F
                    screenLabelOpposite.X = screenLabelOpposite.X - labelSize.Width
                    g.DrawString(label, labelFont, labelBrush, screenLabelOpposite)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws the plan-view grid: vertical lines at multiples of the X step with rotated labels top
    ''' and bottom, and horizontal lines at multiples of the Y step with labels at the left and
    ''' right ends.
    ''' </summary>
    Private Sub DibujarRejillaXY(g As Graphics, vista As ViewState, grid As GridSettings, pen As Pen, labelFont As Font, labelBrush As Brush)

        Dim w = CInt(g.VisibleClipBounds.Width)
        Dim h = CInt(g.VisibleClipBounds.Height)

        Dim topLeft As Point3D = ScreenToWorld(New PointF(0, 0))
        Dim topRight As Point3D = ScreenToWorld(New PointF(w, 0))
        Dim bottomLeft As Point3D = ScreenToWorld(New PointF(0, h))
        Dim bottomRight As Point3D = ScreenToWorld(New PointF(w, h))

        Dim worldMinX = Math.Min(Math.Min(topLeft.X, topRight.X), Math.Min(bottomLeft.X, bottomRight.X))
        Dim worldMaxX = Math.Max(Math.Max(topLeft.X, topRight.X), Math.Max(bottomLeft.X, bottomRight.X))

        Dim worldMinY = Math.Min(Math.Min(topLeft.Y, topRight.Y), Math.Min(bottomLeft.Y, bottomRight.Y))
        Dim worldMaxY = Math.Max(Math.Max(topLeft.Y, topRight.Y), Math.Max(bottomLeft.Y, bottomRight.Y))

        If worldMaxX <= worldMinX OrElse worldMaxY <= worldMinY Then Return

        If grid.X.Visible AndAlso grid.X.Step > 0 Then
            Dim xStart = Math.Floor(worldMinX / grid.X.Step) * grid.X.Step
            Dim xEnd = Math.Ceiling(worldMaxX / grid.X.Step) * grid.X.Step

            ' The clip and label edges are only needed for the rotated X labels, so they are
            ' computed inside this branch.
            Dim clip = g.VisibleClipBounds
            Dim labelBottom = clip.Bottom - 2.0F
            Dim labelTop = clip.Top + 2.0F

            For Each x As Double In GridSettings.LineCoordinates(xStart, xEnd, grid.X.Step)

                Dim pInicio = New Point3D(x, worldMinY, 0)
                Dim pFin = New Point3D(x, worldMaxY, 0)

                Dim screenStart = WorldToScreen(pInicio)
                Dim screenEnd = WorldToScreen(pFin)

                g.DrawLine(pen, screenStart, screenEnd)

                ' Dibujar etiquetas en el eje X
                If grid.ShowLabels AndAlso labelFont IsNot Nothing AndAlso labelBrush IsNot Nothing Then
                    Dim label = x.ToString("0.##")
                    Dim labelSize = g.MeasureString(label, labelFont)
                    Dim pCentro = New Point3D(x, (worldMinY + worldMaxY) / 2, 0)
                    Dim screenCenter = WorldToScreen(pCentro)

                    ' Inferior: centrada en screenCenter.X, por debajo del punto final
                    Dim xLabelBot = screenCenter.X - labelSize.Height * 0.9F
                    Dim gst = g.Save()
                    g.TranslateTransform(xLabelBot, labelBottom)
                    g.RotateTransform(-90.0F)
                    g.DrawString(label, labelFont, labelBrush, 0.0F, 0.0F)
                    g.Restore(gst)

                    ' Superior: centrada en screenCenter.X, por encima del punto final
                    Dim xLabelTop = labelTop + labelSize.Width + 2.0F
                    Dim gstT = g.Save()
                    g.TranslateTransform(xLabelBot, xLabelTop) ' altura ligeramente mayor
                    g.RotateTransform(-90.0F)
                    g.DrawString(label, labelFont, labelBrush, 0.0F, 0.0F)
                    g.Restore(gstT)
                End If
            Next
        End If

        If grid.Y.Visible AndAlso grid.Y.Step > 0 Then
            Dim yStart = Math.Floor(worldMinY / grid.Y.Step) * grid.Y.Step
            Dim yEnd = Math.Ceiling(worldMaxY / grid.Y.Step) * grid.Y.Step

            ' Y lines span the visible X range; their labels sit just above the line at each end.
            For Each y As Double In GridSettings.LineCoordinates(yStart, yEnd, grid.Y.Step)

                Dim pWorldLeft = New Point3D(worldMinX, y, 0)
                Dim pWorldRight = New Point3D(worldMaxX, y, 0)

                Dim screenLeft = WorldToScreen(pWorldLeft)
                Dim screenRight = WorldToScreen(pWorldRight)

                g.DrawLine(pen, screenLeft, screenRight)

                ' --- Dibujar etiqueta en el eje Y ---
                If grid.ShowLabels AndAlso labelFont IsNot Nothing AndAlso labelBrush IsNot Nothing Then
                    Dim label = y.ToString("0.##")
                    Dim labelSize = g.MeasureString(label, labelFont)

                    Dim pWorldLabel = New Point3D(worldMinX, y, 0)
                    Dim screenLabel = WorldToScreen(pWorldLabel)
                    screenLabel.Y = screenLabel.Y - labelSize.Height * 0.9F
                    g.DrawString(label, labelFont, labelBrush, screenLabel)

                    ' --- Etiqueta en el lado opuesto ---
                    Dim pWorldOppositeLabel = New Point3D(worldMaxX, y, 0)
                    Dim screenOppositeLabel = WorldToScreen(pWorldOppositeLabel)
                    screenOppositeLabel.Y = screenOppositeLabel.Y - labelSize.Height * 0.9F
                    screenOppositeLabel.X = screenOppositeLabel.X - labelSize.Width
                    g.DrawString(label, labelFont, labelBrush, screenOppositeLabel)
                End If
            Next
        End If


    End Sub


End Class
