' Shows one page of a ReportPages set on a scrollable surface, with fit modes and manual zoom.
' PageIndex, SetFit, ZoomAt and resizing all go through RefreshScale, which recomputes the zoom
' for the fit modes and sizes the scroll area. Each then raises ViewChanged. PageRectangle turns
' page size, zoom and scroll offset into the drawn rectangle, which both painting and anchored
' zoom rely on.
Imports System.Drawing.Drawing2D

Public Class ReportPageCanvas
    Inherits ScrollableControl

    Private ReadOnly _pages As ReportPages

    Private _page As Integer
    Private _zoom As Double = 1
    Private _fit As ReportPageFit = ReportPageFit.FullPage

    Public Sub New(ByVal pages As ReportPages)
        _pages = pages
        AutoScroll = True
        DoubleBuffered = True
        BackColor = Color.FromArgb(225, 230, 237)
        TabStop = True
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    Public ReadOnly Property PageCount As Integer
        Get
            Return _pages.Images.Count
        End Get
    End Property

    Public Property PageIndex As Integer
        Get
            Return _page
        End Get
        Set(ByVal value As Integer)
            ' Clamps into 0 to PageCount - 1; with no pages the upper bound is 0, so the index
            ' stays 0.
            _page = Clamp(value, 0, Math.Max(0, PageCount - 1))
            AutoScrollPosition = Point.Empty
            RefreshScale()
            RaiseEvent ViewChanged()
        End Set
    End Property

    Public ReadOnly Property Zoom As Double
        Get
            Return _zoom
        End Get
    End Property

    Public ReadOnly Property Fit As ReportPageFit
        Get
            Return _fit
        End Get
    End Property

    Public ReadOnly Property PageSizeAt100 As SizeF
        Get
            ' Dots per inch over 2.54 gives pixels per centimetre; at 96 that is about 37.8, so a
            ' 21 cm page is near 794 px wide at 100%.
            Dim pixelsPerCm = DeviceDpiOf(Me) / 2.54!
            Return New SizeF(_pages.SizeCm.Width * pixelsPerCm, _pages.SizeCm.Height * pixelsPerCm)
        End Get
    End Property

    Public ReadOnly Property PageRectangle As RectangleF
        Get
            Dim s = PageSizeAt100
            Dim w As Single = s.Width * _zoom
            Dim h As Single = s.Height * _zoom
            ' Centred horizontally but never nearer than 24 px to the left, 24 px from the top,
            ' then shifted by AutoScrollPosition, which reads zero or negative once scrolled.
            Return New RectangleF(Math.Max(24.0F, (ClientSize.Width - w) / 2.0F) + AutoScrollPosition.X, 24 + AutoScrollPosition.Y, w, h)
        End Get
    End Property

    Public Event ViewChanged()

    Public Sub SetFit(ByVal value As ReportPageFit)
        _fit = value
        AutoScrollPosition = Point.Empty
        RefreshScale()
        RaiseEvent ViewChanged()
    End Sub

    Public Sub SetZoom(ByVal value As Double)
        ZoomAt(value, New Point(ClientSize.Width \ 2, ClientSize.Height \ 2))
    End Sub

    Public Sub ZoomAt(ByVal value As Double, ByVal anchor As Point)
        Dim rect = PageRectangle
        ' Keeps the anchor's place in the page as a fraction of its size before zooming; the Max
        ' of 1 avoids dividing by zero.
        Dim relX = (anchor.X - rect.X) / Math.Max(1.0F, rect.Width)
        Dim relY = (anchor.Y - rect.Y) / Math.Max(1.0F, rect.Height)
        _fit = ReportPageFit.Manual
        _zoom = Clamp(value, 0.1, 5.0)
        RefreshScale()
        Dim pageSize = PageSizeAt100
        Dim x As Double = Math.Max(24.0, (ClientSize.Width - pageSize.Width * _zoom) / 2.0)
        Dim y As Double = 24.0
        ' Puts the same page fraction back under the anchor: with x 24, relX 0.5, a 794 px page
        ' and zoom 2, that point lies at 24 + 794 = 818, so an anchor at 400 scrolls by 418;
        ' negatives clamp to 0.
        AutoScrollPosition =
            New Point(CInt(Math.Max(0.0, x + relX * pageSize.Width * _zoom - anchor.X)),
                      CInt(Math.Max(0.0, y + relY * pageSize.Height * _zoom - anchor.Y)))
        Invalidate()
        RaiseEvent ViewChanged()
    End Sub

    Private Sub RefreshScale()
        If ClientSize.Width < 60 OrElse ClientSize.Height < 60 Then Return
        Dim pageSize = PageSizeAt100
        If _fit <> ReportPageFit.Manual Then
            ' With a 900 x 700 client and a 794 x 1123 page, byWidth is 846/794 ≈ 1.07 and
            ' byHeight 646/1123 ≈ 0.58; PageWidth uses 1.07, FullPage the smaller 0.58.
            Dim byWidth As Double = (ClientSize.Width - 54) / pageSize.Width
            Dim byHeight As Double = (ClientSize.Height - 54) / pageSize.Height
            _zoom = Math.Max(0.1, If(_fit = ReportPageFit.PageWidth, byWidth, Math.Min(byWidth, byHeight)))
        End If
        AutoScrollMinSize = New Size(CInt(pageSize.Width * _zoom + 48), CInt(pageSize.Height * _zoom + 48))
        Invalidate()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        RefreshScale()
        RaiseEvent ViewChanged()
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        If TypeOf e Is HandledMouseEventArgs Then
            ' The base handler is never called, so the wheel zooms instead of scrolling.
            DirectCast(e, HandledMouseEventArgs).Handled = True
        End If
        ' One notch (Delta 120) multiplies the zoom by 1.15 and one notch back divides by it,
        ' keeping the point under the cursor in place.
        ZoomAt(_zoom * (1.15 ^ (e.Delta / 120)), e.Location)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If PageCount = 0 Then Return

        Dim page = PageRectangle
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using shadow As New SolidBrush(Color.FromArgb(190, 198, 209))
            Using border As New Pen(Color.FromArgb(181, 191, 204))
                e.Graphics.FillRectangle(shadow, page.X + 4, page.Y + 5, page.Width, page.Height)
                e.Graphics.FillRectangle(Brushes.White, page)
                e.Graphics.DrawImage(_pages.Images(_page), page)
                e.Graphics.DrawRectangle(border, page.X, page.Y, page.Width, page.Height)
            End Using
        End Using
    End Sub
End Class
