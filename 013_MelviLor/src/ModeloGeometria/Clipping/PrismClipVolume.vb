' Clips triangles and line segments against an unbounded prism, formed by a contour swept along a
' direction. The constructor builds a unit frame perpendicular to that direction and projects the
' contour into it as a 2D polygon. Every later query projects its 3D input into the same frame, so
' each prism test becomes a 2D point-in-polygon test. Triangles are first cut by the infinite line
' through each polygon edge, and each piece is then kept or dropped by testing its vertex average.
' Segments are cut where they cross polygon edges, and each piece is kept or dropped by testing
' its midpoint, according to ClipKeepMode.
Imports System.Threading
Imports System.Windows.Media.Media3D
Imports Point = System.Windows.Point

Namespace ModeloGeometria.Clipping
Public Class PrismClipVolume

    ''' <summary>
    ''' Holds a vertex's projected position along with its 3D position, colour and data value, so
    ''' that a split can interpolate all of them at one parameter. Only Point2D is used in the split
    ''' tests, so it must already be expressed in this volume's frame, as produced by ProjectTo2D.
    ''' </summary>
    Public Structure ClipVertex
        Public Point2D As Point

        Public GeoPoint3D As GarmeRen.Point3D

        Public ColorArgb As Integer

        Public DataValue As Single

        Public Sub New(point2D As Point, GeoPoint3D As GarmeRen.Point3D, colorArgb As Integer, dataValue As Single)
            Me.Point2D = point2D
            Me.GeoPoint3D = GeoPoint3D
            Me.ColorArgb = colorArgb
            Me.DataValue = dataValue
        End Sub
    End Structure

    ''' <summary>
    ''' One piece of a clipped segment; both endpoints lie on the original 3D segment.
    ''' </summary>
    Public Structure ClippedSegment3D
        Public StartPoint As GarmeRen.Point3D

        Public EndPoint As GarmeRen.Point3D

        Public Sub New(startPoint As GarmeRen.Point3D, endPoint As GarmeRen.Point3D)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub
    End Structure

    Private ReadOnly _definition As ClipDefinition

    ''' <summary>
    ''' The first contour point, which becomes (0,0) in the 2D frame.
    ''' </summary>
    Private ReadOnly _origin As GarmeRen.Point3D

    ''' <summary>
    ''' Unit axis perpendicular to the direction and to AxisV; projected X coordinates are measured
    ''' along it.
    ''' </summary>
    Private ReadOnly _axisU As Vector3D

    Private ReadOnly _axisV As Vector3D

    Private ReadOnly _direction As Vector3D

    ''' <summary>
    ''' Set once, at the end of the constructor.
    ''' </summary>
    Private _IsValid As Boolean

    ''' <summary>
    ''' The contour in the 2D frame, in its original order; edge i runs from vertex i to vertex (i +
    ''' 1) Mod Count.
    ''' </summary>
    Private ReadOnly _polygon As List(Of Point)

    Public ReadOnly Property IsValid As Boolean
        Get
            Return _IsValid
        End Get
    End Property

    ''' <summary>
    ''' The order of steps matters: origin and axes must be set before ProjectTo2D runs, and the
    ''' polygon must be filled before ValidatePolygon reads it.
    ''' </summary>
    Public Sub New(definition As ClipDefinition)
        If definition Is Nothing Then
            Throw New ArgumentNullException(NameOf(definition))
        End If

        _definition = definition
        _direction = definition.Direction
        _origin = definition.Contour(0)
        PrismClipVolume.BuildLocalAxes(_direction, _axisU, _axisV)
        _polygon = New List(Of Point)()

        For Each point3D As GarmeRen.Point3D In definition.Contour
            Dim projected As Point = ProjectTo2D(point3D)
            _polygon.Add(projected)
        Next

        _IsValid = ValidatePolygon()
    End Sub

    Public ReadOnly Property Origin As GarmeRen.Point3D
        Get
            Return _origin
        End Get
    End Property

    Public ReadOnly Property AxisU As Vector3D
        Get
            Return _axisU
        End Get
    End Property

    Public ReadOnly Property AxisV As Vector3D
        Get
            Return _axisV
        End Get
    End Property

    Public ReadOnly Property Direction As Vector3D
        Get
            Return _direction
        End Get
    End Property

    Public ReadOnly Property Polygon2D As IReadOnlyList(Of Point)
        Get
            Return _polygon
        End Get
    End Property

    ''' <summary>
    ''' Rejects fewer than three vertices, a near-zero area and crossing edges. Near-zero area
    ''' covers cases such as a contour that lies in a plane containing the direction, which
    ''' collapses to a line. Either winding is accepted because only the absolute area is checked.
    ''' </summary>
    Private Function ValidatePolygon() As Boolean
        If _polygon Is Nothing OrElse _polygon.Count < 3 Then
            Return False
        End If

        Dim area As Double = CalculateSignedArea()
        If Math.Abs(area) < 0.000000001 Then
            Return False
        End If

        If HasSelfIntersections() Then
            Return False
        End If

        Return True
    End Function

    Public Function ContainsProjected(point As Point) As Boolean
        Return PointInPolygon(point)
    End Function

    ''' <summary>
    ''' Splits a polygon by the infinite line from lineA to lineB, not just by the segment between
    ''' them. Cross is positive on the left of that line, so left vertices go to sideA and right
    ''' vertices to sideB; vertices within 1e-10 of the line go to both. When an edge strictly
    ''' crosses the line, the crossing point is appended to both sides right after the current
    ''' vertex, which keeps each side in cyclic order. Example: current 2 and next −1 give factor
    ''' 2/3, two thirds of the way toward next.
    ''' </summary>
    Private Shared Sub SplitPolygonByLine(source As List(Of ClipVertex), lineA As Point, lineB As Point, ByRef sideA As List(Of ClipVertex), ByRef sideB As List(Of ClipVertex))
        sideA = New List(Of ClipVertex)()
        sideB = New List(Of ClipVertex)()

        If source Is Nothing OrElse source.Count < 3 Then
            Return
        End If

        For i As Integer = 0 To source.Count - 1
            Dim j As Integer = (i + 1) Mod source.Count
            Dim current As ClipVertex = source(i)
            Dim [next] As ClipVertex = source(j)
            Dim currentValue As Double = PrismClipVolume.Cross(lineA, lineB, current.Point2D)
            Dim nextValue As Double = PrismClipVolume.Cross(lineA, lineB, [next].Point2D)
            If currentValue >= -0.0000000001 Then
                sideA.Add(current)
            End If

            If currentValue <= 0.0000000001 Then
                sideB.Add(current)
            End If

            ' An edge that only touches the line within tolerance is not a crossing, because its
            ' touching vertex has already been added to both sides.
            Dim crossesLine As Boolean = (currentValue > 0.0000000001 AndAlso nextValue < -0.0000000001) OrElse (currentValue < -0.0000000001 AndAlso nextValue > 0.0000000001)
            If crossesLine Then
                Dim factor As Double = currentValue / (currentValue - nextValue)
                Dim intersection As ClipVertex = PrismClipVolume.InterpolateClipVertex(current, [next], factor)
                sideA.Add(intersection)
                sideB.Add(intersection)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Interpolates linearly at t for the 2D point, the 3D point and the data value; colour is
    ''' interpolated separately per channel.
    ''' </summary>
    Private Shared Function InterpolateClipVertex(a As ClipVertex, b As ClipVertex, t As Double) As ClipVertex
        Dim point2D As Point = New Point(a.Point2D.X + (b.Point2D.X - a.Point2D.X) * t, a.Point2D.Y + (b.Point2D.Y - a.Point2D.Y) * t)
        Dim geoPoint3D As GarmeRen.Point3D = New GarmeRen.Point3D(a.GeoPoint3D.X + (b.GeoPoint3D.X - a.GeoPoint3D.X) * t, a.GeoPoint3D.Y + (b.GeoPoint3D.Y - a.GeoPoint3D.Y) * t, a.GeoPoint3D.Z + (b.GeoPoint3D.Z - a.GeoPoint3D.Z) * t)
        Dim dataValue As Single = CSng(a.DataValue + (b.DataValue - a.DataValue) * t)
        Dim colorArgb As Integer = InterpolateArgb(a.ColorArgb, b.ColorArgb, t)
        Return New ClipVertex(point2D, geoPoint3D, colorArgb, dataValue)
    End Function

    ''' <summary>
    ''' A colour value of 0 is treated as absent, so the other colour is returned unchanged rather
    ''' than faded toward 0. Otherwise each channel is interpolated on its own and rounded by CInt.
    ''' Example: red 100 and 200 at t = 0.25 give 125.
    ''' </summary>
    Private Shared Function InterpolateArgb(colorA As Integer, colorB As Integer, t As Double) As Integer
        If colorA = colorB Then
            Return colorA
        End If

        If colorA = 0 Then
            Return colorB
        End If

        If colorB = 0 Then
            Return colorA
        End If

        Dim a As Color = Color.FromArgb(colorA)
        Dim b As Color = Color.FromArgb(colorB)
        Dim alpha As Integer = CInt(CInt(a.A) + (CInt(b.A) - CInt(a.A)) * t)
        Dim red As Integer = CInt(CInt(a.R) + (CInt(b.R) - CInt(a.R)) * t)
        Dim green As Integer = CInt(CInt(a.G) + (CInt(b.G) - CInt(a.G)) * t)
        Dim blue As Integer = CInt(CInt(a.B) + (CInt(b.B) - CInt(a.B)) * t)
        Return Color.FromArgb(alpha, red, green, blue).ToArgb()
    End Function

    ''' <summary>
    ''' After PartitionTriangle, no piece crosses any polygon edge line. The triangle is convex and
    ''' each split of a convex piece by a line stays convex, so every piece lies wholly inside or
    ''' wholly outside the polygon. Its vertex average lies inside the piece, which makes a single
    ''' containment test enough. The default token passed here never cancels.
    ''' </summary>
    Public Function ClipTriangle(v0 As ClipVertex, v1 As ClipVertex, v2 As ClipVertex, mode As ClipKeepMode) As List(Of List(Of ClipVertex))
        Dim partitions As List(Of List(Of ClipVertex)) = PartitionTriangle(v0, v1, v2, Nothing)
        Dim clippedPolygons As List(Of List(Of ClipVertex)) = New List(Of List(Of ClipVertex))()

        For Each polygon In partitions
            If polygon Is Nothing OrElse polygon.Count < 3 Then
                Continue For
            End If

            Dim centroid As Point = PolygonCentroid(polygon)
            Dim containsCentroid As Boolean = ContainsProjected(centroid)
            Dim shouldKeep As Boolean = If(mode = ClipKeepMode.Inside, containsCentroid, Not containsCentroid)
            If shouldKeep Then
                clippedPolygons.Add(polygon)
            End If
        Next

        Return clippedPolygons
    End Function

    ''' <summary>
    ''' Each pass over a contour edge replaces the working list with both halves of every current
    ''' piece. The number of pieces can therefore grow with every edge. The cancellation token is
    ''' checked once per edge, and the loop stops early once no pieces remain.
    ''' </summary>
    Public Function PartitionTriangle(v0 As ClipVertex, v1 As ClipVertex, v2 As ClipVertex, Optional cancellation As CancellationToken = Nothing) As List(Of List(Of ClipVertex))
        Dim polygons As List(Of List(Of ClipVertex)) = New List(Of List(Of ClipVertex))() From {
            New List(Of ClipVertex)() From {v0, v1, v2}
        }
        For eraserIndex As Integer = 0 To _polygon.Count - 1
            cancellation.ThrowIfCancellationRequested()
            Dim afterIndex As Integer = (eraserIndex + 1) Mod _polygon.Count
            Dim eraserA As Point = _polygon(eraserIndex)
            Dim eraserB As Point = _polygon(afterIndex)
            Dim splitPolygons As List(Of List(Of ClipVertex)) = New List(Of List(Of ClipVertex))()
            For Each polygon In polygons
                If polygon Is Nothing OrElse polygon.Count < 3 Then
                    Continue For
                End If

                Dim sideA As List(Of ClipVertex) = Nothing
                Dim sideB As List(Of ClipVertex) = Nothing
                PrismClipVolume.SplitPolygonByLine(polygon, eraserA, eraserB, sideA, sideB)
                ' A piece lying wholly on one side reappears whole on that side. The other side
                ' receives only vertices touching the line, which this count check discards.
                If sideA IsNot Nothing AndAlso sideA.Count >= 3 Then
                    splitPolygons.Add(PrismClipVolume.RemoveDuplicateVertices(sideA))
                End If

                If sideB IsNot Nothing AndAlso sideB.Count >= 3 Then
                    splitPolygons.Add(PrismClipVolume.RemoveDuplicateVertices(sideB))
                End If
            Next

            polygons = splitPolygons
            If polygons.Count = 0 Then
                Exit For
            End If
        Next

        Return polygons
    End Function

    ''' <summary>
    ''' Drops each vertex within 1e-9 of the previous kept one (squared distance 1e-18), then drops
    ''' the last vertex if it repeats the first. Such repeats arise when a split point lands on an
    ''' existing vertex. The result can have fewer than three vertices, and later count checks in
    ''' both callers skip such results.
    ''' </summary>
    Private Shared Function RemoveDuplicateVertices(source As List(Of ClipVertex)) As List(Of ClipVertex)
        Dim cleaned As List(Of ClipVertex) = New List(Of ClipVertex)()
        If source Is Nothing Then
            Return cleaned
        End If

        For Each vertex In source
            If cleaned.Count = 0 Then
                cleaned.Add(vertex)
                Continue For
            End If

            Dim last As ClipVertex = cleaned.Last()
            Dim dx As Double = last.Point2D.X - vertex.Point2D.X
            Dim dy As Double = last.Point2D.Y - vertex.Point2D.Y
            If dx * dx + dy * dy > 0.000000000000000001 Then
                cleaned.Add(vertex)
            End If
        Next

        If cleaned.Count > 2 Then
            Dim first As ClipVertex = cleaned.First()
            Dim last As ClipVertex = cleaned.Last()
            Dim dx As Double = first.Point2D.X - last.Point2D.X
            Dim dy As Double = first.Point2D.Y - last.Point2D.Y
            If dx * dx + dy * dy <= 0.000000000000000001 Then
                cleaned.RemoveAt(cleaned.Count - 1)
            End If
        End If

        Return cleaned
    End Function

    ''' <summary>
    ''' Returns the plain vertex average, not the area centroid; for the convex pieces passed here
    ''' it still lies inside the piece. Callers pass only lists of three or more vertices.
    ''' </summary>
    Private Shared Function PolygonCentroid(vertices As List(Of ClipVertex)) As Point
        Dim sumX As Double = 0
        Dim sumY As Double = 0
        For Each vertex In vertices
            sumX += vertex.Point2D.X
            sumY += vertex.Point2D.Y
        Next

        Return New Point(sumX / vertices.Count, sumY / vertices.Count)
    End Function

    ''' <summary>
    ''' Shoelace formula, positive for counter-clockwise order in the U/V frame. Example:
    ''' (0,0),(1,0),(1,1),(0,1) gives 1.
    ''' </summary>
    Private Function CalculateSignedArea() As Double
        Dim area As Double = 0
        Dim pointsCount As Integer = _polygon.Count
        For i As Integer = 0 To pointsCount - 1
            Dim j As Integer = (i + 1) Mod pointsCount
            area += _polygon(i).X * _polygon(j).Y
            area -= _polygon(j).X * _polygon(i).Y
        Next

        Return area / 2.0
    End Function

    ''' <summary>
    ''' Compares each edge with every later edge that shares no vertex with it; the edge pair i = 0
    ''' and j = last is skipped because those edges meet at vertex 0. Only strict crossings count,
    ''' so edges that merely touch or overlap collinearly are not reported. With four vertices, the
    ''' only pairs compared are edges 0 and 2, and edges 1 and 3.
    ''' </summary>
    Private Function HasSelfIntersections() As Boolean
        Dim pointsCount As Integer = _polygon.Count
        For i As Integer = 0 To pointsCount - 1
            Dim iNext As Integer = (i + 1) Mod pointsCount
            Dim p1 As Point = _polygon(i)
            Dim p2 As Point = _polygon(iNext)
            For j As Integer = i + 1 To pointsCount - 1
                Dim jNext As Integer = (j + 1) Mod pointsCount
                If i = j OrElse iNext = j OrElse jNext = i Then
                    Continue For
                End If

                If i = 0 AndAlso jNext = 0 Then
                    Continue For
                End If

                Dim q1 As Point = _polygon(j)
                Dim q2 As Point = _polygon(jNext)
                If PrismClipVolume.SegmentsIntersect(p1, p2, q1, q2) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' A segment lying wholly inside the polygon is caught by the endpoint test. Otherwise the
    ''' segment must cross or touch some polygon edge in the projected plane.
    ''' </summary>
    Public Function IntersectsSegment(startPoint As GarmeRen.Point3D, endPoint As GarmeRen.Point3D) As Boolean
        Dim startPoint2D As Point = ProjectTo2D(startPoint)
        Dim endPoint2D As Point = ProjectTo2D(endPoint)
        Dim globalCheck = PointInPolygon(startPoint2D) OrElse PointInPolygon(endPoint2D)
        If globalCheck Then
            Return True
        End If

        For i As Integer = 0 To _polygon.Count - 1
            Dim polygonA As Point = _polygon(i)
            Dim polygonB As Point = _polygon((i + 1) Mod _polygon.Count)
            Dim parameter As Double
            If TrySegmentIntersectionParameter(startPoint2D, endPoint2D, polygonA, polygonB, parameter) Then
                Return True
            End If

            ' Catches contact that the parameter test misses, such as collinear overlap, where the
            ' denominator is zero and that test returns false.
            If PointOnSegment(startPoint2D, polygonA, polygonB) OrElse PointOnSegment(endPoint2D, polygonA, polygonB) OrElse PointOnSegment(polygonA, startPoint2D, endPoint2D) OrElse PointOnSegment(polygonB, startPoint2D, endPoint2D) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The absolute cross product equals the distance from p to the line times the segment length.
    ''' For segments longer than 1, the threshold therefore means a perpendicular distance of about
    ''' 1e-7. The bounding-box check, with the same margin, then restricts p to the segment's
    ''' extent.
    ''' </summary>
    Private Shared Function PointOnSegment(p As Point, a As Point, b As Point) As Boolean
        Dim segmentLength As Double = (b - a).Length
        Dim cross As Double = Math.Abs(PrismClipVolume.Cross(a, b, p))
        If cross > 0.0000001 * Math.Max(1.0, segmentLength) Then
            Return False
        End If

        Return p.X >= Math.Min(a.X, b.X) - 0.0000001 AndAlso p.X <= Math.Max(a.X, b.X) + 0.0000001 AndAlso p.Y >= Math.Min(a.Y, b.Y) - 0.0000001 AndAlso p.Y <= Math.Max(a.Y, b.Y) + 0.0000001
    End Function

    ''' <summary>
    ''' Cut parameters are collected along the segment, sorted and merged within 1e-7, and each
    ''' sub-interval is kept or dropped by testing its midpoint. Example: from (−1,0.5) to (2,0.5)
    ''' against the unit square, the crossings at 1/3 and 2/3 give cuts 0, 1/3, 2/3, 1, and Inside
    ''' keeps only [1/3, 2/3]. Kept pieces that are next to each other are returned separately, not
    ''' joined.
    ''' </summary>
    Public Function ClipSegment(startPoint As GarmeRen.Point3D, endPoint As GarmeRen.Point3D, mode As ClipKeepMode) As List(Of ClippedSegment3D)
        Dim clippedSegments As List(Of ClippedSegment3D) = New List(Of ClippedSegment3D)()
        Dim startPoint2D As Point = ProjectTo2D(startPoint)
        Dim endPoint2D As Point = ProjectTo2D(endPoint)
        Dim cutParameters As List(Of Double) = New List(Of Double) From {
            0,
            1
        }
        For i As Integer = 0 To _polygon.Count - 1
            Dim polygonA As Point = _polygon(i)
            Dim polygonB As Point = _polygon((i + 1) Mod _polygon.Count)
            Dim parameter As Double
            If Not PrismClipVolume.TrySegmentIntersectionParameter(startPoint2D, endPoint2D, polygonA, polygonB, parameter) Then
                Continue For
            End If

            ' Cuts next to either end are ignored because 0 and 1 are already in the list.
            If parameter > 0.0000001 AndAlso parameter < 0.9999999 Then
                cutParameters.Add(parameter)
            End If
        Next

        cutParameters = cutParameters.OrderBy(Function(x) x).ToList()
        Dim mergedParameters As List(Of Double) = New List(Of Double)()
        For Each param In cutParameters
            If mergedParameters.Count = 0 OrElse Math.Abs((param - mergedParameters.Last())) > 0.0000001 Then
                mergedParameters.Add(param)
            End If
        Next

        For i As Integer = 0 To mergedParameters.Count - 2
            Dim t0 As Double = mergedParameters(i)
            Dim t1 As Double = mergedParameters(i + 1)
            If t1 - t0 <= 0.0000001 Then
                Continue For
            End If

            Dim midT As Double = (t0 + t1) / 2.0
            ' Projection is affine, so interpolating in 3D and then projecting gives the same
            ' point as interpolating in 2D.
            Dim midPoint As GarmeRen.Point3D = PrismClipVolume.InterpolatePoint(startPoint, endPoint, midT)
            Dim containsMid As Boolean = Contains(midPoint)
            Dim shouldKeep As Boolean = If(mode = ClipKeepMode.Inside, containsMid, Not containsMid)
            If Not shouldKeep Then
                Continue For
            End If

            Dim clippedStart As GarmeRen.Point3D = PrismClipVolume.InterpolatePoint(startPoint, endPoint, t0)
            Dim clippedEnd As GarmeRen.Point3D = PrismClipVolume.InterpolatePoint(startPoint, endPoint, t1)
            clippedSegments.Add(New ClippedSegment3D(clippedStart, clippedEnd))
        Next

        Return clippedSegments
    End Function

    ''' <summary>
    ''' Solves a + t·r = c + u·s using 2D cross products, where t runs along a→b and u along c→d.
    ''' Both must lie in [0,1] with 1e-10 slack, and t is then clamped. Example: a(0,0), b(2,0),
    ''' c(1,−1), d(1,1) give a denominator of 4 and t = u = 0.5. Parallel or collinear segments
    ''' return False.
    ''' </summary>
    Private Shared Function TrySegmentIntersectionParameter(a As Point, b As Point, c As Point, d As Point, ByRef t As Double) As Boolean
        Dim rX As Double = b.X - a.X
        Dim rY As Double = b.Y - a.Y
        Dim sX As Double = d.X - c.X
        Dim sY As Double = d.Y - c.Y
        Dim denominator As Double = rX * sY - rY * sX
        If Math.Abs(denominator) < 0.0000000001 Then
            Return False
        End If

        Dim qpX As Double = c.X - a.X
        Dim qpY As Double = c.Y - a.Y
        Dim parameter As Double = (qpX * sY - qpY * sX) / denominator
        Dim edgeParameter As Double = (qpX * rY - qpY * rX) / denominator
        If parameter < -0.0000000001 OrElse parameter > 1.0000000001 Then
            Return False
        End If

        If edgeParameter < -0.0000000001 OrElse edgeParameter > 1.0000000001 Then
            Return False
        End If

        t = Math.Max(0.0, Math.Min(1.0, parameter))
        Return True
    End Function

    Private Shared Function InterpolatePoint(a As GarmeRen.Point3D, b As GarmeRen.Point3D, t As Double) As GarmeRen.Point3D
        Return New GarmeRen.Point3D(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t, a.Z + (b.Z - a.Z) * t)
    End Function

    ''' <summary>
    ''' True only when each segment's endpoints lie strictly on opposite sides of the other
    ''' segment's line, so endpoint contact and collinear overlap give False.
    ''' </summary>
    Private Shared Function SegmentsIntersect(p1 As Point, p2 As Point, q1 As Point, q2 As Point) As Boolean
        Dim d1 As Double = PrismClipVolume.Cross(p1, p2, q1)
        Dim d2 As Double = PrismClipVolume.Cross(p1, p2, q2)
        Dim d3 As Double = PrismClipVolume.Cross(q1, q2, p1)
        Dim d4 As Double = PrismClipVolume.Cross(q1, q2, p2)
        Dim properCrossing As Boolean = (d1 > 0.0000000001 AndAlso d2 < -0.0000000001) OrElse (d1 < -0.0000000001 AndAlso d2 > 0.0000000001)
        Dim secondProperCrossing As Boolean = (d3 > 0.0000000001 AndAlso d4 < -0.0000000001) OrElse (d3 < -0.0000000001 AndAlso d4 > 0.0000000001)
        Return properCrossing AndAlso secondProperCrossing
    End Function

    ''' <summary>
    ''' The z component of (b−a)×(c−a): positive when c is left of a→b, and its magnitude is twice
    ''' the triangle's area.
    ''' </summary>
    Private Shared Function Cross(a As Point, b As Point, c As Point) As Double
        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function

    ''' <summary>
    ''' Dot products with the two orthonormal axes discard the component along the direction. Every
    ''' point on a line parallel to the direction therefore maps to the same 2D point, which is what
    ''' makes the volume an unbounded prism.
    ''' </summary>
    Public Function ProjectTo2D(point As GarmeRen.Point3D) As Point
        Dim relative As Vector3D = New Vector3D(point.X - _origin.X, point.Y - _origin.Y, point.Z - _origin.Z)
        Dim projectedX As Double = Vector3D.DotProduct(relative, _axisU)
        Dim projectedY As Double = Vector3D.DotProduct(relative, _axisV)
        Return New Point(projectedX, projectedY)
    End Function

    Public Function Contains(point As GarmeRen.Point3D) As Boolean
        Dim projected As Point = ProjectTo2D(point)
        Return PointInPolygon(projected)
    End Function

    ''' <summary>
    ''' The reference vector is Z unless the direction is nearly parallel to Z (|z| ≥ 0.9), in which
    ''' case Y is used so the cross product stays well away from zero. Example: direction (0,0,5)
    ''' uses Y, giving U = (1,0,0) and V = (0,1,0).
    ''' </summary>
    Private Shared Sub BuildLocalAxes(direction As Vector3D, ByRef axisU As Vector3D, ByRef axisV As Vector3D)
        Dim normalizedDirection As Vector3D = direction
        normalizedDirection.Normalize()
        Dim referenceVector As Vector3D
        If Math.Abs(normalizedDirection.Z) < 0.9 Then
            referenceVector = New Vector3D(0, 0, 1)
        Else
            referenceVector = New Vector3D(0, 1, 0)
        End If

        axisU = Vector3D.CrossProduct(referenceVector, normalizedDirection)
        axisU.Normalize()
        axisV = Vector3D.CrossProduct(normalizedDirection, axisU)
        axisV.Normalize()
    End Sub

    ''' <summary>
    ''' Even-odd ray cast toward +X, with j trailing i so that each pair is one polygon edge. The
    ''' half-open straddle test counts a vertex at the ray's height only once. It also guarantees
    ''' that straddling edges have different Y values, so the division is never by zero. Points
    ''' exactly on the boundary may land on either side.
    ''' </summary>
    Private Function PointInPolygon(point As Point) As Boolean
        If _polygon Is Nothing OrElse _polygon.Count < 3 Then
            Return False
        End If

        Dim inside As Boolean = False
        Dim j As Integer = _polygon.Count - 1
        For i As Integer = 0 To _polygon.Count - 1
            Dim current As Point = _polygon(i)
            Dim [next] As Point = _polygon(j)
            Dim intersects As Boolean = (current.Y > point.Y) <> ([next].Y > point.Y)
            If intersects AndAlso point.X < ([next].X - current.X) * (point.Y - current.Y) / ([next].Y - current.Y) + current.X Then
                inside = Not inside
            End If

            j = i
        Next

        Return inside
    End Function
End Class
End Namespace
