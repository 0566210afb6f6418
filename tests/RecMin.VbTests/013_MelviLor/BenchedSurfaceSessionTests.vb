Imports GalvaRo.Earthworks.BenchedSurface
Imports GarmeRen
Imports MelviLor

Public Class BenchedSurfaceSessionTests

    <Fact>
    Public Sub TwoBenchStepsGrowOneSurfaceAndTheLastStepIsUndone()
        Using project As New ProyectoGeom()
            ' The floor is a closed 100 x 100 square at z 0; GuardarComoLinea returns its line
            ' group index, which is later compared with the session's current group.
            Dim floor = EntitiesSaveHelper.GuardarComoLinea(project, New List(Of Point3D) From {New Point3D(0, 0, 0), New Point3D(100, 0, 0), New Point3D(100, 100, 0), New Point3D(0, 100, 0)}, True)
            Dim line = PolylineBuilder.Build(project.Lineas.GetSegmentsSnapshot(floor), 0.000001, 0.000001)
            ' The session starts from the floor group and its polyline, and each committed step
            ' makes the new crest line its current group.
            Dim session As New BenchedSurfaceGenerationSession(New BenchedSurfaceStartRequest(project, floor, line, 0))
            Dim settings As New BenchedSurfaceParameters With {.MeanSlopeDegrees = 45, .BenchHeight = 10, .BenchWidth = 5, .BenchCount = 1,
                .SegmentIntersection = SegmentIntersectionMode.Straight, .Side = GenerationSide.Right}
            ' Each call generates from whatever polyline the session currently holds, so repeated
            ' calls stack benches: with BenchHeight 10 the crest goes from z 0 to 10, then to 20.
            Dim [step] = Sub() session.Commit(BenchedSurfaceGenerator.Generate(session.CurrentPolyline, session.PrepareParameters(settings)), "Benched surface")
            ' Single throws unless every segment of the current crest starts at the same height,
            ' so this also checks that the crest is flat.
            Dim crestZ = Function() project.Lineas.GetSegmentsOfGroup(session.CurrentGroupIndex).Select(Function(s) s.StartPoint.Z).Distinct().Single()

            [step]()
            Dim firstCrest = session.CurrentGroupIndex
            Assert.NotEqual(floor, firstCrest)
            Assert.Equal(10.0, crestZ(), 6)
            Dim surface = project.Superficies.Groups.Single()
            Dim firstSegments = project.Superficies.GetSegmentsOfGroup(0).Count()
            Assert.True(firstSegments > 0)
            Assert.False(project.Lineas.Groups(floor).Deleted)

            ' The next step starts from the crest just made, adds to the same surface and replaces that crest line.
            [step]()
            Assert.Equal(20.0, crestZ(), 6)
            Assert.Same(surface, project.Superficies.Groups.Single())
            Assert.True(project.Superficies.GetSegmentsOfGroup(0).Count() > firstSegments)
            Assert.True(project.Lineas.Groups(firstCrest).Deleted)

            Assert.True(session.CanUndo)
            ' Undo reverts only the second step: the 10 m crest becomes current and undeleted
            ' again, and the surface returns to its first segment count. After that CanUndo is
            ' false, so the first step is not offered for undo.
            Assert.True(session.UndoLastStep())
            Assert.Equal(firstCrest, session.CurrentGroupIndex)
            Assert.False(project.Lineas.Groups(firstCrest).Deleted)
            Assert.Equal(firstSegments, project.Superficies.GetSegmentsOfGroup(0).Count())
            Assert.False(session.CanUndo)
        End Using
    End Sub

End Class
