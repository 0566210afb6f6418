' Chooses where to place a measurement panel inside a drawing area. The current position and the
' four corners, each kept 8 pixels from the edges, are scored. The choice avoids the mouse and the
' measured segment from a to b.
Option Strict On
Option Explicit On

Imports System.Drawing

Public NotInheritable Class MeasurementPanelLayout
    Public Shared Function Place(area As Size, panel As Size, current As Rectangle?, mouse As PointF, a As PointF, b As PointF) As Rectangle
        ' Panel size is capped to the area less 16 pixels of margin, never below 1.
        Dim w = Math.Min(panel.Width, Math.Max(1, area.Width - 16))
        Dim h = Math.Min(panel.Height, Math.Max(1, area.Height - 16))
        Dim mx = Math.Max(8, area.Width - w - 8)
        Dim my = Math.Max(8, area.Height - h - 8)
        Dim candidates As New List(Of Rectangle)
        ' The clamped current position is tried first, so ties keep the panel where it is.
        If current IsNot Nothing Then candidates.Add(New Rectangle(Clamp(current.Value.X, 8, mx), Clamp(current.Value.Y, 8, my), w, h))

        For Each x In {8, mx}
            For Each y In {8, my}
                candidates.Add(New Rectangle(x, y, w, h))
            Next
        Next

        Dim selected = candidates(0)
        Dim score = Double.PositiveInfinity

        For i = 0 To candidates.Count - 1
            Dim rect = candidates(i)
            Dim avoid = rect
            Dim reserve = New RectangleF(rect.X, rect.Y, rect.Width, rect.Height)
            avoid.Inflate(45, 45)
            reserve.Inflate(18.0F, 18.0F)
            ' A mouse within 45 pixels of the panel outweighs any segment overlap.
            Dim n As Double = If(avoid.Contains(Point.Round(mouse)), 100000.0, 0.0)

            If IsFinite(a.X) AndAlso IsFinite(a.Y) AndAlso IsFinite(b.X) AndAlso IsFinite(b.Y) Then
                ' The segment is sampled at 41 evenly spaced points; each one within 18 pixels of
                ' the panel adds 1000.
                For [step] = 0 To 40
                    Dim t = [step] / 40.0
                    If reserve.Contains(CSng(a.X + (CDbl(b.X) - CDbl(a.X)) * t), CSng(a.Y + (CDbl(b.Y) - CDbl(a.Y)) * t)) Then n += 1000.0
                Next
            End If

            ' Adding the index breaks ties in favour of earlier candidates, and the strict
            ' comparison keeps the first minimum.
            n += i
            If n < score Then
                score = n
                selected = rect
            End If
        Next

        Return selected
    End Function
End Class
