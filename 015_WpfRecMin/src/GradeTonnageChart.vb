' Draws a grade-tonnage curve as a WPF element, with tonnes on a solid line against a left axis
' and mean grade on a dashed line against a right axis, both plotted over cutoff. SetResult and
' SetAppearance only store state and call InvalidateVisual, and OnRender rebuilds the whole
' picture from that state on each pass. OnRender uses CreateAxis to choose rounded axis ranges and
' SeriesColor to choose line colours, then draws the curves, markers, value labels and legend.
' OnMouseMove reuses the same plot rectangle and cutoff mapping to show the nearest point as a
' tooltip. When percentage mode is on, cutoffs and grades are multiplied by 100; tonnes are never
' scaled.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports GalvaRo.Blocks

Public Class GradeTonnageChart
    Inherits FrameworkElement

    Private _result As GradeTonnageResult
    ''' <summary>
    ''' Either 1.0 or 100.0, as set by SetResult; it scales cutoff and grade values for display and
    ''' for axis fitting.
    ''' </summary>
    Private _multiplier As Double = 1.0
    Private _caption As String = ""
    Private _palette As Integer
    Private _showValues As Boolean
    Private _showMarkers As Boolean = True

    Public Property ChartBackground As SolidColorBrush

    Public Sub SetAppearance(caption As String, palette As Integer, showValues As Boolean,
        showMarkers As Boolean)
        ' Each setting is stored and the element is redrawn, so callers can change its look
        ' without passing the result again.
        _caption = caption
        _palette = palette
        _showValues = showValues
        _showMarkers = showMarkers
        InvalidateVisual()
    End Sub

    Public Sub New()
        ' ClipToBounds keeps labels and markers from painting outside the element when it is
        ' small.
        MinHeight = 240
        ClipToBounds = True
    End Sub

    Public Sub SetResult(result As GradeTonnageResult, percentage As Boolean, Optional caption As String = "")
        _result = result
        ' Replaces any caption set earlier by SetAppearance, and uses an empty caption when none
        ' is passed.
        _caption = caption
        _multiplier = If(percentage, 100.0, 1.0)
        ' The tooltip is cleared so it does not show a point from the previous result.
        ToolTip = Nothing
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnRenderSizeChanged(info As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(info)
        ' The layout depends on ActualWidth and ActualHeight, so a resize needs a fresh render.
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Margins are 112 on the left, 70 on top, 104 on the right and 78 at the bottom, which leaves
    ''' room for tick labels, the legend and the cutoff caption; for example, 600 by 400 gives
    ''' Rect(112, 70, 384, 252). Width and height never drop below 1.
    ''' </summary>
    Private Function PlotRect() As Rect
        Return New Rect(112, 70, Math.Max(1, ActualWidth - 216), Math.Max(1, ActualHeight - 148))
    End Function

    Protected Overrides Sub OnRender(dc As DrawingContext)
        MyBase.OnRender(dc)

        If ActualWidth <= 0 OrElse ActualHeight <= 0 Then Return
        ' The explicit ChartBackground wins, then the shared resource brush, then white; ink is
        ' the colour with the most contrast against it.
        Dim background As SolidColorBrush =
            If(ChartBackground, TryCast(TryFindResource("ModelPreviewBackgroundBrush"), SolidColorBrush))
        Dim backgroundColor As Color =
            If(background IsNot Nothing, background.Color, Colors.White)
        Dim ink As New SolidColorBrush(SurfaceBoundaryPreview.MaximumContrastColor(backgroundColor))
        dc.DrawRectangle(If(background, Brushes.White), Nothing, New Rect(0, 0, ActualWidth, ActualHeight))

        ' With no result, only the localized empty message is drawn, centred.
        If _result Is Nothing Then
            DrawText(dc, GradeTonnageDialog.T("EmptyChart"), ink,
                     New Point(ActualWidth / 2, ActualHeight / 2), center:=True)
            Return
        End If

        Dim plot = PlotRect()
        Dim points = _result.Points
        ' The title is centred over the width minus 16 on each side and trimmed with an ellipsis.
        Dim title As New FormattedText(_caption, CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
            New Typeface("Segoe UI Semibold"), 17, ink, VisualTreeHelper.GetDpi(Me).PixelsPerDip) With {
            .MaxTextWidth = Math.Max(1, ActualWidth - 32),
            .Trimming = TextTrimming.CharacterEllipsis,
            .TextAlignment = TextAlignment.Center}
        dc.DrawText(title, New Point(16, 10))
        ' The first and last points give the cutoff range, so Points must be non-empty and in
        ' ascending cutoff order.
        Dim minCutoff = points(0).Cutoff
        Dim maxCutoff = points(points.Count - 1).Cutoff
        ' Maps a cutoff linearly across the plot width; e.g. cutoffs 0.5 to 2.5 on a plot at left
        ' 112 and width 400 put 1.5 at x 312. A single distinct cutoff is centred, which avoids
        ' dividing by zero.
        Dim xFor = Function(value As Double) If(minCutoff = maxCutoff, plot.Left + plot.Width / 2,
            plot.Left + (value - minCutoff) / (maxCutoff - minCutoff) * plot.Width)
        Dim tonnage = CreateAxis(points.Min(Function(p) p.Tonnes), points.Max(Function(p) p.Tonnes))
        ' Grades are scaled before the axis is fitted, so axis labels are already in percent when
        ' needed; missing grades are skipped, and with none left the axis spans 0 to 1.
        Dim grades = points.Where(Function(p) p.MeanGrade.HasValue).
                            Select(Function(p) p.MeanGrade.Value * _multiplier).ToArray()
        Dim grade = CreateAxis(If(grades.Length = 0, 0, grades.Min()),
                               If(grades.Length = 0, 1, grades.Max()))
        Dim tonnageMinimum = tonnage.Minimum
        Dim tonnageMaximum = tonnage.Maximum
        Dim gradeMinimum = grade.Minimum
        Dim gradeMaximum = grade.Maximum
        Dim paletteIndex = Clamp(_palette, 0, 3)
        Dim palettes = New Color()() {
            New Color() {Color.FromRgb(37, 99, 190), Color.FromRgb(221, 111, 20)},
            New Color() {Color.FromRgb(0, 135, 150), Color.FromRgb(199, 65, 100)},
            New Color() {Color.FromRgb(35, 139, 87), Color.FromRgb(151, 91, 185)},
            New Color() {Color.FromRgb(126, 70, 173), Color.FromRgb(185, 130, 0)}
        }
        Dim selectedPalette = palettes(paletteIndex)
        Dim tonnageBrush As New SolidColorBrush(SeriesColor(backgroundColor, selectedPalette(0)))
        Dim gradeBrush As New SolidColorBrush(SeriesColor(backgroundColor, selectedPalette(1)))
        Dim grid As New Pen(ink, 0.5)
        ' The grid is ink at alpha 50, so it stays faint on any background.
        grid.Brush = New SolidColorBrush(Color.FromArgb(50, ink.Color.R, ink.Color.G, ink.Color.B))

        ' Five vertical lines at quarter positions carry interpolated cutoff labels; e.g. cutoffs
        ' 0.2 to 1.0 give 0.6 at the middle, or 60 in percent mode.
        For i = 0 To 4
            Dim fraction = i / 4.0
            Dim xValue = plot.Left + fraction * plot.Width
            dc.DrawLine(grid, New Point(xValue, plot.Top), New Point(xValue, plot.Bottom))
            Dim cutoff = (minCutoff * (1 - fraction) + maxCutoff * fraction) * _multiplier
            DrawText(dc, cutoff.ToString("0.###", CultureInfo.CurrentCulture),
                     ink, New Point(xValue, plot.Bottom + 8), center:=True)
        Next
        ' Only the left (tonnage) axis draws horizontal grid lines, so the grid follows tonnage
        ' ticks and the grade axis adds only tick marks and labels.
        DrawAxis(dc, plot, tonnage, tonnageBrush, grid, False)
        DrawAxis(dc, plot, grade, gradeBrush, grid, True)
        dc.DrawRectangle(Nothing, New Pen(ink, 1), plot)

        ' Tonnage forms one open, unfilled figure; the grade line starts a new figure after any
        ' point without a grade, so gaps are not bridged.
        Dim tonnageGeometry As New StreamGeometry()
        Dim gradeGeometry As New StreamGeometry()
        Using tonnageContext = tonnageGeometry.Open(), gradeContext = gradeGeometry.Open()
            Dim lastGradeValid As Boolean
            For i = 0 To points.Count - 1
                Dim point = points(i)
                Dim tonnagePoint As New Point(xFor(point.Cutoff),
                    plot.Bottom - (point.Tonnes - tonnageMinimum) / (tonnageMaximum - tonnageMinimum) * plot.Height)
                If i = 0 Then tonnageContext.BeginFigure(tonnagePoint, False, False) Else tonnageContext.LineTo(tonnagePoint, True, False)

                If point.MeanGrade.HasValue Then
                    Dim gradePoint As New Point(xFor(point.Cutoff),
                        plot.Bottom - (point.MeanGrade.Value * _multiplier - gradeMinimum) /
                        (gradeMaximum - gradeMinimum) * plot.Height)
                    If lastGradeValid Then gradeContext.LineTo(gradePoint, True, False) Else gradeContext.BeginFigure(gradePoint, False, False)
                    lastGradeValid = True
                Else
                    lastGradeValid = False
                End If
            Next
        End Using
        dc.DrawGeometry(Nothing, New Pen(tonnageBrush, 2.5), tonnageGeometry)
        dc.DrawGeometry(Nothing, New Pen(gradeBrush, 2.5) With {.DashStyle = DashStyles.Dash},
                        gradeGeometry)

        ' Markers and labels are thinned to about one per 115 pixels; e.g. 21 points on a 400-wide
        ' plot give floor(3.48) = 3 slots, a step of ceil(20 / 3) = 7, and indices 0, 7 and 14
        ' plus the last point, which is never skipped.
        Dim tickStep As Integer = Math.Max(1, CInt(Math.Ceiling((points.Count - 1) /
            Math.Max(1.0, Math.Floor(plot.Width / 115.0)))))
        ' Shared by every DrawValue call in this pass, so labels placed earlier (lower cutoffs)
        ' win over later ones that would overlap them.
        Dim occupied As New List(Of Rect)()
        For i = 0 To points.Count - 1
            If i Mod tickStep <> 0 AndAlso i <> points.Count - 1 Then Continue For
            Dim point = points(i)
            Dim x = xFor(point.Cutoff)
            Dim tonnagePoint As New Point(x,
                plot.Bottom - (point.Tonnes - tonnageMinimum) / (tonnageMaximum - tonnageMinimum) * plot.Height)
            ' A single point gets a marker even when markers are off, since its one-point path
            ' draws nothing visible.
            If _showMarkers OrElse points.Count = 1 Then
                dc.DrawEllipse(tonnageBrush, New Pen(If(background, Brushes.White), 1), tonnagePoint, 3.5, 3.5)
            End If
            ' Tonnage labels sit above their point and grade labels below, which keeps the two
            ' series apart.
            If _showValues Then DrawValue(dc, point.Tonnes.ToString("N0", CultureInfo.CurrentCulture), tonnageBrush, tonnagePoint, plot, occupied, below:=False)
            If point.MeanGrade.HasValue Then
                Dim gradePoint As New Point(x,
                    plot.Bottom - (point.MeanGrade.Value * _multiplier - gradeMinimum) /
                        (gradeMaximum - gradeMinimum) * plot.Height)
                If _showMarkers OrElse points.Count = 1 Then
                    dc.DrawEllipse(gradeBrush, New Pen(If(background, Brushes.White), 1), gradePoint, 3.5, 3.5)
                End If
                If _showValues Then
                    DrawValue(dc, (point.MeanGrade.Value * _multiplier).ToString("F3",
                        CultureInfo.CurrentCulture), gradeBrush, gradePoint, plot, occupied, below:=True)
                End If
            End If
        Next

        ' Legend sample for tonnes: a short solid line left of its label.
        dc.DrawLine(New Pen(tonnageBrush, 2.5), New Point(plot.Left, 47), New Point(plot.Left + 30, 47))
        DrawText(dc, GradeTonnageDialog.T("Tonnes"), tonnageBrush, New Point(plot.Left + 38, 39))
        Dim gradeLegend = GradeTonnageDialog.T("MeanGrade") & If(_multiplier = 100, " (%)", "")
        DrawText(dc, gradeLegend, gradeBrush, New Point(plot.Right, 39), right:=True)
        ' Measured with the same font and size that DrawText uses, so the dashed sample ends 8
        ' units before the right-aligned grade legend.
        Dim gradeText As New FormattedText(gradeLegend, CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
            New Typeface("Segoe UI"), 12, gradeBrush, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        dc.DrawLine(New Pen(gradeBrush, 2.5) With {.DashStyle = DashStyles.Dash},
                    New Point(plot.Right - gradeText.Width - 38, 47),
                    New Point(plot.Right - gradeText.Width - 8, 47))
        DrawText(dc, GradeTonnageDialog.T("Cutoff") & If(_multiplier = 100, " (%)", ""),
                 ink, New Point(ActualWidth / 2, ActualHeight - 45), center:=True)
    End Sub

    Friend Structure AxisScale
        Public Minimum As Double
        Public Maximum As Double
        Public StepSize As Double
        Public Intervals As Integer
        Public Decimals As Integer
    End Structure

    Friend Shared Function CreateAxis(minimum As Double, maximum As Double) As AxisScale
        Dim spread = maximum - minimum
        ' A zero or negative spread is widened around the value: 5 to 5 becomes 4.5 to 5.5, 0 to 0
        ' becomes -0.5 to 0.5, and -5 to -5 becomes -5.5 to -4.5.
        If spread <= 0 Then
            spread = If(minimum = 0, 1.0, Math.Abs(minimum) * 0.2)
            minimum -= spread / 2.0
            maximum += spread / 2.0
        End If
        ' Base power of ten for a step that would give about four intervals; the candidates below
        ' multiply it.
        Dim magnitude = 10.0 ^ Math.Floor(Math.Log10(spread / 4.0))
        Dim best As New AxisScale()
        Dim bestScore = Double.PositiveInfinity
        For Each candidate In {1, 2, 3, 4, 5, 10}
            Dim [step] = candidate * magnitude
            Dim unit = 10.0 ^ Math.Floor(Math.Log10([step]))
            Dim decimals = Math.Max(0, -CInt(Math.Floor(Math.Log10(unit))))
            ' Pads 5% of the spread below the data, snaps down to the step's power of ten, and
            ' never goes below zero for non-negative data.
            Dim axisMinimum = Math.Floor((minimum - spread * 0.05) / unit) * unit
            If minimum >= 0 Then axisMinimum = Math.Max(0, axisMinimum)
            ' If snapping hit zero for positive data, the unpadded floor is used instead, so 120
            ' to 1000 starts at 100 rather than 0.
            If minimum > 0 AndAlso axisMinimum = 0 Then axisMinimum = Math.Floor(minimum / unit) * unit
            ' The tiny subtraction stops floating error from adding an interval when the padded
            ' top falls exactly on a step.
            Dim intervals = Math.Max(1, CInt(Math.Ceiling((maximum + spread * 0.05 - axisMinimum) / [step] - 1.0E-09)))
            Dim axisMaximum = axisMinimum + intervals * [step]
            ' Lower is better: fewer decimals, less unused range relative to the spread, and
            ' counts near five intervals; counts outside 4 to 8 get a heavy penalty. For 0 to
            ' 1000, step 200 spans 0 to 1200 in 6 intervals (score 0.225); step 300 ties and the
            ' earlier candidate stays, while step 100 needs 11 intervals and is penalized.
            Dim score = decimals * 0.5 + (axisMaximum - axisMinimum - spread) / spread + Math.Abs(intervals - 5) * 0.025
            If intervals < 4 OrElse intervals > 8 Then score += 10
            If score < bestScore Then
                bestScore = score
                best = New AxisScale With {.Minimum = axisMinimum, .Maximum = axisMaximum, .StepSize = [step],
                    .Intervals = intervals, .Decimals = decimals}
            End If
        Next
        Return best
    End Function

    Private Sub DrawAxis(dc As DrawingContext, plot As Rect, axis As AxisScale, brush As Brush,
        grid As Pen, right As Boolean)
        For i = 0 To axis.Intervals
            Dim y = plot.Bottom - CDbl(i) / CDbl(axis.Intervals) * plot.Height
            ' Rounding to the axis decimals removes floating noise from repeated step addition
            ' before formatting.
            Dim tickValue = Math.Round(axis.Minimum + i * axis.StepSize, Math.Min(15, axis.Decimals))
            ' Optional "#" digits drop trailing zeros, so with one decimal 0.0 prints as 0 and 0.2
            ' as 0.2.
            Dim format = If(axis.Decimals = 0, "#,0", "#,0." & New String("#"c, axis.Decimals))
            If Not right Then dc.DrawLine(grid, New Point(plot.Left, y), New Point(plot.Right, y))
            dc.DrawLine(New Pen(brush, 1), New Point(If(right, plot.Right, plot.Left), y),
                        New Point(If(right, plot.Right + 4, plot.Left - 4), y))
            DrawText(dc, tickValue.ToString(format, CultureInfo.CurrentCulture), brush,
                     New Point(If(right, plot.Right + 8, plot.Left - 8), y - 7), right:=Not right)
        Next
    End Sub

    Friend Shared Function SeriesColor(
        background As Color,
        preferred As Color) As Color
        Dim ink = SurfaceBoundaryPreview.MaximumContrastColor(background)
        ' Twenty-one candidates blend from the preferred colour (i = 0) toward the ink in 5%
        ' steps; the first one that SurfaceBoundaryPreview.ContrastColor returns unchanged at
        ' threshold 3 is used.
        For i = 0 To 20
            Dim fraction = CDbl(i) / 20.0
            Dim candidate = Color.FromRgb(
                CByte(preferred.R * (1 - fraction) + ink.R * fraction),
                CByte(preferred.G * (1 - fraction) + ink.G * fraction),
                CByte(preferred.B * (1 - fraction) + ink.B * fraction))
            If SurfaceBoundaryPreview.ContrastColor(background, candidate, 3) = candidate Then
                Return candidate
            End If
        Next
        ' If no blend qualifies, the preferred colour is returned as it is.
        Return preferred
    End Function

    Private Sub DrawValue(dc As DrawingContext, value As String, brush As Brush, point As Point,
        plot As Rect, occupied As List(Of Rect), below As Boolean)
        Dim text As New FormattedText(value, CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
            New Typeface("Segoe UI Semibold"), 11, brush, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        ' The label is centred on the point, placed above or below it, and clamped so it stays
        ' inside the plot rectangle.
        Dim labelRect As New Rect(
            Clamp(point.X - text.Width / 2.0 - 3.0, plot.Left, Math.Max(plot.Left, plot.Right - text.Width - 6.0)),
            Clamp(point.Y + If(below, 7.0, -text.Height - 9.0), plot.Top + 2.0, Math.Max(plot.Top + 2.0, plot.Bottom - text.Height - 6.0)),
            text.Width + 6.0, text.Height + 4.0)
        ' A label that would overlap one already placed is dropped rather than moved.
        If occupied.Any(Function(other) other.IntersectsWith(labelRect)) Then Return
        occupied.Add(labelRect)
        Dim background As SolidColorBrush =
            If(ChartBackground, TryCast(TryFindResource("ModelPreviewBackgroundBrush"), SolidColorBrush))
        ' The rounded background patch keeps the text readable where it crosses lines and grid.
        dc.DrawRoundedRectangle(If(background, Brushes.White),
                                Nothing, labelRect, 3, 3)
        dc.DrawText(text, New Point(labelRect.Left + 3, labelRect.Top + 2))
    End Sub

    Private Sub DrawText(dc As DrawingContext, value As String, brush As Brush, point As Point,
        Optional center As Boolean = False, Optional right As Boolean = False)
        Dim text As New FormattedText(value, CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
            New Typeface("Segoe UI"), 12, brush, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        ' The point is the left edge by default; center shifts it by half the measured width,
        ' right by the whole width.
        If center Then point.X -= text.Width / 2
        If right Then point.X -= text.Width
        dc.DrawText(text, point)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Outside the plot rectangle, or with no result, the tooltip is removed.
        If _result Is Nothing OrElse Not PlotRect().Contains(e.GetPosition(Me)) Then
            ToolTip = Nothing
            Return
        End If
        Dim plot = PlotRect()
        Dim fraction = Clamp((e.GetPosition(Me).X - plot.Left) / plot.Width, 0,
                                  1)
        Dim minCutoff = _result.Points(0).Cutoff
        Dim maxCutoff = _result.Points(_result.Points.Count - 1).Cutoff
        ' Converts the cursor's horizontal position back to a cutoff with the same linear mapping
        ' OnRender uses.
        Dim cutoff = minCutoff * (1 - fraction) + maxCutoff * fraction
        ' Picks the point nearest in cutoff; on a tie, OrderBy keeps the earlier point first.
        Dim best = _result.Points.OrderBy(Function(p) Math.Abs(p.Cutoff - cutoff)).First()
        ' Cutoff and grade are scaled for display, and a point without a grade shows a dash.
        ToolTip = GradeTonnageDialog.T("PointInfo", best.Cutoff * _multiplier,
                                       best.Tonnes, If(best.MeanGrade.HasValue,
                                        (best.MeanGrade.Value * _multiplier).ToString("F3", CultureInfo.CurrentCulture),
                                        "—"), best.Blocks)
    End Sub
End Class
