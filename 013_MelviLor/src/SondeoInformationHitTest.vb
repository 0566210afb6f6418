''' <summary>
''' Returns the sondeo whose projected first or last point lies closest to the mouse, within
''' tolerance pixels. It skips groups that are deleted or hidden, and projected points with
''' non-finite X or Y. It returns Nothing when the manager or the projection function is missing, or
''' when no point is close enough.
''' </summary>
Public NotInheritable Class SondeoInformationHitTest

    Public Shared Function FindNearest(manager As GarmeRen.SondeoManager,
                                       mouse As System.Drawing.PointF,
                                       project As Func(Of GarmeRen.Point3D, System.Drawing.PointF),
                                       Optional tolerance As Double = 10.0) As GarmeRen.Sondeo
        If manager Is Nothing OrElse project Is Nothing Then Return Nothing

        Dim nearest As GarmeRen.Sondeo = Nothing
        ' Squared distances avoid a square root; with tolerance 10, a point offset (6,8) gives 100
        ' and still counts.
        Dim bestDistance2 = tolerance * tolerance

        For g = 0 To manager.Groups.Count - 1
            Dim group = manager.Groups(g)
            If group Is Nothing OrElse group.Deleted OrElse Not group.Visible Then Continue For

            For Each sondeo In manager.GetSondeosOfGroup(g)
                If sondeo Is Nothing Then Continue For

                Dim tipPoint As New GarmeRen.Point3D(sondeo.X0, sondeo.Y0, sondeo.Z0)
                Dim endPoint = tipPoint
                ' Without Puntos3D, both candidates are the collar point (X0,Y0,Z0).
                If sondeo.Puntos3D IsNot Nothing AndAlso sondeo.Puntos3D.Count > 0 Then
                    tipPoint = sondeo.Puntos3D(0)
                    endPoint = sondeo.Puntos3D(sondeo.Puntos3D.Count - 1)
                End If

                For Each candidate In New GarmeRen.Point3D() {tipPoint, endPoint}
                    Dim p = project(candidate)
                    If Not IsFinite(p.X) OrElse Not IsFinite(p.Y) Then Continue For

                    Dim dx As Double = CDbl(p.X) - CDbl(mouse.X)
                    Dim dy As Double = CDbl(p.Y) - CDbl(mouse.Y)
                    Dim distance2 = dx * dx + dy * dy
                    ' A tie replaces the earlier match, so the last point found at an equal
                    ' distance wins.
                    If distance2 <= bestDistance2 Then
                        bestDistance2 = distance2
                        nearest = sondeo
                    End If
                Next
            Next
        Next

        Return nearest
    End Function

End Class
