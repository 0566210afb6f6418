' Holds the grid settings and snaps points to the grid. RoundPoint rounds each coordinate to the
' nearest multiple of the increment, and it returns the point unchanged when the increment is zero
' or negative.
Option Explicit On
Option Infer Off
Option Strict On

Imports GarmeRen

Public NotInheritable Class DrawingCoordinateGrid
    Public Property Enabled As Boolean

    Private _step As Integer = 1
    Public Property [Step] As Integer
        Get
            Return _step
        End Get
        Set(value As Integer)
            If value <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If
            _step = value
        End Set
    End Property

    Public Shared Function RoundPoint(point As Point3D, increment As Integer) As Point3D
        If increment <= 0 Then
            Return point
        End If

        Return New Point3D(RoundCoordinate(point.X, increment),
                           RoundCoordinate(point.Y, increment),
                           RoundCoordinate(point.Z, increment))
    End Function

    Private Shared Function RoundCoordinate(value As Double, increment As Integer) As Double
        ' Midpoints round away from zero. With increment 5, the value 7.5 becomes 1.5, which
        ' rounds to 2, giving 10.
        Dim rounded As Double = Math.Round(value / increment, MidpointRounding.AwayFromZero) * increment
        ' A value such as -0.4 with increment 5 can give -0, which compares equal to 0. Returning
        ' a literal 0 drops the sign.
        If rounded = 0 Then
            Return 0
        End If
        Return If(IsFinite(rounded), rounded, value)
    End Function
End Class
