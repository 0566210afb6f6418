Imports System.Drawing

''' <summary>
''' Region testing for polygonal selection regions. A region is closed
''' implicitly: its last vertex connects back to the first.
''' </summary>
Friend NotInheritable Class GeometrySelectionRegion

    ''' <summary>
    ''' Z component of (b − a) × (c − a), computed in Double. It is positive when c lies left of a→b
    ''' and zero when the three points are collinear.
    ''' </summary>
    Private Shared Function Cross(a As PointF, b As PointF, c As PointF) As Double
        Return (CDbl(b.X) - a.X) * (c.Y - a.Y) - (CDbl(b.Y) - a.Y) * (c.X - a.X)
    End Function

    ''' <summary>
    ''' A region needs at least three vertices; otherwise the shape degenerates
    ''' into a point or a segment. Zero-area regions, e.g. three collinear
    ''' vertices, are rejected as well.
    ''' </summary>
    Friend Shared Function Valid(polygon As PointF()) As Boolean
        ' Any non-finite coordinate makes the region invalid.
        If polygon.Length >= 3 AndAlso Not polygon.Any(Function(p) Not IsFinite(p.X) OrElse
                                                                     Not IsFinite(p.Y)) Then
            Dim area = 0.0
            ' The fan from vertex 0 sums twice the signed area. For example, the unit square
            ' (0,0),(1,0),(1,1),(0,1) gives 1 + 1 = 2, and the threshold is compared against this
            ' doubled value.
            For i = 1 To polygon.Length - 2
                area += Cross(polygon(0), polygon(i), polygon(i + 1))
            Next
            Return Math.Abs(area) > 0.0001
        End If
        Return False
    End Function


    ''' <summary>
    ''' Point-in-polygon ray casting, with points on the boundary counted as
    ''' inside.
    ''' </summary>
    Friend Shared Function Contains(polygon As PointF(), point As PointF) As Boolean
        Dim inside As Boolean = False
        For i As Integer = 0 To polygon.Length - 1
            Dim a = polygon(i), b = polygon((i + 1) Mod polygon.Length)
            ' The boundary check runs first, so points on edges or vertices count as inside
            ' without depending on the parity test.
            If OnSegment(a, b, point) Then Return True
            ' The strict > on both endpoints skips horizontal edges, so the division never has a
            ' zero denominator.
            If ((a.Y > point.Y) <> (b.Y > point.Y)) AndAlso
                    (point.X < (CDbl(b.X) - a.X) * (point.Y - a.Y) / (CDbl(b.Y) - a.Y) + a.X) _
            Then inside = Not inside
        Next
        Return inside
    End Function

    Private Shared Function OnSegment(a As PointF, b As PointF, p As PointF) As Boolean
        Const Tolerance As Double = 0.00001
        ' The tolerance applies to the raw cross product, which grows with segment length, not to
        ' a distance.
        Return Math.Abs(Cross(a, b, p)) <= Tolerance _
               AndAlso p.X >= Math.Min(a.X, b.X) - Tolerance AndAlso p.X <= Math.Max(a.X, b.X) + Tolerance _
               AndAlso p.Y >= Math.Min(a.Y, b.Y) - Tolerance AndAlso p.Y <= Math.Max(a.Y, b.Y) + Tolerance
    End Function

    Private Shared Function Intersects(a As PointF, b As PointF, c As PointF, d As PointF) As Boolean
        Dim t1 = Cross(a, b, c), t2 = Cross(a, b, d), t3 = Cross(c, d, a), t4 = Cross(c, d, b)
        ' Strict signs detect proper crossings. Touching or collinear overlap falls through to the
        ' OnSegment checks.
        If ((t1 > 0 AndAlso t2 < 0) OrElse (t1 < 0 AndAlso t2 > 0)) AndAlso
           ((t3 > 0 AndAlso t4 < 0) OrElse (t3 < 0 AndAlso t4 > 0)) Then Return True
        Return OnSegment(a, b, c) OrElse OnSegment(a, b, d) OrElse OnSegment(c, d, a) OrElse OnSegment(c, d, b)
    End Function

    ''' <summary>
    ''' True when the region contains any entity point, or any entity edge
    ''' crosses a region edge, or — for faces — a region vertex lies inside the face.
    ''' </summary>
    Friend Shared Function Matches(region As PointF(), points As PointF(), face As Boolean) As Boolean
        If points.Length = 0 OrElse points.Any(Function(p) IsFinite(p.X) = False OrElse IsFinite(p.Y) = False) Then Return False
        Dim inPoints = points.Select(Function(p) Contains(region, p)).ToArray()
        If inPoints.Any(Function(value) value) Then Return True
        ' Faces include the closing edge from the last point back to the first. Lines do not.
        For i As Integer = 0 To If(face, points.Length, points.Length - 1) - 1
            For j As Integer = 0 To region.Length - 1
                If Intersects(points(i), points((i + 1) Mod points.Length), region(j), region((j + 1) Mod region.Length)) Then Return True
            Next
        Next
        ' Catches a region lying wholly inside a face, where no entity point is inside and no
        ' edges cross.
        Return face AndAlso region.Any(Function(p) Contains(points, p))
    End Function

End Class
