' Panel drawn as a card with a rounded outline of 12-unit corner arcs, whose grey follows the
' background's brightness, redrawn on each resize.
Imports System.Drawing.Drawing2D

Public Class RecMinCardPanel
    Inherits Panel

    Public Sub New()
        DoubleBuffered = True
        Padding = New Padding(14)
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' A brightness under 0.5 counts as a dark background and gets the darker grey.
        Dim isDark = BackColor.GetBrightness() < 0.5

        Using path As New GraphicsPath()
            Using borderPen As New Pen(If(isDark, Color.FromArgb(87, 89, 81), Color.FromArgb(212, 210, 204)))
                ' The half-pixel offset aligns the pen with pixel centres, and Max(1, ...) avoids
                ' a zero-size rectangle.
                Dim rect As New RectangleF(0.5F, 0.5F, Math.Max(1, Width - 1), Math.Max(1, Height - 1))
                Dim radius As Single = 12
                path.AddArc(rect.X, rect.Y, radius, radius, 180, 90)
                path.AddArc(rect.Right - radius, rect.Y, radius, radius, 270, 90)
                path.AddArc(rect.Right - radius, rect.Bottom - radius, radius, radius, 0, 90)
                path.AddArc(rect.X, rect.Bottom - radius, radius, radius, 90, 90)
                path.CloseFigure()
                e.Graphics.DrawPath(borderPen, path)
            End Using
        End Using
    End Sub
End Class
