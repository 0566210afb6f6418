''' <summary>
''' Panel individual de una página de impresión de varios paneles.
''' Contiene una página vectorial (<see cref="TechnicalPrintPage"/>) o una imagen ya rasterizada;
''' <see cref="Perspective"/> indica si es axonométrica.
''' Los milímetros usan 96 DPI. El objeto posee los recursos y debe liberarse.
''' </summary>
Public NotInheritable Class TechnicalPrintPanel
    Implements IDisposable

    ''' <summary>Posición/tamaño dentro del layout.</summary>
    Public ReadOnly Property Bounds As RectangleF

    ''' <summary>Ancho del mundo visible de este panel.</summary>
    Public ReadOnly Property VisibleWidth As Double

    ''' <summary>Alto del mundo visible de este panel.</summary>
    Public ReadOnly Property VisibleHeight As Double
    ''' <summary>
    ''' True only for image panels built with the perspective flag; vector panels always leave
    ''' it False.
    ''' </summary>
    Public ReadOnly Property Perspective As Boolean

    ''' <summary>Página vectorial a renderizar con su propia vista.</summary>
    Private ReadOnly _page As TechnicalPrintPage

    ''' <summary>Imagen ya rasterizada en 2D (perspectiva).</summary>
    Private ReadOnly _image As Bitmap


    Public Sub New(bounds As RectangleF, page As TechnicalPrintPage)
        Me.Bounds = bounds
        _page = page
        VisibleWidth = page.VisibleWidth
        VisibleHeight = page.VisibleHeight
    End Sub

    Public Sub New(bounds As RectangleF, image As Bitmap, worldWidth As Double, perspective As Boolean)
        ' The world width must be finite and positive. The height follows the image aspect, so
        ' a 2000x1000 image with worldWidth 10 gives VisibleHeight 5.
        If Not IsFinite(worldWidth) OrElse worldWidth <= 0 Then Throw New ArgumentException("Scale")

        Me.Bounds = bounds
        _image = image
        Me.Perspective = perspective
        VisibleWidth = worldWidth
        VisibleHeight = worldWidth * image.Height / image.Width
    End Sub

    ''' <summary>Pinta el panel en <paramref name="area"/> con la escala global
    ''' <paramref name="scale"/> y la rejilla del sub-área.</summary>
    Friend Sub Render(g As Graphics, area As RectangleF, scale As Double, grid As Boolean, gridStep As Double,
                      offsetXmm As Double, offsetYmm As Double)
        If _page IsNot Nothing Then
            _page.RenderDrawing(g, area, scale, grid, gridStep, offsetXmm, offsetYmm)
        Else
            ' Paper size in 96 DPI units is world metres * UnitsPerMm * 1000 / scale. For
            ' example, 10 m at scale 100 is 100 mm, about 377.95 units.
            Dim width = CSng(VisibleWidth * TechnicalPrintPage.UnitsPerMm * 1000 / scale)
            Dim height = CSng(VisibleHeight * TechnicalPrintPage.UnitsPerMm * 1000 / scale)
            ' The image is centred in the area and then shifted by the offset in millimetres,
            ' the same as vector panels.
            Dim rect = New RectangleF(area.X + (area.Width - width) / 2 + CSng(offsetXmm * TechnicalPrintPage.UnitsPerMm),
                                      area.Y + (area.Height - height) / 2 + CSng(offsetYmm * TechnicalPrintPage.UnitsPerMm),
                                      width, height)

            ' The clip is restored afterwards so it does not reach the border or later panels.
            Dim state = g.Save()
            Try
                g.SetClip(area)
                g.DrawImage(_image, rect, New RectangleF(0, 0, _image.Width, _image.Height), GraphicsUnit.Pixel)

            Finally
                g.Restore(state)
            End Try
        End If

        ' The border is drawn after the restore, so it is never clipped and sits over the
        ' content.
        Using borderPen As New Pen(Color.Black, 0.7F)
            g.DrawRectangle(borderPen, area.X, area.Y, area.Width, area.Height)
        End Using
    End Sub

    ''' <summary>
    ''' The panel owns the image or page passed in and disposes whichever one it holds.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _image?.Dispose()
        _page?.Dispose()
    End Sub

End Class
