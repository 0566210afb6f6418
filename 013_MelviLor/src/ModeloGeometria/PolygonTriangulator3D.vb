' Splits a planar 3D polygon, given as an ordered vertex list, into triangles by ear clipping and
' returns them as index triples into that list. TryTriangulate drives the work: it drops a
' repeated closing vertex and rejects degenerate input using a Newell normal. It then projects the
' vertices onto the coordinate plane the normal points along most, and reads the winding from the
' sign of the projected area. Ears are found with 2D cross products and point-in-triangle checks,
' all sharing one tolerance. On any failure the output list is empty and the result is False.
Imports GarmeRen

Namespace ModeloGeometria
Public NotInheritable Class PolygonTriangulator3D
    ''' <summary>
    ''' Shared tolerance, compared against squared lengths, areas and cross products alike; in
    ''' PointsEqual it bounds a squared distance, so points up to 1e-6 apart match.
    ''' </summary>
    Private Const Epsilon As Double = 0.000000000001

    ''' <summary>
    ''' 2D copy of an input vertex; list position i always matches input vertex i, so indices carry
    ''' over unchanged.
    ''' </summary>
    Private Structure ProjectedPoint
        Public X As Double
        Public Y As Double

        Public Sub New(ByVal xValue As Double, ByVal yValue As Double)
            X = xValue
            Y = yValue
        End Sub
    End Structure

    Private Sub New()
    End Sub 'Classe utilitaria

    ''' <summary>
    ''' The output list is always replaced, even on early return. Example: square
    ''' (0,0,0),(1,0,0),(1,1,0),(0,1,0) projects to XY with area +1. The first ear is 3,0,1, since
    ''' vertex 2 lies outside it. That leaves [1,2,3], so the output is 3,0,1,1,2,3.
    ''' </summary>
    Public Shared Function TryTriangulate(ByVal points As IList(Of Point3D), <Runtime.InteropServices.Out> ByRef triangleIndices As List(Of Int32)) As Boolean
        triangleIndices = New List(Of Int32)()

        If points Is Nothing OrElse points.Count < 3 Then
            Return False
        End If

        Dim vertexCount As Int32 = points.Count

        ' A closing duplicate is dropped only when there are more than three points. Three points
        ' with equal ends yield a zero normal and fail below.
        If vertexCount > 3 AndAlso PointsEqual(points(0), points(vertexCount - 1)) Then
            vertexCount -= 1
        End If

        If vertexCount < 3 Then
            Return False
        End If

        Dim normal As Point3D = CalculateNewellNormal(points, vertexCount)
        Dim normalLengthSquared As Double = normal.X * normal.X + normal.Y * normal.Y + normal.Z * normal.Z

        ' Collinear or coincident vertices give a near-zero normal, so no plane can be chosen.
        If normalLengthSquared <= Epsilon Then
            Return False
        End If

        ' Dropping the axis with the largest normal component keeps the projected area nonzero. On
        ' ties, X is preferred, then Y.
        Dim projectedPoints As List(Of ProjectedPoint) = ProjectToDominantPlane(points, vertexCount, normal)
        Dim signedArea As Double = CalculateSignedArea(projectedPoints)

        If Math.Abs(signedArea) <= Epsilon Then
            Return False
        End If

        ' The winding fixes which cross-product sign counts as a convex corner.
        Dim counterClockwise As Boolean = signedArea > 0.0
        Dim remainingIndices As New List(Of Int32)()

        For i As Int32 = 0 To vertexCount - 1
            remainingIndices.Add(i)
        Next

        ' Each pass either clips one ear or returns, so n−3 passes suffice; the n² counter is only
        ' an upper cap.
        Dim safetyCounter As Int32 = vertexCount * vertexCount

        While remainingIndices.Count > 3 AndAlso safetyCounter > 0
            safetyCounter -= 1

            Dim earFound As Boolean = False
            For i As Int32 = 0 To remainingIndices.Count - 1
                ' Neighbours wrap cyclically over the vertices still remaining.
                Dim previousIndex As Int32 = remainingIndices(If(i = 0, remainingIndices.Count - 1, i - 1))
                Dim currentIndex As Int32 = remainingIndices(i)
                Dim nextIndex As Int32 = remainingIndices(If(i = remainingIndices.Count - 1, 0, i + 1))

                Dim pointA As ProjectedPoint = projectedPoints(previousIndex)
                Dim pointB As ProjectedPoint = projectedPoints(currentIndex)
                Dim pointC As ProjectedPoint = projectedPoints(nextIndex)

                ' Reflex corners, and corners whose cross product lies within the tolerance, are
                ' skipped.
                If Not IsConvex(pointA, pointB, pointC, counterClockwise) Then
                    Continue For
                End If

                Dim containsOtherVertex As Boolean = False
                For Each otherIndex As Int32 In remainingIndices
                    If otherIndex = previousIndex OrElse otherIndex = currentIndex OrElse otherIndex = nextIndex Then
                        Continue For
                    End If

                    ' Vertices on the candidate's edges count as inside, so a touching or
                    ' duplicated vertex also blocks the ear.
                    If PointInsideTriangle(projectedPoints(otherIndex), pointA, pointB, pointC) Then
                        containsOtherVertex = True
                        Exit For
                    End If
                Next

                If containsOtherVertex Then
                    Continue For
                End If

                ' Emitted as previous, current, next, so each triangle keeps the input winding.
                triangleIndices.Add(previousIndex)
                triangleIndices.Add(currentIndex)
                triangleIndices.Add(nextIndex)
                remainingIndices.RemoveAt(i)
                earFound = True
                Exit For
            Next

            ' A full pass with no clippable corner aborts the whole result, not only the remaining
            ' part.
            If Not earFound Then
                triangleIndices.Clear()
                Return False
            End If
        End While

        ' Reached only when the safety counter ran out before three vertices remained.
        If remainingIndices.Count <> 3 Then
            triangleIndices.Clear()
            Return False
        End If

        triangleIndices.Add(remainingIndices(0))
        triangleIndices.Add(remainingIndices(1))
        triangleIndices.Add(remainingIndices(2))

        Return triangleIndices.Count >= 3
    End Function

    ''' <summary>
    ''' Newell's method: the vector's magnitude is twice the polygon area. For the unit square in
    ''' XY, the edge terms for nz are 0, 0, 2 and 0, giving (0,0,2).
    ''' </summary>
    Private Shared Function CalculateNewellNormal(ByVal points As IList(Of Point3D), ByVal count As Int32) As Point3D
        Dim nx As Double = 0.0
        Dim ny As Double = 0.0
        Dim nz As Double = 0.0

        For i As Int32 = 0 To count - 1
            Dim current As Point3D = points(i)
            Dim nextPoint As Point3D = points((i + 1) Mod count)

            nx += (current.Y - nextPoint.Y) * (current.Z + nextPoint.Z)
            ny += (current.Z - nextPoint.Z) * (current.X + nextPoint.X)
            nz += (current.X - nextPoint.X) * (current.Y + nextPoint.Y)
        Next

        Return New Point3D(nx, ny, nz)
    End Function

    Private Shared Function ProjectToDominantPlane(ByVal points As IList(Of Point3D), ByVal count As Int32, ByVal normal As Point3D) As List(Of ProjectedPoint)
        Dim projectedPoints As New List(Of ProjectedPoint)(count)
        Dim absoluteNormalX As Double = Math.Abs(normal.X)
        Dim absoluteNormalY As Double = Math.Abs(normal.Y)
        Dim absoluteNormalZ As Double = Math.Abs(normal.Z)

        For i As Int32 = 0 To count - 1
            Dim point As Point3D = points(i)

            If absoluteNormalX >= absoluteNormalY AndAlso absoluteNormalX >= absoluteNormalZ Then
                projectedPoints.Add(New ProjectedPoint(point.Y, point.Z))
            ElseIf absoluteNormalY >= absoluteNormalX AndAlso absoluteNormalY >= absoluteNormalZ Then
                projectedPoints.Add(New ProjectedPoint(point.X, point.Z))
            Else
                projectedPoints.Add(New ProjectedPoint(point.X, point.Y))
            End If
        Next

        Return projectedPoints
    End Function

    ''' <summary>
    ''' Shoelace formula: positive when the projected vertices run counterclockwise in the kept
    ''' axes. Dropping an axis can flip this relative to the 3D normal, which is why the sign is
    ''' measured here rather than taken from the normal.
    ''' </summary>
    Private Shared Function CalculateSignedArea(ByVal points As IList(Of ProjectedPoint)) As Double
        Dim area As Double = 0.0

        For i As Int32 = 0 To points.Count - 1
            Dim current As ProjectedPoint = points(i)
            Dim nextPoint As ProjectedPoint = points((i + 1) Mod points.Count)

            area += current.X * nextPoint.Y - nextPoint.X * current.Y
        Next

        Return area * 0.5
    End Function

    Private Shared Function IsConvex(ByVal pointA As ProjectedPoint,
                                     ByVal pointB As ProjectedPoint,
                                     ByVal pointC As ProjectedPoint,
                                     ByVal counterClockwise As Boolean) As Boolean
        ' Z of (B−A)×(C−A): positive when A→B→C turns left.
        Dim cross As Double = CrossProduct(pointA, pointB, pointC)

        If counterClockwise Then
            Return cross > Epsilon
        End If

        Return cross < -Epsilon
    End Function

    Private Shared Function PointInsideTriangle(ByVal point As ProjectedPoint,
                                                ByVal pointA As ProjectedPoint,
                                                ByVal pointB As ProjectedPoint,
                                                ByVal pointC As ProjectedPoint) As Boolean
        Dim cross1 As Double = CrossProduct(pointA, pointB, point)
        Dim cross2 As Double = CrossProduct(pointB, pointC, point)
        Dim cross3 As Double = CrossProduct(pointC, pointA, point)

        Dim hasNegative As Boolean = cross1 < -Epsilon OrElse cross2 < -Epsilon OrElse cross3 < -Epsilon
        Dim hasPositive As Boolean = cross1 > Epsilon OrElse cross2 > Epsilon OrElse cross3 > Epsilon

        ' Inside unless the edge tests strictly disagree in sign, so points on edges or at corners
        ' count as inside.
        Return Not (hasNegative AndAlso hasPositive)
    End Function

    Private Shared Function CrossProduct(ByVal pointA As ProjectedPoint,
                                         ByVal pointB As ProjectedPoint,
                                         ByVal pointC As ProjectedPoint) As Double
        Return (pointB.X - pointA.X) * (pointC.Y - pointA.Y) - (pointB.Y - pointA.Y) * (pointC.X - pointA.X)
    End Function

    Private Shared Function PointsEqual(ByVal pointA As Point3D, ByVal pointB As Point3D) As Boolean
        Dim dx As Double = pointA.X - pointB.X
        Dim dy As Double = pointA.Y - pointB.Y
        Dim dz As Double = pointA.Z - pointB.Z

        ' Compares squared distance, so no square root is needed.
        Return dx * dx + dy * dy + dz * dz <= Epsilon
    End Function

End Class
End Namespace
