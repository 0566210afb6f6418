' A WPF element that draws a fitted, zoomable and pannable 2D view of three line sets: the
' original boundary segments as solid lines, converted loops as solid polylines, and uncovered
' segments as dashed lines, with both ends of each open loop marked by dots. The bounds come from
' the segments and optional fit points in the constructor. If those leave the bounds empty,
' SetLoops or SetTrial grows them from its own data. Wheel and drag handlers only change _zoom and
' _pan and invalidate, so OnRender re-projects everything from model coordinates each time.
' Drawing colours are derived from the resource background brush through the shared contrast
' helpers.
Imports System.Windows.Media
Imports System.Windows
Imports GarmeRen
Imports GalvaRo.Surfaces

''' <summary>Zoomable 2D preview of the original/converted surface boundary and exact uncovered spans.</summary>
Public Class SurfaceBoundaryPreview : Inherits FrameworkElement
    Private ReadOnly _segments As GarmeRen.SurfaceSegment()
    Private _loops As IReadOnlyList(Of Point3D()) = New List(Of Point3D())()
    Private _problems As IReadOnlyList(Of SurfaceSegment) = Array.Empty(Of SurfaceSegment)()
    ''' <summary>
    ''' Model-space bounding box using X and Y only. A _width of 0 means no bounds yet, and the 1e-6
    ''' floor keeps the scale division in OnRender finite for degenerate extents.
    ''' </summary>
    Private _minX As Double, _minY As Double, _width As Double, _height As Double
    ''' <summary>
    ''' _pan is a screen-pixel offset added after projection, and _last is the previous drag
    ''' position used to compute pan deltas.
    ''' </summary>
    Private _zoom As Double = 1.0, _pan As Vector, _last As Point

    Public Sub New(segments As GarmeRen.SurfaceSegment(), Optional fitPoints As IEnumerable(Of Point3D) = Nothing)
        _segments = segments
        ClipToBounds = True : MinHeight = 220
        ' With no segments the bounds come from fitPoints, or from the first loops shown.
        If segments.Length > 0 Then
            ' Z is ignored, so segments are projected onto the XY plane.
            _minX = segments.Min(Function(s) Math.Min(s.StartPoint.X, s.EndPoint.X))
            _minY = segments.Min(Function(s) Math.Min(s.StartPoint.Y, s.EndPoint.Y))
            _width = Math.Max(1.0E-6, segments.Max(Function(s) Math.Max(s.StartPoint.X, s.EndPoint.X)) - _minX)
            _height = Math.Max(1.0E-6, segments.Max(Function(s) Math.Max(s.StartPoint.Y, s.EndPoint.Y)) - _minY)
        End If
        If fitPoints IsNot Nothing Then IncludePoints(fitPoints)
        AddHandler MouseWheel, Sub(sender, e)
                                   Dim previous = _zoom, cursor = e.GetPosition(Me)
                                   ' Each wheel notch multiplies or divides the zoom by 1.3, and
                                   ' Clamp is applied with bounds 0.1 and 1000.
                                   _zoom = Clamp(_zoom * If(e.Delta > 0, 1.3, 1 / 1.3), 0.1, 1000.0)
                                   Dim center = New Point(ActualWidth / 2.0, ActualHeight / 2.0)
                                   ' Keeps the point under the cursor fixed. Its screen offset
                                   ' from the centre is d = cursor - center, so the new pan is d -
                                   ' (d - pan) * ratio. For example, with the cursor 100 px right
                                   ' of centre, pan 0 and zoom 1 to 1.3, pan becomes -30, and the
                                   ' point drawn at 130 lands back at 100.
                                   _pan = cursor - center - (cursor - center - _pan) * (_zoom / previous)
                                   InvalidateVisual()
                                   e.Handled = True
                               End Sub
        AddHandler MouseLeftButtonDown, Sub(sender, e)
                                            _last = e.GetPosition(Me)
                                            ' Capture keeps MouseMove arriving outside the
                                            ' element, and MouseMove ignores motion without
                                            ' capture, so only a drag pans.
                                            CaptureMouse()
                                        End Sub
        AddHandler MouseMove, Sub(sender, e)
                                  If Not IsMouseCaptured Then Return
                                  Dim position = e.GetPosition(Me)
                                  _pan += position - _last
                                  _last = position
                                  InvalidateVisual()
                              End Sub
        AddHandler MouseLeftButtonUp, Sub() ReleaseMouseCapture()
    End Sub

    Public Sub SetLoops(loops As IReadOnlyList(Of Point3D()))
        ' Bounds grow only when none exist, so later calls keep the current frame even if new
        ' loops lie outside it.
        If _width = 0 Then IncludePoints(loops.SelectMany(Function(l) l))
        ' Showing plain loops clears any earlier uncovered spans.
        _loops = loops : _problems = Array.Empty(Of SurfaceSegment)() : InvalidateVisual()
    End Sub

    Public Sub SetTrial(result As BoundaryTrialResult)
        ' Uncovered segment endpoints count toward the bounds as well as the paths.
        If _width = 0 Then IncludePoints(result.Paths.SelectMany(Function(l) l).Concat(result.UncoveredSegments.SelectMany(Function(s) {s.StartPoint, s.EndPoint})))
        _loops = result.Paths : _problems = result.UncoveredSegments : InvalidateVisual()
    End Sub

    Private Sub IncludePoints(points As IEnumerable(Of Point3D))
        For Each point In points
            ' Empty bounds start at the first point.
            If _width = 0 Then _minX = point.X : _minY = point.Y : _width = 1.0E-6 : _height = 1.0E-6
            ' Maxima use the old minimum before it moves, so the box only ever grows.
            Dim maximumX = Math.Max(_minX + _width, point.X), maximumY = Math.Max(_minY + _height, point.Y)
            _minX = Math.Min(_minX, point.X) : _minY = Math.Min(_minY, point.Y)
            _width = Math.Max(1.0E-6, maximumX - _minX) : _height = Math.Max(1.0E-6, maximumY - _minY)
        Next
    End Sub

    Public Sub Fit()
        ' Zoom 1 with no pan shows the whole bounding box centred.
        _zoom = 1.0 : _pan = New Vector() : InvalidateVisual()
    End Sub

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnRender(dc As DrawingContext)
        MyBase.OnRender(dc)
        If ActualWidth <= 0 OrElse ActualHeight <= 0 Then Return
        Dim background = TryCast(TryFindResource("ModelPreviewBackgroundBrush"), Brush) : dc.DrawRectangle(If(background, Brushes.White), Nothing, New Rect(0, 0, ActualWidth, ActualHeight))
        Dim backgroundColor = If(TryCast(background, SolidColorBrush)?.Color, Colors.White), darkBackground = Luminance(backgroundColor) < 0.18
        Dim originalBrush = New SolidColorBrush(MaximumContrastColor(backgroundColor))
        Dim convertedBrush = New SolidColorBrush(ContrastColor(backgroundColor, If(darkBackground, Colors.Cyan, Colors.RoyalBlue), 3.0))
        Dim uncoveredBrush = New SolidColorBrush(ContrastColor(backgroundColor, If(darkBackground, Colors.Yellow, Colors.DarkRed), 3.0))
        ' Leaves 16 px on each side and takes the smaller axis scale to keep the aspect ratio. For
        ' example, 432x232 px and 100x20 model units give min(4, 10) = 4 before zoom.
        Dim scale = Math.Max(1.0E-6, Math.Min((ActualWidth - 32) / _width, (ActualHeight - 32) / _height)) * _zoom
        ' Centres the bounding box and flips Y, because screen Y grows downward.
        Dim projection = Function(p As Point3D) New Point(ActualWidth / 2.0 + (p.X - _minX - _width / 2.0) * scale + _pan.X,
                                                          ActualHeight / 2.0 - (p.Y - _minY - _height / 2.0) * scale + _pan.Y)
        Dim originalGeometry = New StreamGeometry()
        Using context = originalGeometry.Open()
            ' The integer-division stride thins large inputs. 45000 segments step by 3 to draw
            ' 15000, while anything under 30000 steps by 1 and is drawn in full.
            For index = 0 To _segments.Length - 1 Step Math.Max(1, _segments.Length \ 15000)
                context.BeginFigure(projection(_segments(index).StartPoint), False, False)
                context.LineTo(projection(_segments(index).EndPoint), True, False)
            Next
        End Using
        dc.DrawGeometry(Nothing, New Pen(originalBrush, 2), originalGeometry)
        Dim convertedGeometry = New StreamGeometry()
        Using context = convertedGeometry.Open()
            For Each [loop] In _loops
                ' A loop needs two points to form a line, so shorter loops are skipped.
                If [loop].Length < 2 Then Continue For
                context.BeginFigure(projection([loop](0)), False, False)
                For index = 1 To [loop].Length - 1
                    context.LineTo(projection([loop](index)), True, False)
                Next
            Next
        End Using
        dc.DrawGeometry(Nothing, New Pen(convertedBrush, 2), convertedGeometry)
        Dim uncoveredGeometry = New StreamGeometry()
        Using context = uncoveredGeometry.Open()
            For Each problem In _problems
                context.BeginFigure(projection(problem.StartPoint), False, False)
                context.LineTo(projection(problem.EndPoint), True, False)
            Next
        End Using
        dc.DrawGeometry(Nothing, New Pen(uncoveredBrush, 2.5) With {.DashStyle = DashStyles.Dash}, uncoveredGeometry)
        For Each [loop] In _loops
            ' Loops whose first and last points are exactly equal are closed. Any other loop gets
            ' a dot at both ends.
            If [loop].Length < 2 OrElse [loop](0).Equals([loop]([loop].Length - 1)) Then Continue For
            dc.DrawEllipse(uncoveredBrush, Nothing, projection([loop](0)), 4, 4)
            dc.DrawEllipse(uncoveredBrush, Nothing, projection([loop]([loop].Length - 1)), 4, 4)
        Next
    End Sub

    ''' <summary>Returns the black-or-white colour that maximizes WCAG contrast against the background.</summary>
    Public Shared Function MaximumContrastColor(background As Color) As Color
        Dim relativeLuminance = Luminance(background)
        ' Contrast against black is (L+0.05)/0.05 and against white is 1.05/(L+0.05), and ties
        ' pick black. For L = 0.18 these are 4.6 versus about 4.57, so black is chosen.
        Return If((relativeLuminance + 0.05) / 0.05 >= 1.05 / (relativeLuminance + 0.05), Colors.Black, Colors.White)
    End Function

    ''' <summary>Uses the preferred colour only when it meets the requested WCAG contrast; otherwise it returns black or white.</summary>
    Public Shared Function ContrastColor(background As Color, preferred As Color, Optional minimumRatio As Double = 4.5) As Color
        Dim backgroundLuminance = Luminance(background), preferredLuminance = Luminance(preferred)
        ' Lighter luminance over darker, giving a ratio from 1 for equal colours up to 21 for
        ' black against white.
        Dim ratio = (Math.Max(backgroundLuminance, preferredLuminance) + 0.05) / (Math.Min(backgroundLuminance, preferredLuminance) + 0.05)
        Return If(ratio >= minimumRatio, preferred, MaximumContrastColor(background))
    End Function

    Private Shared Function Luminance(colour As Color) As Double
        Dim linear = Function(value As Byte) As Double
                         Dim channel = value / 255.0
                         ' sRGB transfer curve: a linear segment near black and a 2.4 power above
                         ' it.
                         Return If(channel <= 0.04045, channel / 12.92, Math.Pow((channel + 0.055) / 1.055, 2.4))
                     End Function
        ' Rec. 709 weights for relative luminance, ranging from 0 for black to 1 for white.
        Return 0.2126 * linear(colour.R) + 0.7152 * linear(colour.G) + 0.0722 * linear(colour.B)
    End Function

End Class
