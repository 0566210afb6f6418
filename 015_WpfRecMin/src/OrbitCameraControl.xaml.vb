' Orbits a camera around a pivot by yawing about the world Z axis and then pitching about a
' horizontal axis, with pitch kept within ±85°. Position, look and up are passed ByRef and all
' receive the same rotations.
Imports System.Windows.Media.Media3D

''' <summary>Orbit camera math: rotation about a pivot and speed adjustment.</summary>
Public NotInheritable Class OrbitCameraMath
    Private Sub New()
    End Sub

    Public Shared Sub Rotate(ByRef position As Point3D, ByRef look As Vector3D, ByRef up As Vector3D, pivot As Point3D, yawDegrees As Double, pitchDegrees As Double)
        ' Near-zero look or up vectors leave all three inputs unchanged.
        If look.LengthSquared < 0.000000000001 OrElse up.LengthSquared < 0.000000000001 Then Exit Sub
        Dim yaw As New Matrix3D()
        yaw.Rotate(New Quaternion(New Vector3D(0, 0, 1), yawDegrees))
        Dim camVector As Vector3D = yaw.Transform(position - pivot), yawedLook As Vector3D = yaw.Transform(look), yawedUp As Vector3D = yaw.Transform(up)
        look = yawedLook : up = yawedUp
        Dim lookDirection As Vector3D = look
        lookDirection.Normalize()
        Dim pitch As Double = Math.Asin(Clamp(lookDirection.Z, -1, 1)) * 180 / Math.PI
        If pitchDegrees <> 0 Then
            ' For example, a current pitch of 80° with a request of +10 is clamped to 85, giving a
            ' 5° change.
            Dim pitchChange = Clamp(pitch + pitchDegrees, -85, 85) - pitch
            Dim pitchAxis = Vector3D.CrossProduct(lookDirection, New Vector3D(0, 0, 1))
            ' Looking straight up or down makes the cross product with Z vanish, so the axis falls
            ' back to look × up.
            If pitchAxis.LengthSquared < 0.000000000001 Then pitchAxis = Vector3D.CrossProduct(lookDirection, up)
            If pitchAxis.LengthSquared > 0.000000000001 Then
                pitchAxis.Normalize()
                Dim pitchMatrix As New Matrix3D()
                pitchMatrix.Rotate(New Quaternion(pitchAxis, pitchChange))
                camVector = pitchMatrix.Transform(camVector) : look = pitchMatrix.Transform(look) : up = pitchMatrix.Transform(up)
            End If
        End If
        position = pivot + camVector
    End Sub

    Public Shared Function AdjustSpeed(speed As Double, horizontalPixels As Double) As Double
        ' Each horizontal pixel adds 0.25, so 40 pixels add 10, and the result is capped at ±120.
        Return Clamp(speed + horizontalPixels * 0.25, -120, 120)
    End Function
End Class
