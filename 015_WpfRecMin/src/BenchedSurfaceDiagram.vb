Imports System.Windows.Media
Imports GalvaRo.Earthworks.BenchedSurface

''' <summary>
''' Draws the cross-section of a benched surface: the face (at the steep
''' slope) above each bench's flat tread, with its lengths and slopes.
''' </summary>
Friend NotInheritable Class BenchedSurfaceDiagram

    ''' <summary>Clears the canvas and draws the wall described by the
    ''' parameters, formatting numbers with the given culture.</summary>
    Public Shared Sub Draw(canvas As System.Windows.Controls.Canvas,
                           p As BenchedSurfaceParameters,
                           culture As Globalization.CultureInfo,
                           text As Brush, muted As Brush, positive As Brush)

        canvas.Children.Clear()
        ' The larger of the run and the height is scaled to 195 px, keeping the aspect ratio:
        ' a 10 m run and a 5 m height give 195 px by 97.5 px. When both are zero, 0/0 yields
        ' NaN coordinates.
        Dim maximum = Math.Max(p.TotalHorizontalOffset, p.BenchHeight)
        Dim width = 195.0 * (p.TotalHorizontalOffset / maximum)    ' to-crest run
        Dim height = 195.0 * (p.BenchHeight / maximum)             ' wall height
        Dim flat = 195.0 * (p.FaceHorizontalOffset / maximum)      ' face run
        ' WPF y grows downward, so the crest is drawn above the toe by subtracting the height.
        Dim x0 = 35.0, yToe = 224.0          ' toe; y+ lies below the canvas
        Dim yCrest = yToe - height           ' upper bench corner

        ' Outline of the maximum cross-section: to-crest run and full wall.
        Stroke(canvas, x0, yToe, x0 + width, yToe, muted, dashed:=True)
        Stroke(canvas, x0 + width, yToe, x0 + width, yCrest, muted, dashed:=True)
        Stroke(canvas, x0, yCrest, x0 + width, yCrest, muted, dashed:=True)
        ' Mean slope, face at the steep slope above each bench's tread, and
        ' the flat tread itself.
        Stroke(canvas, x0, yToe, x0 + width, yCrest, text)
        ' The face rises from the toe to the crest over the face run; the tread continues flat
        ' to the full run.
        Stroke(canvas, x0, yToe, x0 + flat, yCrest, positive)
        Stroke(canvas, x0 + flat, yCrest, x0 + width, yCrest, positive)

        ' Length annotations: bench width, wall height and to-crest run.
        Caption(canvas, p.BenchWidth.ToString("0.##", culture) & " m",
                Math.Min(x0 + flat, 220), Math.Max(2.0, yCrest - 23.0), positive)
        Caption(canvas, p.BenchHeight.ToString("0.##", culture) & " m",
                x0 + width + 5, (yCrest + yToe) / 2, text)
        ' The run label sits 12 px below the toe line, shifted 15 px left to centre it
        ' roughly.
        Caption(canvas, p.TotalHorizontalOffset.ToString("0.##", culture) & " m",
                x0 + width / 2 - 15, yToe + 12, text)
        ' Slope annotations.
        Caption(canvas, p.MeanSlopeDegrees.ToString("0.##", culture) & "°",
                x0 + width * 0.55, yToe - height * 0.45, text)
        ' The face angle is placed at 30 % of the face run, inside the steep segment.
        Caption(canvas, p.FaceSlopeDegrees.ToString("0.##", culture) & "°",
                x0 + flat * 0.3, yToe - height * 0.65, positive)
    End Sub

    Private Shared Sub Stroke(canvas As System.Windows.Controls.Canvas,
                              x1 As Double, y1 As Double,
                              x2 As Double, y2 As Double, colour As Brush,
                              Optional dashed As Boolean = False)
        Dim line As New System.Windows.Shapes.Line With {
            .X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2,
            .Stroke = colour, .StrokeThickness = If(dashed, 1.0, 2.0)}
        ' Dash lengths scale with the stroke thickness, so at 1 px this gives 4 px dashes with
        ' 4 px gaps.
        If dashed Then line.StrokeDashArray = New DoubleCollection(New Double() {4, 4})
        canvas.Children.Add(line)
    End Sub

    Private Shared Sub Caption(canvas As System.Windows.Controls.Canvas,
                               value As String, x As Double, y As Double,
                               colour As Brush)
        Dim label As New System.Windows.Controls.TextBlock With {
            .Text = value, .Foreground = colour, .FontSize = 12}
        ' The coordinates give the label's top-left corner, not its centre.
        System.Windows.Controls.Canvas.SetLeft(label, x)
        System.Windows.Controls.Canvas.SetTop(label, y)
        canvas.Children.Add(label)
    End Sub
End Class
