Imports System.Drawing.Imaging
Imports System.IO
Imports RMFreeCore.Localization

''' <summary>
''' Hoja de impresion (papel 2D).
''' Puede crearse desde la vista 2D de un proyecto o desde un layout de paneles
''' (vectoriales o imágenes en perspectiva).
''' Pinta el dibujo a escala fija, con rejilla opcional y cajetín o pie con la escala.
''' </summary>
Public NotInheritable Class TechnicalPrintPage
    Implements IDisposable

    ''' <summary>
    ''' Nothing for single-view pages; every member branches on this. _project and _view are set
    ''' only for single pages.
    ''' </summary>
    Private ReadOnly _panels As TechnicalPrintPanel()
    ''' <summary>
    ''' Only the ratio to the sheet matters. Panel bounds may go past it by 1 unit.
    ''' </summary>
    Private ReadOnly _layoutSize As SizeF ' Tamaño del layout antes de ajustarlo a la hoja
    ''' <summary>
    ''' 96 DPI units per millimetre, about 3.7795.
    ''' </summary>
    Public Const UnitsPerMm As Double = 96 / 25.4
    Private ReadOnly _project As ProyectoGeom

    ''' <summary>
    ''' This is a clone, so later camera changes in the program do not move the printed view.
    ''' </summary>
    Private ReadOnly _view As ViewState

    ' Centro del mundo visible en la cámara actual
    Private ReadOnly _centerU, _centerV As Double

    ' Ancho y alto del mundo visible, en metros
    Private _VisibleWidth, _VisibleHeight As Double

    ''' <summary>Crea la hoja con su layout de paneles <paramref name="panels"/>. <paramref name="layoutSize"/> es el tamaño
    ''' del layout a partir del que se ajusta a la hoja</summary>
    Public Sub New(layoutSize As SizeF, panels As IEnumerable(Of TechnicalPrintPanel))
        ' This page takes ownership of the panels and disposes them.
        _panels = panels.ToArray()
        _layoutSize = layoutSize
        ' Needs at least one panel and a finite, positive layout size.
        If _panels.Length = 0 OrElse Not IsFinite(layoutSize.Width) OrElse Not IsFinite(layoutSize.Height) _
                OrElse layoutSize.Width <= 0 OrElse layoutSize.Height <= 0 Then
            Throw New ArgumentException("Layout")
        End If

        For Each panel In _panels
            Dim bounds = panel.Bounds
            ' Every panel must lie inside the layout. A 1-unit tolerance absorbs rounding at
            ' the right and bottom edges.
            If Not IsFinite(bounds.X) OrElse Not IsFinite(bounds.Y) OrElse Not IsFinite(bounds.Width) OrElse
                    Not IsFinite(bounds.Height) OrElse bounds.Width <= 0 OrElse bounds.Height <= 0 OrElse
                    bounds.Left < 0 OrElse bounds.Top < 0 OrElse bounds.Right > layoutSize.Width + 1 OrElse bounds.Bottom > layoutSize.Height + 1 Then
                Throw New ArgumentException("Layout")
            End If
        Next

        ' Each axis takes its own maximum, so width and height may come from different panels.
        _VisibleWidth = _panels.Max(Function(p) p.VisibleWidth)
        _VisibleHeight = _panels.Max(Function(p) p.VisibleHeight)
    End Sub

    ''' <summary>Numero de paneles; 1 si es una pagina simple.</summary>
    Public ReadOnly Property PanelCount As Integer
        Get
            Return If(_panels IsNot Nothing, _panels.Length, 1)
        End Get
    End Property

    ''' <summary>True si algun panel es axonométrico.</summary>
    Public ReadOnly Property HasPerspectivePanels As Boolean
        Get
            Return _panels IsNot Nothing AndAlso _panels.Any(Function(p) p.Perspective)
        End Get
    End Property

    ''' <summary>Areas de cada panel (mismo orden que los paneles) dado el area utilizable
    ''' <paramref name="area"/> con la misma transformada con que se pintan.
    ''' Si es una página simple devuelve el area completa.</summary>
    Public Function PanelAreas(area As RectangleF) As RectangleF()
        If _panels Is Nothing Then Return {area}

        ' One uniform factor fits the layout and centres it. For example, a 200x100 layout in
        ' a 400x400 area gets factor 2, a 400x200 size and a 100-unit top gap.
        Dim scale = Math.Min(area.Width / _layoutSize.Width, area.Height / _layoutSize.Height)
        Dim left = area.Left + (area.Width - _layoutSize.Width * scale) / 2
        Dim top = area.Top + (area.Height - _layoutSize.Height * scale) / 2
        Return _panels.Select(Function(p) New RectangleF(left + p.Bounds.X * scale,
                                                         top + p.Bounds.Y * scale,
                                                         p.Bounds.Width * scale,
                                                         p.Bounds.Height * scale)).ToArray()
    End Function

    ''' <summary>Libera los recursos de los paneles.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A single page owns nothing here; the project is never disposed by this class.
        If _panels IsNot Nothing Then
            For Each panel In _panels
                panel.Dispose()
            Next
        End If
    End Sub

    ''' <summary>Indica el plano o planos</summary>
    Public ReadOnly Property Plane As String
        Get
            ' DrawGrid compares this text with "XY" and "YZ", so the enum names drive the grid
            ' labels.
            Return If(_panels IsNot Nothing, LocalizationService.T("TechnicalPrint", "MultipleViews", _panels.Length), _view.TipoVista.ToString())
        End Get
    End Property

    Public Sub New(project As ProyectoGeom, canvas As Size, Optional view As ViewState = Nothing)
        If project Is Nothing OrElse project.IsDisposed Then Throw New ArgumentException("Project")

        _project = project

        ' Si no se pasa una vista se usa la del proyecto.
        ' Clonamos la cámara porque tras crear la TechnicalPrintPage
        ' el programa sigue funcionando con su cámara original
        _view = If(view, project.Vista).Clonar()
        ' 3D views are rejected. Zoom is pixels per metre and must be finite and positive.
        If _view.TipoVista = TipoVista.D3 OrElse Not IsFinite(_view.Zoom) OrElse _view.Zoom <= 0 Then
            Throw New ArgumentException("View2D")
        End If

        ' Calculamos el mundo visible
        _centerU = _view.OrigenX + Direction * (canvas.Width / 2 - _view.OffsetX) / _view.Zoom
        _centerV = _view.OrigenY - (canvas.Height / 2 - _view.OffsetY) / _view.Zoom
        ' Max(1, ...) keeps an empty canvas from giving a zero visible size, which would make
        ' FitScale zero.
        _VisibleWidth = Math.Max(1, canvas.Width) / _view.Zoom
        _VisibleHeight = Math.Max(1, canvas.Height) / _view.Zoom
    End Sub

    ''' <summary>Ancho del mundo visible en esta extension de papel en Metros</summary>
    Public ReadOnly Property VisibleWidth As Double
        Get
            Return _VisibleWidth
        End Get
    End Property

    ''' <summary>Alto del mundo visible en esta extension de papel en Metros</summary>
    Public ReadOnly Property VisibleHeight As Double
        Get
            Return _VisibleHeight
        End Get
    End Property

    ''' <summary>Sentido del eje horizontal: -1 al mirar desde abajo, desde el norte o desde el oeste</summary>
    Private ReadOnly Property Direction As Double
        Get
            ' -1 for bottom, north and west views; the horizontal axis runs right to left.
            Return If(_view.TipoVista = TipoVista.XY AndAlso _view.Lado = LadoVista.Inferior OrElse
                      _view.TipoVista = TipoVista.XZ AndAlso _view.Lado = LadoVista.Norte OrElse
                      _view.TipoVista = TipoVista.YZ AndAlso _view.Lado = LadoVista.Oeste, -1, 1)
        End Get
    End Property

    ''' <summary>Devuelve el área de dibujo a usar en cada página. Si titleBlock es False se reserva
    ''' espacio abajo para el pie con la escala. Las dimensiones se dan en milimetros</summary>
    Public Shared Function DrawingArea(widthMm As Double, heightMm As Double, marginMm As Double, Optional titleBlock As Boolean = False) As RectangleF
        ' Without a title block, 12 mm is reserved below the area for the scale footer.
        Dim footer = If(titleBlock, 0, 12)

        ' The margins and footer must leave a positive drawing area.
        If Not IsFinite(widthMm) OrElse Not IsFinite(heightMm) OrElse Not IsFinite(marginMm) OrElse
                marginMm < 0 OrElse widthMm <= 2 * marginMm OrElse heightMm <= 2 * marginMm + footer Then
            Throw New ArgumentException("Paper")
        End If

        ' For example, A4 (210x297) with a 10 mm margin and no title block gives 190x265 mm,
        ' about 718.1x1001.6 units.
        Return New RectangleF(CSng(marginMm * UnitsPerMm), CSng(marginMm * UnitsPerMm),
                              CSng((widthMm - 2 * marginMm) * UnitsPerMm), CSng((heightMm - 2 * marginMm - footer) * UnitsPerMm))
    End Function

    ''' <summary>Escala mínima con la que el contenido cabe con su cámara actual en el area utilizable <paramref name="area"/>. Para páginas multipanel
    ''' es la mayor de las de los paneles</summary>
    Public Function FitScale(area As RectangleF) As Double
        If _panels IsNot Nothing Then
            Dim areas = PanelAreas(area)
            ' Scale is world metres per paper metre: 20 m across a 190 mm area needs about
            ' 105.3. The largest panel value is taken so every panel fits.
            Return _panels.Select(Function(panel, i) Math.Max(panel.VisibleWidth / (areas(i).Width / UnitsPerMm / 1000),
                                                              panel.VisibleHeight / (areas(i).Height / UnitsPerMm / 1000))).Max()
        Else
            Return Math.Max(VisibleWidth / (area.Width / UnitsPerMm / 1000),
                            VisibleHeight / (area.Height / UnitsPerMm / 1000))
        End If
    End Function

    ''' <summary>Genera la vista a utilizar en el renderer desde la actual en pantalla,
    ''' centrada en el area de dibujo y con el zoom de la escala indicada</summary>
    Public Function PageView(area As RectangleF, scale As Double, Optional offsetXmm As Double = 0, Optional offsetYmm As Double = 0) As ViewState
        ' Only single pages have one camera to derive a view from.
        If _panels IsNot Nothing Then Throw New InvalidOperationException("MultipleViews")

        If Not IsFinite(scale) OrElse scale <= 0 Then Throw New ArgumentException("Scale")
        If Not IsFinite(offsetXmm) OrElse Not IsFinite(offsetYmm) Then Throw New ArgumentException("Offset")

        Dim page = _view.Clonar()
        page.OrigenX = _centerU
        page.OrigenY = _centerV
        page.OffsetX = area.Width / 2 + offsetXmm * UnitsPerMm
        page.OffsetY = area.Height / 2 + offsetYmm * UnitsPerMm
        ' This equals UnitsPerMm * 1000 (units per paper metre). Divided by scale, it gives
        ' units per world metre: scale 100 gives a zoom of about 37.8.
        page.Zoom = 3779.5275590551187 / scale
        ' Desactivamos rejilla y ejes
        page.Grid = New GridSettings With {.ShowLabels = False}
        page.Grid.X.Visible = False
        page.Grid.Y.Visible = False
        page.Grid.Z.Visible = False

        Return page
    End Function

    ''' <summary>Paso de rejilla automático "bonito"</summary>
    Public Shared Function AutoGridStep(scale As Double) As Double
        ' The step is at least 25 mm on paper, rounded up to 1, 2 or 5 times a power of ten.
        ' Scale 100 gives a minimum of 2.5 m and a step of 5 m.
        Dim minStep = scale * 25 / 1000
        Dim magnitude = Math.Pow(10, Math.Floor(Math.Log10(minStep)))
        Return {1.0, 2.0, 5.0, 10.0}.First(Function(n) n * magnitude >= minStep) * magnitude
    End Function

    ''' <summary>Pinta la hoja en la escala indicada <paramref name="scale"/> en metros de mundo por metro de papel</summary>
    Public Sub Render(g As Graphics, widthMm As Double, heightMm As Double, marginMm As Double, scale As Double,
                      grid As Boolean, gridStep As Double, Optional titleBlock As PrintTitleBlock = Nothing,
                      Optional offsetXmm As Double = 0, Optional offsetYmm As Double = 0)
        ' The title block is used only when one is given and enabled; otherwise the scale
        ' footer is printed.
        Dim withTitleBlock = titleBlock IsNot Nothing AndAlso titleBlock.Enabled
        Dim area = DrawingArea(widthMm, heightMm, marginMm, withTitleBlock)

        If Not IsFinite(scale) OrElse scale <= 0 Then Throw New ArgumentException("Scale")
        If Not IsFinite(offsetXmm) OrElse Not IsFinite(offsetYmm) Then Throw New ArgumentException("Offset")

        ' Fills the whole sheet white, so printed or exported pages have no transparent
        ' background.
        g.FillRectangle(Brushes.White, 0, 0, CSng(widthMm * UnitsPerMm), CSng(heightMm * UnitsPerMm))

        If _panels Is Nothing Then
            RenderDrawing(g, area, scale, grid, gridStep, offsetXmm, offsetYmm)
        Else
            Dim areas = PanelAreas(area)
            For i = 0 To _panels.Length - 1
                _panels(i).Render(g, areas(i), scale, grid, gridStep, offsetXmm, offsetYmm)
            Next
        End If

        ' The frame and footer are drawn after the content, so they stay on top.
        Using borderPen As New Pen(Color.Black, 0.7F), labelFont As New Font("Arial", 9.0F), textBrush As New SolidBrush(Color.Black)
            g.DrawRectangle(borderPen, area.X, area.Y, area.Width, area.Height)

            If withTitleBlock Then
                titleBlock.Draw(g, titleBlock.Bounds(area), scale)
            Else
                Dim scaleText = LocalizationService.T("TechnicalPrint", "Footer", scale.ToString("0.######", System.Globalization.CultureInfo.CurrentCulture))
                ' Sits 8 units below the area, inside the reserved 12 mm.
                g.DrawString(scaleText, labelFont, textBrush, area.Left, area.Bottom + 8)
            End If
        End Using
    End Sub

    Friend Sub RenderDrawing(g As Graphics, area As RectangleF, scale As Double, grid As Boolean, gridStep As Double,
                             offsetXmm As Double, offsetYmm As Double)
        ' Only reached for single pages; panels call this on their own single page.
        If _project.IsDisposed Then Throw New InvalidOperationException("Project")

        Dim view = PageView(area, scale, offsetXmm, offsetYmm)

        ' Zero means automatic and a negative step is rejected. This check runs even when the
        ' grid is off.
        If Not IsFinite(gridStep) OrElse gridStep < 0 Then Throw New ArgumentException("Grid")
        If gridStep = 0 Then gridStep = AutoGridStep(scale)

        Dim worldWidth = area.Width / view.Zoom
        Dim worldHeight = area.Height / view.Zoom
        ' Caps the grid at 500 lines per axis.
        If grid AndAlso (worldWidth / gridStep > 500 OrElse worldHeight / gridStep > 500) Then
            ' Rejilla demasiado densa para el paso indicado
            Throw New ArgumentException("GridDense")
        End If

        ' El área de la hoja se dibuja a escala fija
        Dim state = g.Save()
        Try
            ' The renderer draws from 0,0 as on its own canvas. The clip keeps the drawing
            ' inside the area.
            g.TranslateTransform(area.X, area.Y)
            g.SetClip(New RectangleF(0, 0, area.Width, area.Height))

            Dim pageRenderer As New Renderer(_project) With {
                .ViewOverride = view,
                .ClearBackground = False,
                .ForceHighQuality = True
            }

            Try
                ' Holds the project geometry lock for the whole render.
                SyncLock _project.SyncGeom
                    pageRenderer.Render(g, New Rectangle(0, 0, CInt(area.Width), CInt(area.Height)))
                End SyncLock
            Finally
                ' The raster cache is cleared even if rendering throws.
                pageRenderer.ClearRasterCache()
            End Try

            ' The grid goes over the drawing, still inside the translation and clip.
            If grid Then DrawGrid(g, view, area, gridStep)
        Finally
            g.Restore(state)
        End Try
    End Sub

    Private Sub DrawGrid(g As Graphics, v As ViewState, area As RectangleF, stepSize As Double)
        ' Same formula as the constructor, giving the world point at the area centre.
        Dim gridU = v.OrigenX + Direction * (area.Width / 2 - v.OffsetX) / v.Zoom
        Dim gridV = v.OrigenY - (area.Height / 2 - v.OffsetY) / v.Zoom

        Dim left = gridU - area.Width / (2 * v.Zoom)
        Dim right = gridU + area.Width / (2 * v.Zoom)
        Dim bottom = gridV - area.Height / (2 * v.Zoom)
        Dim top = gridV + area.Height / (2 * v.Zoom)

        Dim lateralLabel = If(Plane = "YZ", "N", "E")
        Dim verticalLabel = If(Plane = "XY", "N", "Z")

        Using gridPen As New Pen(Color.LightGray, 0.6F), labelFont As New Font("Arial", 7.0F), labelBrush As New SolidBrush(Color.DimGray)
            ' Lines start at the first multiple of the step at or past left; for example, left
            ' 3.2 with step 5 starts at 5. The extra iterations cover rounding, and Exit For
            ' stops past right.
            For i = 0 To CInt(Math.Ceiling((right - left) / stepSize)) + 1
                Dim u = Math.Ceiling(left / stepSize) * stepSize + i * stepSize
                If u > right Then Exit For

                ' Direction mirrors the lines for views where the horizontal axis is reversed.
                Dim px = area.Width / 2 + Direction * (u - gridU) * v.Zoom
                g.DrawLine(gridPen, CSng(px), 0, CSng(px), area.Height)

                Dim labelText = lateralLabel & " " & u.ToString("0.########", System.Globalization.CultureInfo.CurrentCulture)
                Dim state = g.Save()
                ' Labels are rotated to read upward along the line, 2 units to its right,
                ' starting near the bottom.
                g.TranslateTransform(CSng(px) + 2, area.Height - 3)
                g.RotateTransform(-90)
                g.DrawString(labelText, labelFont, labelBrush, 0, 0)
                g.Restore(state)
            Next

            For i = 0 To CInt(Math.Ceiling((top - bottom) / stepSize)) + 1
                Dim vv = Math.Ceiling(bottom / stepSize) * stepSize + i * stepSize
                If vv > top Then Exit For

                ' Screen y grows downward, so the world V is subtracted.
                Dim py = area.Height / 2 - (vv - gridV) * v.Zoom
                g.DrawLine(gridPen, 0, CSng(py), area.Width, CSng(py))
                ' The label sits 13 units above its line, clamped at the top edge.
                g.DrawString(verticalLabel & " " & vv.ToString("0.########", System.Globalization.CultureInfo.CurrentCulture),
                             labelFont, labelBrush, 3, Math.Max(0F, CSng(py) - 13))
            Next
        End Using
    End Sub

    ''' <summary>Genera un Metafile con el layout pasado. <paramref name="stream"/> recibe
    ''' el EMF, cuya frontera se fija en milimetros convertidos a pixeles de 96 DPI</summary>
    Public Function CreateMetafile(stream As Stream, widthMm As Double, heightMm As Double, marginMm As Double, scale As Double,
                                   grid As Boolean, gridStep As Double, Optional titleBlock As PrintTitleBlock = Nothing,
                                   Optional offsetXmm As Double = 0, Optional offsetYmm As Double = 0) As Metafile
        ' A 1x1 bitmap at 96 DPI gives the reference device, so the pixel frame matches
        ' UnitsPerMm.
        Using bmp As New Bitmap(1, 1)
            bmp.SetResolution(96, 96)
            Using g = Graphics.FromImage(bmp)
                Dim hdc = g.GetHdc()
                Dim result As Metafile
                Try
                    result = New Metafile(stream, hdc,
                                          New RectangleF(0, 0, CSng(widthMm * UnitsPerMm), CSng(heightMm * UnitsPerMm)),
                                          MetafileFrameUnit.Pixel, EmfType.EmfPlusDual)
                Finally
                    ' The device context is released before anything is drawn into the
                    ' metafile.
                    g.ReleaseHdc(hdc)
                End Try

                Try
                    Using g2 = Graphics.FromImage(result)
                        ' Pixel units make drawing coordinates the same 96 DPI units as the
                        ' frame.
                        g2.PageUnit = GraphicsUnit.Pixel
                        Render(g2, widthMm, heightMm, marginMm, scale, grid, gridStep, titleBlock, offsetXmm, offsetYmm)
                    End Using
                    Return result
                Catch
                    result.Dispose()
                    Throw
                End Try
            End Using
        End Using
    End Function


End Class
