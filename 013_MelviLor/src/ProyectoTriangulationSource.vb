Imports GarmeRen
Imports RMFreeCore.Models
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Localization

''' <summary>
''' Reads point and surface-line groups of a ProyectoGeom and returns them as new TriPoint and
''' TriSegment lists for triangulation.
''' </summary>
Public Class ProyectoTriangulationSource
    Private Shared Function TranslateTriangulation(key As String, ParamArray arguments() As Object) As String
        Return LocalizationService.T("ProyectoTriangulationSource", key, arguments)
    End Function

    ''' <summary>
    ''' Obtiene los puntos activos de un grupo de puntos.
    ''' </summary>
    ''' <param name="proy">Proyecto geométrico</param>
    ''' <param name="groupIndex">Índice del grupo</param>
    ''' <returns>Lista de TriPoints</returns>
    Public Shared Function GetPointsFromPointGroup(proy As ProyectoGeom, groupIndex As Integer) As List(Of TriPoint)
        ' Only active points are taken, in group order. Unlike the surface readers, coincident
        ' points are not merged here.
        Dim result As New List(Of TriPoint)()
        
        ' Add points de Puntos
        For Each p In proy.Puntos.GetPointsOfGroup(groupIndex).Where(Function(point) point.Active)
            result.Add(New TriPoint(p.Position.X, p.Position.Y, p.Position.Z))
        Next
        
        Return result
    End Function

    ''' <summary>
    ''' Obtiene puntos de extremos of TriSegments of a group.
    ''' </summary>
    ''' <param name="proy">Proyecto geométrico</param>
    ''' <param name="groupIndex">Índice del grupo</param>
    ''' <returns>Lista de TriPoints únicos</returns>
    Public Shared Function GetPointsFromSurfaceGroup(proy As ProyectoGeom, groupIndex As Integer) As List(Of TriPoint)
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        Dim result As New List(Of TriPoint)()
        Dim uniquePoints As New HashSet(Of (Double, Double, Double))()

        For Each s In proy.Superficies.GetSegmentsOfGroup(groupIndex)
            Dim p0 = s.StartPoint
            Dim p1 = s.EndPoint

            ' Redondear para evitar duplicados por errores de punto flotante
            Dim key0 = (Math.Round(p0.X, 9), Math.Round(p0.Y, 9), Math.Round(p0.Z, 9))
            If uniquePoints.Add(key0) Then
                result.Add(New TriPoint(p0.X, p0.Y, p0.Z))
            End If

            Dim key1 = (Math.Round(p1.X, 9), Math.Round(p1.Y, 9), Math.Round(p1.Z, 9))
            If uniquePoints.Add(key1) Then
                result.Add(New TriPoint(p1.X, p1.Y, p1.Z))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns points along every segment of the group at most stepLength apart in plan, with Z
    ''' interpolated linearly. Points are merged by the same rounded key.
    ''' </summary>
    Public Shared Function SamplePointsFromSurfaceGroup(proy As ProyectoGeom, groupIndex As Integer,
                                                        stepLength As Double) As List(Of TriPoint)
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        If stepLength <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(stepLength),
                                                                     TranslateTriangulation("Error.InvalidSamplingDistance"))

        Dim result As New List(Of TriPoint)()
        Dim unique As New HashSet(Of (Double, Double, Double))()

        For Each seg In proy.Superficies.GetSegmentsOfGroup(groupIndex)
            Dim p0 = seg.StartPoint
            Dim p1 = seg.EndPoint

            Dim dx = p1.X - p0.X
            Dim dy = p1.Y - p0.Y
            Dim dz = p1.Z - p0.Z

            Dim lenXY = Math.Sqrt(dx * dx + dy * dy)
            ' Max(1, ...) makes a segment with zero plan length still yield both endpoints.
            ' Example: lenXY 25 and stepLength 10 give n = 3, so there are points at t = 0,
            ' 1/3, 2/3 and 1, spaced 8.33 in plan.
            Dim n = Math.Max(1, CInt(Math.Ceiling(lenXY / stepLength)))

            ' Both ends are included, so an endpoint shared with the next segment is caught by
            ' the key check.
            For i = 0 To n
                Dim t = i / n
                Dim x = p0.X + t * dx
                Dim y = p0.Y + t * dy
                Dim z = p0.Z + t * dz

                Dim key = (Math.Round(x, 9), Math.Round(y, 9), Math.Round(z, 9))
                If unique.Add(key) Then
                    result.Add(New TriPoint(x, y, z))
                End If
            Next
        Next

        Return result
    End Function


    ''' <summary>
    ''' Obtiene segmentos of TriSegment of a group.
    ''' </summary>
    ''' <param name="proy">Proyecto geométrico</param>
    ''' <param name="groupIndex">Índice del grupo</param>
    ''' <returns>Lista de TriSegments</returns>
    Public Shared Function GetSegmentsFromSurfaceGroup(proy As ProyectoGeom, groupIndex As Integer) As List(Of TriSegment)
        Dim result As New List(Of TriSegment)()
        
        For Each s In proy.Superficies.GetSegmentsOfGroup(groupIndex)
            Dim p0 = New TriPoint(s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z)
            Dim p1 = New TriPoint(s.EndPoint.X, s.EndPoint.Y, s.EndPoint.Z)
            result.Add(New TriSegment(p0, p1))
        Next
        
        Return result
    End Function

    ''' <summary>
    ''' Obtiene parejas of breaklines of a group.
    ''' </summary>
    ''' <param name="proy">Proyecto geométrico</param>
    ''' <param name="groupIndex">Índice del grupo</param>
    ''' <returns>Lista of tuples (Point1, Point2)</returns>
    Public Shared Function GetBreakLinesFromSurfaceGroup(proy As ProyectoGeom, groupIndex As Integer) As List(Of (TriPoint, TriPoint))
        Dim result As New List(Of (TriPoint, TriPoint))()
        
        ' Gives the same pairs as GetSegmentsFromSurfaceGroup, but as tuples. Segments are not
        ' merged or filtered.
        For Each s In proy.Superficies.GetSegmentsOfGroup(groupIndex)
            Dim p0 = New TriPoint(s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z)
            Dim p1 = New TriPoint(s.EndPoint.X, s.EndPoint.Y, s.EndPoint.Z)
            result.Add((p0, p1))
        Next
        
        Return result
    End Function

    ''' <summary>
    ''' Densifies segmentos dividiéndolos into segmentos más cortos.
    ''' </summary>
    ''' <param name="segs">Lista of segmentos de entrada</param>
    ''' <param name="maxLen">Longitud máxima of each segmento</param>
    ''' <returns>Lista of segmentos densificados</returns>
    Public Shared Function DensifySegments(segs As List(Of TriSegment), maxLen As Double) As List(Of TriSegment)
        If segs Is Nothing Then Throw New ArgumentNullException(NameOf(segs))
        If maxLen <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(maxLen), TranslateTriangulation("Error.InvalidMaximumLength"))
        
        ' The capacity is only a starting size, because split segments make the list grow past
        ' segs.Count.
        Dim result As New List(Of TriSegment)(segs.Count)

        For Each s In segs
            Dim dx = s.P1.X - s.P0.X
            Dim dy = s.P1.Y - s.P0.Y
            Dim dz = s.P1.Z - s.P0.Z
            Dim lenXY = Math.Sqrt(dx * dx + dy * dy)   ' densificamos en plano

            ' Length is measured in plan only, so a steep segment with short plan length is
            ' kept whole. Segments kept whole are added as the same object.
            If lenXY <= maxLen Then
                result.Add(s)
            Else
                ' Example: lenXY 25 and maxLen 10 give n = 3 pieces, each 8.33 long in plan.
                Dim n = CInt(Math.Ceiling(lenXY / maxLen))
                Dim prev = s.P0

                For i = 1 To n
                    Dim t = i / n
                    Dim p = New TriPoint(s.P0.X + dx * t, s.P0.Y + dy * t, s.P0.Z + dz * t)
                    ' Each piece starts at the previous end point, so the pieces form a
                    ' continuous chain. The last piece ends at the point computed for t = 1,
                    ' not at the original P1 object.
                    result.Add(New TriSegment(prev, p))
                    prev = p
                Next
            End If
        Next
        
        Return result
    End Function
End Class
