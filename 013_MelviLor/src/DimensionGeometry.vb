Imports GarmeRen
Imports MelviLor

Namespace Global.GalvaRo.Annotations

''' <summary>
''' Orientation of a dimension. Horizontal and Vertical measure along the view's screen axes,
''' Alignable along the two points as seen in the view, ThreeDimensions the true distance in space.
''' PointToPoint is the plain measurement, not a dimension.
''' </summary>
Public Enum DimensionMode
    PointToPoint
    Horizontal
    Vertical
    Alignable
    ThreeDimensions
End Enum

''' <summary>
''' A dimension: the measured distance, where its label goes and its bracket segments (the two
''' extension lines, then the dimension line).
''' </summary>
Public NotInheritable Class DimensionGeometry
    Public ReadOnly Property Distance As Double
    Public ReadOnly Property LabelPosition As Point3D
    Public ReadOnly Property Segments As IReadOnlyList(Of LineSegment)

    Public Sub New(distance As Double, labelPosition As Point3D, segments As IReadOnlyList(Of LineSegment))
        _Distance = distance
        _LabelPosition = labelPosition
        _Segments = segments
    End Sub

    ''' <summary>
    ''' Builds the dimension of a to b on the given view. The dimension line runs parallel to the
    ''' measured direction, at the level of <paramref name="placement"/> when given, else a tenth of
    ''' the distance beyond the higher point. Returns Nothing when the measured distance is zero.
    ''' </summary>
    Public Shared Function Build(a As Point3D, b As Point3D, view As TipoVista, mode As DimensionMode,
                                 Optional up As Point3D? = Nothing, Optional placement As Point3D? = Nothing) As DimensionGeometry
        Dim delta As New Point3D(b.X - a.X, b.Y - a.Y, b.Z - a.Z)
        Dim direction As Point3D
        Dim normal As Point3D
        If view = TipoVista.D3 OrElse mode = DimensionMode.ThreeDimensions OrElse mode = DimensionMode.PointToPoint Then
            direction = Unit(delta)
            ' The offset goes along the part of up (or +Z) square to the measured line.
            For Each candidate In {If(up, New Point3D(0, 0, 1)), New Point3D(0, 0, 1), New Point3D(1, 0, 0), New Point3D(0, 1, 0)}
                Dim along = Dot(candidate, direction)
                normal = Unit(New Point3D(candidate.X - along * direction.X, candidate.Y - along * direction.Y, candidate.Z - along * direction.Z))
                If Length(normal) > 0 Then Exit For
            Next
        Else
            ' Screen axes per view, as FrmDraw uses them: horizontal is Y in YZ and X otherwise;
            ' vertical is Y in XY and Z otherwise.
            Dim horizontal As New Point3D(If(view = TipoVista.YZ, 0, 1), If(view = TipoVista.YZ, 1, 0), 0)
            Dim vertical As New Point3D(0, If(view = TipoVista.XY, 1, 0), If(view <> TipoVista.XY, 1, 0))
            Select Case mode
                Case DimensionMode.Horizontal
                    direction = horizontal : normal = vertical
                Case DimensionMode.Vertical
                    direction = vertical : normal = horizontal
                Case Else
                    Dim dh = Dot(delta, horizontal), dv = Dot(delta, vertical)
                    direction = Unit(New Point3D(dh * horizontal.X + dv * vertical.X, dh * horizontal.Y + dv * vertical.Y, dh * horizontal.Z + dv * vertical.Z))
                    Dim nh = -Dot(direction, vertical), nv = Dot(direction, horizontal)
                    normal = New Point3D(nh * horizontal.X + nv * vertical.X, nh * horizontal.Y + nv * vertical.Y, nh * horizontal.Z + nv * vertical.Z)
            End Select
        End If

        Dim distance = Math.Abs(Dot(delta, direction))
        If Not IsFinite(distance) OrElse distance < 0.000000001 OrElse Length(normal) = 0 Then Return Nothing

        Dim levelA = Dot(a, normal), levelB = Dot(b, normal)
        Dim level = If(placement.HasValue, Dot(placement.Value, normal), Math.Max(levelA, levelB) + distance * 0.1)
        Dim p1 = Offset(a, normal, level - levelA)
        Dim p2 = Offset(b, normal, level - levelB)
        Dim segments As New List(Of LineSegment) From {
            New LineSegment With {.StartPoint = a, .EndPoint = p1},
            New LineSegment With {.StartPoint = b, .EndPoint = p2},
            New LineSegment With {.StartPoint = p1, .EndPoint = p2}
        }
        Return New DimensionGeometry(distance, New Point3D((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2, (p1.Z + p2.Z) / 2), segments)
    End Function

    Private Shared Function Dot(p As Point3D, q As Point3D) As Double
        Return p.X * q.X + p.Y * q.Y + p.Z * q.Z
    End Function

    Private Shared Function Length(p As Point3D) As Double
        Return Math.Sqrt(Dot(p, p))
    End Function

    Private Shared Function Unit(p As Point3D) As Point3D
        Dim size = Length(p)
        If Not IsFinite(size) OrElse size < 0.000000001 Then Return New Point3D(0, 0, 0)
        Return New Point3D(p.X / size, p.Y / size, p.Z / size)
    End Function

    Private Shared Function Offset(p As Point3D, direction As Point3D, amount As Double) As Point3D
        Return New Point3D(p.X + amount * direction.X, p.Y + amount * direction.Y, p.Z + amount * direction.Z)
    End Function
End Class

End Namespace
