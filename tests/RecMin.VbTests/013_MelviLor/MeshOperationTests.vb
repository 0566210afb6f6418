Imports System.Threading
Imports GalvaRo.Surfaces
Imports GarmeRen
Imports MelviLor

' Mesh jobs as 015's dialogs run them: capture a triangle group, compute (007), add the result back.
Public Class MeshOperationTests

    ''' <summary>
    ''' Every grid here is built by SurfaceOperationTests.AddGrid with 10 as its fourth argument. z
    ''' gives the height at each (x, y).
    ''' </summary>
    Private Shared Function Grid(project As ProyectoGeom, name As String, n As Integer, z As Func(Of Double, Double, Double)) As Integer
        Return SurfaceOperationTests.AddGrid(project, name, n, 10, z)
    End Function

    ''' <summary>A closed box (outward faces) as a triangle group.</summary>
    Friend Shared Function AddBox(project As ProyectoGeom, sx As Double, sy As Double, sz As Double, Optional skipFaces As Integer = 0) As Integer
        Dim t = project.Triangulos
        Dim g = t.AddGroup("box")
        ' Face indices are offset by the current vertex count, so a box can be added to a project
        ' that already has vertices.
        Dim first = t.Vertices.Count
        ' Vertex i + 2j + 4k lies at (i·sx, j·sy, k·sz). For example, vertex 3 is (sx, sy, 0) and
        ' vertex 7 is (sx, sy, sz).
        For k = 0 To 1
            For j = 0 To 1
                For i = 0 To 1
                    t.AddVertex(New Point3D(i * sx, j * sy, k * sz))
                Next
            Next
        Next
        ' The twelve triangles pair up by face in this order: bottom z = 0, top, y = 0, y = sy, x
        ' = 0, then x = sx.
        Dim faces = {0, 2, 3, 0, 3, 1, 4, 5, 7, 4, 7, 6, 0, 1, 5, 0, 5, 4, 2, 6, 7, 2, 7, 3, 0, 4, 6, 0, 6, 2, 1, 3, 7, 1, 7, 5}
        ' skipFaces leaves out that many leading triangles. A value of 2 drops both bottom
        ' triangles, which leaves the box open.
        For f = skipFaces * 3 To faces.Length - 1 Step 3
            t.AddTriangleToGroup(g, first + faces(f), first + faces(f + 1), first + faces(f + 2), 0)
        Next
        Return g
    End Function

    ''' <summary>
    ''' Each triangle adds three positions, shared corners included.
    ''' </summary>
    Private Shared Function Positions(project As ProyectoGeom, group As Integer) As List(Of Point3D)
        Dim t = project.Triangulos
        Return t.GetTrianglesOfGroup(group).SelectMany(Function(f) {f.V0, f.V1, f.V2}).Select(Function(v) t.Vertices(v).Position).ToList()
    End Function

    <Fact>
    Public Sub MeshIntersectionSplitsBothMeshesAndAddsTheContactLine()
        Using project As New ProyectoGeom()
            ' The surfaces z = x and z = 5 meet along x = 5.
            Dim tilted = Grid(project, "tilted", 4, Function(x, y) x)
            Dim flat = Grid(project, "flat", 4, Function(x, y) 5)
            Dim result = MeshIntersections.Calculate(MeshIntersectionOperations.Capture(project, tilted), MeshIntersectionOperations.Capture(project, flat))
            Dim parts = MeshIntersectionOperations.Apply(project, tilted, flat, result, True, True, "Intersect", Function(name, n) name & " " & n, "Contact")
            ' Apply returns one group for each split part of both meshes.
            Assert.Equal(result.First.Parts.Length + result.Second.Parts.Length, parts.Length)
            Assert.True(parts.Length >= 4)
            Dim contact = project.Lineas.GetSegmentsOfGroup(0).ToList()
            ' Every contact segment lies at x = 5. Their lengths along Y add up to 10, so the line
            ' crosses the whole grid.
            Assert.All(contact, Sub(s) Assert.Equal(5.0, s.StartPoint.X, 6))
            Assert.Equal(10.0, contact.Sum(Function(s) Math.Abs(s.EndPoint.Y - s.StartPoint.Y)), 6)
            ' The source mesh is hidden after the split. Undo shows it again and marks the contact
            ' group deleted.
            Assert.False(project.Triangulos.Groups(tilted).Visible)
            Assert.True(project.Undo())
            Assert.True(project.Triangulos.Groups(tilted).Visible)
            Assert.True(project.Lineas.Groups(0).Deleted)
        End Using
    End Sub

    <Fact>
    Public Sub TaubinSmoothingAddsASmoothedCopyAndHidesTheOriginal()
        Using project As New ProyectoGeom()
            ' Only the vertex at (5, 5) is raised, to height 4.
            Dim spiked = Grid(project, "spike", 4, Function(x, y) If(x = 5 AndAlso y = 5, 4, 0))
            Dim snapshot = TaubinSmoothingOperations.Capture(project, spiked, False)
            Dim result = TaubinMeshSmoother.Smooth(snapshot.Source, New TaubinMeshSmoother.Options(3))
            Dim smoothed = TaubinSmoothingOperations.Apply(project, snapshot, result, "Smooth", "Taubin", True)
            ' The copy is added as group 1, right after the source group 0.
            Assert.Equal(1, smoothed)
            Assert.Equal(32, project.Triangulos.GetTrianglesOfGroup(smoothed).Count())
            ' Three smoothing passes bring the spike down to no higher than 2.
            Assert.InRange(Positions(project, smoothed).Max(Function(p) p.Z), 0.0, 2.0)
            Assert.False(project.Triangulos.Groups(spiked).Visible)
            ' A second apply of the same snapshot is refused: the project changed since the capture.
            Assert.Equal("SourceChanged", Assert.Throws(Of ArgumentException)(Sub() TaubinSmoothingOperations.Apply(project, snapshot, result, "Smooth", "Taubin", True)).Message)
        End Using
    End Sub

    <Fact>
    Public Sub RemeshingAddsAFinerMeshOnTheSamePlane()
        Using project As New ProyectoGeom()
            ' The test expects every vertex of the remeshed result to stay at z = 1 on this flat
            ' grid.
            Dim plane = Grid(project, "plane", 2, Function(x, y) 1)
            Dim snapshot = TaubinSmoothingOperations.Capture(project, plane, False)
            Dim result = IsotropicRemesher.Remesh(snapshot.Source.Vertices, snapshot.Source.Triangles, New IsotropicRemesher.Options(2, 0.01))
            Dim remeshed = MeshRemeshingOperations.Apply(project, snapshot, result, "Remeshed", "Remesh")
            Assert.Equal(result.Triangles.Length, project.Triangulos.GetTrianglesOfGroup(remeshed).Count())
            Assert.True(result.Triangles.Length > 8)
            Assert.All(Positions(project, remeshed), Sub(p) Assert.Equal(1.0, p.Z, 9))
            ' Unlike smoothing, remeshing leaves the source group visible.
            Assert.True(project.Triangulos.Groups(plane).Visible)
        End Using
    End Sub

    <Fact>
    Public Sub TriangleContoursBecomeASurfaceGroupAtEachLevel()
        Using project As New ProyectoGeom()
            ' On the ramp z = x, every contour point has X equal to its Z.
            Dim ramp = Grid(project, "ramp", 4, Function(x, y) x)
            Dim source = SurfaceOperationTests.Ref(TipoEntidad.Triangulo, ramp)
            Assert.Contains(source, TriangleContourOperations.Sources(project))
            ' Capture returns a function, which is called below with ().
            Dim faces = SurfaceEnvelopeOperations.Capture(project, source, True)
            Dim result = TriangleContours.Generate(faces(), ContourPlane.XY, 2.5, 0)
            Dim index = TriangleContourOperations.AddResult(project, result, source, "Contours", "Contours")
            Dim segments = project.Superficies.GetSegmentsOfGroup(index).ToList()
            Assert.Equal(result.Segments.Count, segments.Count)
            Assert.All(segments, Sub(s) Assert.Equal(s.StartPoint.X, s.StartPoint.Z, 9))
            ' The segments at level 5 span 10 along Y, the full width of the ramp.
            Assert.Equal(10.0, segments.Where(Function(s) Math.Abs(s.StartPoint.Z - 5) < 0.000000001).Sum(Function(s) Math.Abs(s.EndPoint.Y - s.StartPoint.Y)), 6)
        End Using
    End Sub

    <Fact>
    Public Sub SurfaceVolumeAddsTheMeshOfTheCalculation()
        Using project As New ProyectoGeom()
            Dim upper = Grid(project, "upper", 2, Function(x, y) 5)
            Dim lower = Grid(project, "lower", 2, Function(x, y) 2)
            Dim result = SurfaceGridVolume.Calculate(SurfaceEnvelopeOperations.Capture(project, SurfaceOperationTests.Ref(TipoEntidad.Triangulo, upper), True)(),
                                                     SurfaceEnvelopeOperations.Capture(project, SurfaceOperationTests.Ref(TipoEntidad.Triangulo, lower), True)(),
                                                     1, 1, CancellationToken.None, Nothing, 0, SurfaceVolumeMeshSide.Upper)
            ' The expected 300 is a gap of 3 between z 5 and z 2 over an area of 100.
            Assert.Equal(300.0, result.Volume, 6)
            Dim mesh = SurfaceVolumeOperations.AddMesh(project, result, "Volume", "Volume")
            ' The mesh becomes group 2, after the upper and lower grids. With
            ' SurfaceVolumeMeshSide.Upper its vertices sit at z 5.
            Assert.Equal(2, mesh)
            Assert.Equal(result.Triangles.Count, project.Triangulos.GetTrianglesOfGroup(mesh).Count())
            Assert.All(Positions(project, mesh), Sub(p) Assert.Equal(5.0, p.Z, 9))
        End Using
    End Sub

    <Fact>
    Public Sub ClosedTriangleVolumeOfABoxMeshAndTheOpenFacesOfABrokenOne()
        Using project As New ProyectoGeom()
            Dim box = AddBox(project, 2, 3, 4)
            Dim faces = ClosedTriangleVolumeOperations.Capture(project, SurfaceOperationTests.Ref(TipoEntidad.Triangulo, box))
            ' The closed box measures 2 × 3 × 4 = 24.
            Assert.Equal(24.0, ClosedTriangleVolume.Calculate(faces, CancellationToken.None, True).Volume, 6)

            ' This second box has no bottom face, so it is open and the volume calculation throws.
            Dim open = AddBox(project, 2, 3, 4, 2)
            Dim openFaces = ClosedTriangleVolumeOperations.Capture(project, SurfaceOperationTests.Ref(TipoEntidad.Triangulo, open))
            Dim failure = Assert.Throws(Of ClosedTriangleVolumeException)(Sub() ClosedTriangleVolume.Calculate(openFaces, CancellationToken.None, True))
            ' The faces named in the exception are added as error group 2. The test then expects a
            ' single triangle entity to be selected.
            Dim added = ClosedTriangleVolumeOperations.AddErrors(project, openFaces, failure, "Errors", "Errors")
            Assert.Equal(2, added.Group)
            Assert.Equal(failure.FaceIndices.Length, added.Triangles)
            Assert.Equal(added.Triangles, project.Triangulos.GetTrianglesOfGroup(added.Group).Count())
            Assert.Equal(TipoEntidad.Triangulo, project.SelectedEntities.Single().Tipo)
        End Using
    End Sub

End Class
