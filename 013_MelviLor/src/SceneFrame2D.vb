' Caches the last full render of a 2D scene as a bitmap and reuses it across paints. The cached
' image is reused only when key, size, DPI, view type, side and origin all match. If zoom and
' offsets also match, it is copied as is. If only they differ and preview is requested, it is
' scaled and shifted as a quick approximation instead of calling render again. Invalidate forces
' the next non-preview or preview paint to re-render, and Dispose releases the bitmap.
Option Strict On
Option Explicit On
Option Infer Off


Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Public NotInheritable Class SceneFrame2D
    Implements IDisposable

    Private _image As Bitmap
    Private _view As ViewState
    Private _key As String

    ''' <summary>
    ''' Clearing the stored key makes the key match in Draw fail for any non-empty key, so a new
    ''' render follows.
    ''' </summary>
    Public Sub Invalidate()
        _key = Nothing
    End Sub

    Public Sub Draw(g As Graphics, bounds As Rectangle, view As ViewState, key As String,
                     background As Color, preview As Boolean, render As Action(Of Graphics, Rectangle))
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Exit Sub
        Dim sameData As Boolean = _image IsNot Nothing AndAlso
            _image.Size = bounds.Size AndAlso
            _key = key AndAlso
            Math.Abs(_image.HorizontalResolution - g.DpiX) < 0.1 AndAlso
            Math.Abs(_image.VerticalResolution - g.DpiY) < 0.1 AndAlso
            _view.TipoVista = view.TipoVista AndAlso _view.Lado = view.Lado AndAlso
            _view.OrigenX = view.OrigenX AndAlso _view.OrigenY = view.OrigenY
        ' isCurrent means the cached bitmap matches the requested view exactly, including zoom and
        ' pan.
        Dim isCurrent As Boolean = sameData AndAlso _view.Zoom = view.Zoom AndAlso
            _view.OffsetX = view.OffsetX AndAlso _view.OffsetY = view.OffsetY

        ' A render happens unless the cache is current, or a preview is requested and only zoom or
        ' pan differ.
        If Not isCurrent AndAlso (Not preview OrElse Not sameData) Then
            Dim image As New Bitmap(bounds.Width, bounds.Height, PixelFormat.Format32bppPArgb)
            image.SetResolution(g.DpiX, g.DpiY)
            Try
                Using buffer As Graphics = Graphics.FromImage(image)
                    render(buffer, New Rectangle(Point.Empty, bounds.Size))
                End Using
            Catch
                image.Dispose()
                Throw
            End Try
            _image?.Dispose()
            _image = image
            _view = view.Clonar()
            _key = key
            isCurrent = True
        End If
        If isCurrent Then
            g.DrawImageUnscaled(_image, bounds.Location)
            Exit Sub
        End If

        ' This maps the cached image into the new view. For example, cached zoom 2 with OffsetX
        ' 10, and new zoom 3 with OffsetX 20, give ratio 1.5 and offsetX 20 - 10 * 1.5 = 5. The
        ' image is then drawn 5 pixels right of bounds.X at 1.5 times its width.
        Dim ratio As Double = view.Zoom / _view.Zoom
        Dim offsetX As Double = view.OffsetX - _view.OffsetX * ratio
        Dim offsetY As Double = view.OffsetY - _view.OffsetY * ratio
        Dim state As GraphicsState = g.Save()
        Try
            g.SetClip(bounds, CombineMode.Intersect)
            ' The background is filled with SourceCopy so areas the shifted or shrunk image leaves
            ' uncovered show background rather than stale pixels.
            g.CompositingMode = CompositingMode.SourceCopy
            Using brush As New SolidBrush(background)
                g.FillRectangle(brush, bounds)
            End Using
            g.CompositingMode = CompositingMode.SourceOver
            ' Nearest-neighbour sampling keeps the preview scaling cheap, and the half pixel
            ' offset aligns the stretched pixels.
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.DrawImage(_image, New RectangleF(CSng(bounds.X + offsetX), CSng(bounds.Y + offsetY),
                                               CSng(_image.Width * ratio), CSng(_image.Height * ratio)))
        Finally
            ' Restoring the saved state undoes the clip and the compositing and interpolation
            ' changes on the caller's Graphics.
            g.Restore(state)
        End Try
    End Sub

    ''' <summary>
    ''' After disposal the image is gone, so a later Draw renders again rather than reusing
    ''' anything.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _image?.Dispose()
        _image = Nothing
        _view = Nothing
        _key = Nothing
    End Sub

End Class
