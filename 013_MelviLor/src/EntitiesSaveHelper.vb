' Turns a list of Point3D into a new group in a ProyectoGeom, as points, a polyline, a surface
' outline or a fan triangulation. Each public function returns -1 without touching the project
' when the project or list is missing or too short. Otherwise it adds a group under a localized
' name and appends entities tagged with that group index. It then calls proj.EnsureDrawItem for
' the new group and returns the group's index. The line and surface functions share
' LinePointsEqual to decide whether a closing segment is needed.
Imports GarmeRen
Imports RMFreeCore.Localization
Public Module EntitiesSaveHelper

    ''' <summary>
    ''' Opaque black in ARGB packing (alpha FF, RGB zero), assigned to each new line group.
    ''' </summary>
    Private defaultColorArgb As Integer = &HFF000000

    ''' <summary>
    ''' Guarda una collection de puntos en el proyecto.
    ''' </summary>
    Public Function GuardarComoPuntos(proj As ProyectoGeom, pts As List(Of Point3D)) As Integer

        ' Bad input gives -1 rather than an exception, so no empty group is created and callers
        ' must check the result.
        If proj Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 Then Return -1

        ' A NaN or infinite coordinate throws before any group exists, so a failed call leaves no
        ' partial group behind.
        If pts.Any(Function(p) Not IsFinite(p.X) OrElse
                                Not IsFinite(p.Y) OrElse
                                Not IsFinite(p.Z)) Then
            Throw New ArgumentException("InvalidGeometry")
        End If

        Dim groupName = LocalizationService.T(
                "DrawPolylineTool", "Points.Name")

        Dim existing As HashSet(Of String) =
                proj.Puntos.Groups.
                Select(Function(grp) grp.Name).
                ToHashSet(StringComparer.OrdinalIgnoreCase)

        Dim name = groupName
        Dim suffix = 2

        ' Takes the first free name, compared case-insensitively: if the base name and "name (2)"
        ' both exist, the loop ends with "name (3)".
        While existing.Contains(name)

            name = groupName & " (" & suffix & ")"
            suffix += 1

        End While

        Dim groupIdx As Integer = proj.Puntos.AddGroup(name)

        Dim g = proj.Puntos.Groups(groupIdx)
        g.Visible = True
        g.Active = True
        g.PointSize = 4
        g.Header = "N;X;Y;Z"

        ' Points are numbered 1..Count in list order and take the group's ColorArgb and PointSize,
        ' so those must be set before this loop.
        For i As Integer = 0 To pts.Count - 1

            proj.Puntos.AddPointToGroup(groupIdx,
                                    New PointEntity With {
                .Position = pts(i),
                .Number = i + 1,
                .ColorArgb = g.ColorArgb,
                .PointSize = g.PointSize,
                .Text = "",
                .Text2 = ""
            })
        Next

        proj.EnsureDrawItem(TipoEntidad.Punto, groupIdx)

        Return groupIdx

    End Function

    ''' <summary>
    ''' Guarda una coleccion de puntos que componen una linea.
    ''' </summary>
    Public Function GuardarComoLinea(
        proj As ProyectoGeom,
        pts As List(Of Point3D),
        isClosed As Boolean) As Integer

        If proj Is Nothing Then Return -1
        If pts Is Nothing OrElse pts.Count < 2 Then Return -1

        ' A closed flag with only two points is dropped, since a closing segment would just
        ' retrace the single segment.
        Dim closed = isClosed AndAlso
                     pts.Count >= 3

        Dim groupIdx = proj.Lineas.AddGroup(
                LocalizationService.T(
                    "EntitiesSaveHelper",
                    "DrawnLine"))

        Dim g = proj.Lineas.Groups(groupIdx)

        g.Visible = True
        g.Active = True
        g.ColorArgb = defaultColorArgb
        g.LineWidth = 1
        g.Closed = closed

        ' N points give N-1 segments, and g.Count grows by one for each segment added.
        For i As Integer = 0 To pts.Count - 2

            proj.Lineas.Segments.Add(New LineSegment With {
            .GroupIndex = groupIdx,
            .StartPoint = pts(i),
            .EndPoint = pts(i + 1)
        })

            g.Count += 1

        Next

        ' The closing segment is skipped when the last point already lies within 1E-6 of the
        ' first, which avoids a zero-length segment; g.Closed stays True either way.
        If closed AndAlso
       Not LinePointsEqual(pts.Last(), pts.First()) Then
            proj.Lineas.Segments.Add(New LineSegment With {
            .GroupIndex = groupIdx,
            .StartPoint = pts.Last(),
            .EndPoint = pts.First()
        })
            g.Count += 1
        End If

        proj.EnsureDrawItem(TipoEntidad.Linea, groupIdx)

        Return groupIdx

    End Function

    ''' <summary>
    ''' Compares squared distance with 1E-12, i.e. a distance up to 1E-6: (0,0,0) and (0,0,5E-7)
    ''' give 2.5E-13 and count as equal.
    ''' </summary>
    Private Function LinePointsEqual(pointA As Point3D, pointB As Point3D) As Boolean
        Dim deltaX = pointA.X - pointB.X
        Dim deltaY = pointA.Y - pointB.Y
        Dim deltaZ = pointA.Z - pointB.Z

        Return deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ <= 1E-12
    End Function

    ''' <summary>
    ''' Guarda una coleccion de puntos que componen un poligono.
    ''' </summary>
    Public Function GuardarComoSuperficie(proj As ProyectoGeom, pts As List(Of Point3D), isClosed As Boolean) As Integer
        If proj Is Nothing Then Return -1
        If pts Is Nothing OrElse pts.Count < 2 Then Return -1

        ' Segments and the closing rule (three or more points, ends not coincident) match
        ' GuardarComoLinea, but no visibility or style is set on this group.
        Dim idx As Integer = proj.Superficies.AddGroup(LocalizationService.T("EntitiesSaveHelper", "DrawnSurface"), 0)
        Dim g = proj.Superficies.Groups(idx)

        For i As Integer = 0 To pts.Count - 2
            proj.Superficies.Segments.Add(New SurfaceSegment With {
            .GroupIndex = idx, .StartPoint = pts(i), .EndPoint = pts(i + 1)})
            g.Count += 1
        Next
        If isClosed AndAlso pts.Count >= 3 AndAlso Not LinePointsEqual(pts.Last(), pts.First()) Then
            proj.Superficies.Segments.Add(New SurfaceSegment With {
            .GroupIndex = idx, .StartPoint = pts.Last(), .EndPoint = pts.First()})
            g.Count += 1
        End If

        proj.EnsureDrawItem(TipoEntidad.Superficie, idx)
        Return idx
    End Function

    ''' <summary>
    ''' Guarda una coleccion de puntos que componen una triangulacion.
    ''' </summary>
    Public Function GuardarComoTriangulacion(proj As ProyectoGeom, pts As List(Of Point3D)) As Integer
        If proj Is Nothing Then Return -1
        If pts Is Nothing OrElse pts.Count < 3 Then Return -1

        Dim idx As Integer = proj.Triangulos.AddGroup(LocalizationService.T("EntitiesSaveHelper", "DrawnTriangulation"))
        Dim g = proj.Triangulos.Groups(idx)
        ' New vertices are appended after the existing ones, so every triangle index is offset by
        ' baseV, the vertex count before this call.
        Dim baseV As Integer = proj.Triangulos.Vertices.Count
        For Each pt As Point3D In pts
            proj.Triangulos.Vertices.Add(New TriVertex With {.Position = pt})
        Next
        ' Fan from the first point: five points give triangles (0,1,2), (0,2,3) and (0,3,4) plus
        ' baseV, i.e. Count-2 triangles, each with the group's color.
        For i As Integer = 1 To pts.Count - 2
            proj.Triangulos.Triangles.Add(New Triangle With {
            .GroupIndex = idx, .V0 = baseV, .V1 = baseV + i, .V2 = baseV + i + 1, .ColorArgb = g.ColorArgb})
            g.Count += 1
        Next

        proj.EnsureDrawItem(TipoEntidad.Triangulo, idx)
        Return idx
    End Function

End Module
