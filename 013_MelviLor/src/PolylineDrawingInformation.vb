' Builds the status text shown while drawing a polyline or placing points. Calculate turns preview
' data and the view state into a read-only snapshot, and GetLines formats that snapshot through
' LocalizationService. Point mode reports point counts and the cursor position. Polyline mode
' reports the total length and the last segment length. In 2D views it also reports that segment's
' slope as an angle folded into the range -90 to 90 degrees, plus a vertical-per-horizontal ratio.
Imports RMFreeCore.Localization
Imports GarmeRen
Public NotInheritable Class PolylineDrawingInformation

    ''' <summary>
    ''' All values are written only inside Calculate through backing fields, since the constructor
    ''' is private.
    ''' </summary>
    Public ReadOnly Property TotalLength As Double

    Public ReadOnly Property SegmentLength As Double

    Public ReadOnly Property HasSegment As Boolean

    Public ReadOnly Property AngleDegrees As Double?

    Public ReadOnly Property AngleGradians As Double?

    Public ReadOnly Property VerticalPerHorizontal As Double?

    Public ReadOnly Property IsVertical As Boolean

    Public ReadOnly Property IsPointDrawing As Boolean

    Public ReadOnly Property PointCount As Integer

    Public ReadOnly Property ResolvedPointCount As Integer

    Public ReadOnly Property CursorPoint As Point3D

    Private Sub New()
    End Sub
    ''' <summary>
    ''' Returns Nothing for missing data, for zero points, or when any committed segment length is
    ''' not finite.
    ''' </summary>
    Public Shared Function Calculate(ByVal data As DrawPolylineTool.PolylinePreviewData,
                                     ByVal view As ViewState,
                                     Optional ByVal includeProvisional As Boolean = True) As PolylineDrawingInformation

        If data Is Nothing OrElse
           data.Points.Count = 0 Then

            Return Nothing

        End If
        Dim info As New PolylineDrawingInformation

        If data.IsPointDrawing Then

            info._IsPointDrawing = True
            info._PointCount = data.Points.Count
            ' Counts the True entries in ResolvedFlags.
            info._ResolvedPointCount =
                    Enumerable.Count(data.ResolvedFlags,
                         Function(resolved)
                                   Return resolved
                               End Function)
            ' Uses a valid snap's world point, otherwise the last raw world position.
            info._CursorPoint =
            If(data.CurrentSnap IsNot Nothing AndAlso data.CurrentSnap.IsValid,
               data.CurrentSnap.WorldPoint,
               data.LastWorld)

            Return info

        End If
        Dim previous As Point3D
        Dim current As Point3D

        ' TotalLength sums every committed segment, while SegmentLength and HasSegment keep only
        ' the last one. Lengths of 1e-8 or less count as no segment. A single point skips the loop
        ' and leaves the total at 0.
        For index = 1 To data.Points.Count - 1

            previous = data.Points(index - 1)
            current = data.Points(index)
            Dim length = PolylineDrawingInformation.Distance(previous, current)

            If Not IsFinite(length) Then

                Return Nothing

            End If

            info._TotalLength += length
            info._SegmentLength = length
            info._HasSegment = length > 0.00000001

        Next
        ' The segment from the last point to the cursor counts only if it is finite and longer
        ' than 1e-8. It then replaces the committed segment as the one whose angle is measured.
        If includeProvisional Then

            Dim cursorPoint As Point3D =
            If(data.CurrentSnap IsNot Nothing AndAlso data.CurrentSnap.IsValid,
               data.CurrentSnap.WorldPoint,
               data.LastWorld)
            Dim provisionalLength =
            PolylineDrawingInformation.Distance(data.Points.Last,
                                                cursorPoint)

            If IsFinite(provisionalLength) AndAlso
               provisionalLength > 0.00000001 Then

                previous = data.Points.Last
                current = cursorPoint
                info._TotalLength += provisionalLength
                info._SegmentLength = provisionalLength
                info._HasSegment = True

            End If

        End If
        ' Also guards the case where previous and current were never assigned, because HasSegment
        ' is then False.
        If Not info.HasSegment OrElse
           view Is Nothing OrElse
           view.TipoVista = TipoVista.D3 Then

            Return info

        End If
        Dim horizontal As Double
        Dim vertical As Double

        ' Each view projects the segment onto its own horizontal and vertical axes, and mirrors
        ' the horizontal axis on the Inferior, Norte and Oeste sides.
        Select Case view.TipoVista

            Case TipoVista.XY
                horizontal = current.X - previous.X
                vertical = current.Y - previous.Y
                If view.Lado = LadoVista.Inferior Then

                    horizontal = -horizontal

                End If

            Case TipoVista.XZ
                horizontal = current.X - previous.X
                vertical = current.Z - previous.Z
                If view.Lado = LadoVista.Norte Then

                    horizontal = -horizontal

                End If

            Case TipoVista.YZ
                horizontal = current.Y - previous.Y
                vertical = current.Z - previous.Z
                If view.Lado = LadoVista.Oeste Then

                    horizontal = -horizontal

                End If

            Case Else

                Return info

        End Select
        ' A segment lying almost along the view's depth axis projects to nearly nothing and gets
        ' no angle.
        If Math.Abs(horizontal) + Math.Abs(vertical) <= 0.0000000001 Then

            Return info

        End If
        ' The angle is folded by π so that a segment's direction does not matter. Example:
        ' horizontal -1 and vertical 1 give 135°, which becomes -45°, or -50 gradians.
        Dim angle = Math.Atan2(vertical, horizontal)

        If angle > (Math.PI / 2.0) Then

            angle -= Math.PI

        End If
        If angle < (-Math.PI / 2.0) Then

            angle += Math.PI

        End If
        info._AngleDegrees = angle * 180.0 / Math.PI
        info._AngleGradians = angle * 200.0 / Math.PI
        ' Vertical when the horizontal part is under 1e-12 of the vertical part. The ratio is only
        ' computed otherwise, which avoids dividing by a near-zero value. Example: horizontal 2
        ' and vertical 1 give 0.5.
        info._IsVertical =
        Math.Abs(horizontal) <=
        Math.Abs(vertical) * 0.000000000001
        If Not info.IsVertical Then

            info._VerticalPerHorizontal =
            vertical / horizontal

        End If
        Return info

    End Function
    Private Shared Function Distance(ByVal a As Point3D,
                                     ByVal b As Point3D) As Double

        Return Math.Sqrt(Math.Pow(b.X - a.X, 2.0R) +
                         Math.Pow(b.Y - a.Y, 2.0R) +
                         Math.Pow(b.Z - a.Z, 2.0R))

    End Function
    ''' <summary>
    ''' Point mode gives three lines. Polyline mode gives total and segment lines, plus angle and
    ''' ratio lines only when an angle was computed.
    ''' </summary>
    Public Function GetLines() As String()

        If Me.IsPointDrawing Then

            Return New String() {
            LocalizationService.T("DrawPolylineTool", "Points.Count", Me.PointCount, Me.ResolvedPointCount),
            LocalizationService.T("DrawPolylineTool", "Points.Coordinates",
                                Me.CursorPoint.X, Me.CursorPoint.Y, Me.CursorPoint.Z),
            LocalizationService.T("DrawPolylineTool", "Points.Hint")}


        End If
        ' The total is always shown, even when it is 0.
        Dim result As New List(Of String) From {
            LocalizationService.T("DrawPolylineTool", "Info.Total", Me.TotalLength)}


        result.Add(If(Me.HasSegment,
                      LocalizationService.T("DrawPolylineTool", "Info.Segment", Me.SegmentLength),
                      LocalizationService.T("DrawPolylineTool", "Info.NoSegment")))

        If Not Me.AngleDegrees.HasValue Then

            Return result.ToArray

        End If
        result.
        Add(LocalizationService.T("DrawPolylineTool", "Info.Angle",
                                  Me.AngleDegrees.Value, Me.AngleGradians.Value))

        ' Ratios with magnitude below 5e-7 are shown as exactly 0.0.
        result.Add(
        If(Me.IsVertical,
           LocalizationService.T("DrawPolylineTool",
                                 "Info.Vertical"),
           LocalizationService.T("DrawPolylineTool",
                                 "Info.Ratio",
                                 If(Math.Abs(Me.VerticalPerHorizontal.GetValueOrDefault) < 0.0000005,
                                    0.0,
                                    Me.VerticalPerHorizontal.GetValueOrDefault))))

        Return result.ToArray

    End Function

End Class
