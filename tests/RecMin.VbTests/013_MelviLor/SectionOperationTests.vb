Imports System.Threading
Imports GalvaRo.Lines
Imports GalvaRo.Sections
Imports GalvaRo.Surfaces
Imports GarmeRen
Imports MelviLor

Public Class SectionOperationTests

    ' A 10 x 10 ramp (z = x) and two points, one on the section strip y 4..6 and one off it.
    Private Shared Function RampProject() As ProyectoGeom
        Dim project As New ProyectoGeom()
        ' With n 4 and size 10 the grid has 25 vertices and 32 triangles, and its height z equals
        ' x.
        SurfaceOperationTests.AddGrid(project, "ramp", 4, 10, Function(x, y) x)
        ' The point (3, 5, 3) lies inside the strip and (3, 9, 3) lies outside it.
        EntitiesSaveHelper.GuardarComoPuntos(project, New List(Of Point3D) From {New Point3D(3, 5, 3), New Point3D(3, 9, 3)})
        Return project
    End Function

    <Fact>
    Public Sub SectionClipsToTheStripAndAddsTheRampProfileUntilUndone()
        Using project = RampProject()
            ' Prepare only builds the command. HasChanges and ProfileCount can be read before
            ' anything changes, and the project changes only when EjecutarComando runs the
            ' command.
            Dim command = SectionOperations.Prepare(project, New SectionFrame(New Point3D(0, 5, 0), New Point3D(10, 5, 0), New Point3D(0, 0, 1), 1))
            Assert.True(command.HasChanges)
            Assert.Equal(1, command.ProfileCount)
            project.EjecutarComando(command)
            ' Only the point at y 5 survives the clip.
            Assert.Equal({(3.0, 5.0)}, project.Puntos.Points.Select(Function(p) (p.Position.X, p.Position.Y)))
            Dim profile = project.Lineas.Groups.Single()
            Assert.True(profile.IsSection)
            Dim segments = project.Lineas.GetSegmentsOfGroup(0).ToList()
            ' On the ramp z equals x, so each profile segment starts at a point whose Z matches
            ' its X.
            Assert.All(segments, Sub(s) Assert.Equal(s.StartPoint.X, s.StartPoint.Z, 9))
            ' The profile crosses the whole 10-unit ramp, so the X extents of its segments add up
            ' to 10.
            Assert.Equal(10.0, segments.Sum(Function(s) Math.Abs(s.EndPoint.X - s.StartPoint.X)), 6)
            ' Every remaining triangle vertex must lie within y 4..6, with a small tolerance for
            ' the clipped edges.
            Assert.All(project.Triangulos.Triangles.SelectMany(Function(f) {f.V0, f.V1, f.V2}), Sub(v) Assert.InRange(project.Triangulos.Vertices(v).Position.Y, 4 - 0.000001, 6 + 0.000001))
            Assert.True(project.Undo())
            Assert.Equal(2, project.Puntos.Points.Count)
            Assert.Empty(project.Lineas.Groups)
            ' Undo brings back all 32 triangles of the 4 x 4 grid.
            Assert.Equal(32, project.Triangulos.Triangles.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AlongLineProfilesCrossTheRampAtEachStation()
        Using project = RampProject()
            ' The axis runs along y = 5 from X 0 to X 10.
            Dim axis = EntitiesSaveHelper.GuardarComoLinea(project, New List(Of Point3D) From {New Point3D(0, 5, 0), New Point3D(10, 5, 0)}, False)
            Assert.True(AlongLineProfileOperations.HasVisibleSources(project))
            Dim snapshot = AlongLineProfileOperations.Capture(project, axis)
            Dim profiles = AlongLineProfileOperations.Calculate(snapshot, 2.5, True, CancellationToken.None)
            ' Stations every 2.5 along a length of 10 give five chainages, including both ends.
            Assert.Equal({0.0, 2.5, 5.0, 7.5, 10.0}, profiles.Select(Function(p) p.Chainage))
            Dim first = AlongLineProfileOperations.AddResult(project, profiles, "Axis", "Profiles")
            ' The new profile groups come straight after the axis group.
            Assert.Equal(axis + 1, first)
            For i = 0 To profiles.Count - 1
                Dim station = profiles(i).Chainage
                Dim segments = project.Lineas.GetSegmentsOfGroup(first + i).ToList()
                Assert.NotEmpty(segments)
                ' Each cross profile cuts the ramp where X equals its chainage, so its height
                ' matches the station: at chainage 7.5, Z is 7.5.
                Assert.All(segments, Sub(s) Assert.Equal(station, s.StartPoint.Z, 6))
            Next
            Assert.True(project.Undo())
            ' Undo marks the added groups as deleted instead of removing them, so they stay in the
            ' list from first onward.
            Assert.All(project.Lineas.Groups.Skip(first), Sub(g) Assert.True(g.Deleted))
        End Using
    End Sub

    <Fact>
    Public Sub SectionLoftBetweenTwoSquareSectionsIsAClosedPrismMesh()
        Using project As New ProyectoGeom()
            For Each x In {0.0, 10.0}
                ' Two closed 4 x 4 squares lie in the planes x = 0 and x = 10.
                EntitiesSaveHelper.GuardarComoLinea(project, New List(Of Point3D) From {New Point3D(x, 0, 0), New Point3D(x, 4, 0), New Point3D(x, 4, 4), New Point3D(x, 0, 4)}, True)
            Next
            Dim sources = {SurfaceOperationTests.Ref(TipoEntidad.Linea, 0), SurfaceOperationTests.Ref(TipoEntidad.Linea, 1)}
            Assert.True(SectionLoftOperations.CanGenerate(project, sources))
            ' The same line given twice cannot be lofted.
            Assert.False(SectionLoftOperations.CanGenerate(project, {sources(0), sources(0)}))
            ' Capture drops the repeated reference and leaves two sections.
            Assert.Equal(2, SectionLoftOperations.Capture(project, {sources(0), sources(0), sources(1)}).Length)
            Dim result = SectionLoft.GenerateWithCompatibleClosures(SectionLoftOperations.Capture(project, sources), New SectionLoftParameters(), CancellationToken.None)
            Dim mesh = SectionLoftOperations.AddResult(project, result, "Loft", 0, "Loft")
            Dim faces = ClosedTriangleVolumeOperations.Capture(project, SurfaceOperationTests.Ref(TipoEntidad.Triangulo, mesh))
            ' The loft must close into a prism of 4 x 4 x 10 = 160.
            Assert.Equal(160.0, ClosedTriangleVolume.Calculate(faces, CancellationToken.None, True).Volume, 6)
        End Using
    End Sub

End Class
