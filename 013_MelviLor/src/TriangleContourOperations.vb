' Turns triangle-contour output into a new surface group of segments. AddResult checks the result
' and its triangle source, and defaults the color to the source group's color. AddSegments builds
' the group, then executes and records an add command; only after that succeeds does it select the
' group and notify that the project changed. A failure truncates surface groups, segments and draw
' items back to their saved counts and rethrows.
Imports System.Collections.Generic
Imports System.Linq
Imports GalvaRo.Surfaces
Imports GarmeRen

Public NotInheritable Class TriangleContourOperations

    Public Shared Function Sources(project As ProyectoGeom) As List(Of EntityRef)
        ' Only triangle groups from the envelope operations' source list qualify as contour
        ' sources.
        Return SurfaceEnvelopeOperations.Sources(project).Where(Function(r) r.Tipo = TipoEntidad.Triangulo).ToList()
    End Function

    Public Shared Function AddResult(project As ProyectoGeom,
                                     result As TriangleContourResult,
                                     source As EntityRef,
                                     name As String,
                                     description As String,
                                     Optional colorArgb As Integer? = Nothing) As Integer
        If result.Segments.Count = 0 Then Throw New ArgumentException("EmptyResult")
        If source.Tipo <> TipoEntidad.Triangulo OrElse Not SurfaceEnvelopeOperations.Available(project, source) Then Throw New ArgumentException("EmptySource")
        ' An explicit color wins; when colorArgb is Nothing, the source triangle group's color is
        ' used.
        Return AddSegments(project, result.Segments, name, description, If(colorArgb, project.GetGroup(source.Tipo, source.GroupIndex).ColorArgb))
    End Function

    Public Shared Function AddSegments(project As ProyectoGeom,
                                       segments As IReadOnlyList(Of LineSegment),
                                       name As String,
                                       description As String,
                                       colorArgb As Integer) As Integer
        ' A disposed project is reported with the same EmptyResult error as an empty segment list.
        If project.IsDisposed OrElse segments.Count = 0 Then Throw New ArgumentException("EmptyResult")
        Dim surfaces = project.Superficies
        Dim count = surfaces.Groups.Count
        Dim segmentCount = surfaces.Segments.Count
        Dim drawItems = project.DrawItemCount
        Dim index As Integer = -1
        Try
            Dim used = surfaces.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim effective = name
            Dim suffix = 2
            While used.Contains(effective)
                effective = name & " (" & suffix & ")"
                suffix += 1
            End While
            index = surfaces.AddGroup(effective)
            Dim group = surfaces.Groups(index) : group.ColorArgb = colorArgb : group.IsSection = False
            For Each segment In segments
                ' Each contour line becomes a surface segment with the group's color and a width
                ' of 1.
                surfaces.AddSegmentToGroup(index, New SurfaceSegment With {.StartPoint = segment.StartPoint, .EndPoint = segment.EndPoint, .ColorArgb = group.ColorArgb, .LineWidth = 1})
            Next
            project.EnsureDrawItem(TipoEntidad.Superficie, index)
            Dim command As New AddEntitiesCommand(project, {group}, description)
            ' The command is executed here before it is recorded; if either call throws, the catch
            ' removes the new group and its segments.
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            surfaces.Groups.RemoveRange(count, surfaces.Groups.Count - count)
            surfaces.Segments.RemoveRange(segmentCount, surfaces.Segments.Count - segmentCount)
            project.RemoveDrawItemsFrom(drawItems)
            Throw
        End Try
        ' Selection and notification sit outside the Try, so the rollback cannot run once the
        ' command has been recorded.
        project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Superficie, .GroupIndex = index}})
        project.NotifyProyectoModificado()
        Return index
    End Function
End Class
