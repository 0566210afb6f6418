Imports System.Threading
Imports GalvaRo.Surfaces
Imports GarmeRen
Imports MelviLor

' Surface and triangulation jobs as 015's dialogs run them: capture from the project, compute (007), add back.
Public Class SurfaceOperationTests

    ''' <summary>Adds an n x n grid triangulation of a size x size square with heights z(x, y); returns its group.</summary>
    Friend Shared Function AddGrid(project As ProyectoGeom, name As String, n As Integer, size As Double, z As Func(Of Double, Double, Double)) As Integer
        Dim t = project.Triangulos
        Dim g = t.AddGroup(name)
        ' Numbering starts after the existing vertices, so a second grid in the same project gets
        ' its own indices, offset by first.
        Dim first = t.Vertices.Count
        ' h is the cell size. With n 4 and size 10 it is 2.5.
        Dim h = size / n
        ' There are n + 1 rows and n + 1 columns of vertices, added row by row, so n = 4 gives 25
        ' vertices.
        For j = 0 To n
            For i = 0 To n
                t.AddVertex(New Point3D(i * h, j * h, z(i * h, j * h)))
            Next
        Next
        For j = 0 To n - 1
            For i = 0 To n - 1
                ' The index is row-major. v is the lower-left corner of cell (i, j), v + 1 is its
                ' right neighbour, v + n + 1 is the vertex above and v + n + 2 is above-right. For
                ' n = 4, cell (0, 0) uses first, first+1, first+5 and first+6.
                Dim v = first + j * (n + 1) + i
                ' Each cell is split into two triangles along the diagonal from v to v + n + 2, so
                ' n = 4 gives 32 triangles.
                t.AddTriangleToGroup(g, v, v + 1, v + n + 2, 0)
                t.AddTriangleToGroup(g, v, v + n + 2, v + n + 1, 0)
            Next
        Next
        project.EnsureDrawItem(TipoEntidad.Triangulo, g)
        Return g
    End Function

    ''' <summary>
    ''' Builds a reference to a whole group of the given kind. SectionOperationTests also uses it.
    ''' </summary>
    Friend Shared Function Ref(kind As TipoEntidad, index As Integer) As EntityRef
        Return New EntityRef With {.Tipo = kind, .GroupIndex = index}
    End Function

    <Fact>
    Public Sub ClosedLineTriangulationFillsEachClosedLineAndUndoRemovesTheMesh()
        Using project As New ProyectoGeom()
            ' A closed outline with five vertices, which fills with 5 - 2 = 3 triangles.
            EntitiesSaveHelper.GuardarComoLinea(project, New List(Of Point3D) From {New Point3D(0, 0, 1), New Point3D(4, 0, 1), New Point3D(4, 3, 2), New Point3D(2, 5, 2), New Point3D(0, 3, 1)}, True)
            Assert.True(ClosedLineTriangulationOperations.Available(project, 0))
            ' The index is repeated, yet Assert.Single below still requires exactly one mesh.
            Dim sources = ClosedLineTriangulationOperations.Capture(project, {0, 0})
            Dim batch = ClosedLineTriangulationOperations.Calculate(sources, CancellationToken.None)
            Dim added = ClosedLineTriangulationOperations.AddResult(project, batch)
            Dim mesh = Assert.Single(added)
            Assert.Equal(3, project.Triangulos.GetTrianglesOfGroup(mesh).Count())
            Assert.True(project.Undo())
            ' Undo marks the mesh group as deleted.
            Assert.True(project.Triangulos.Groups(mesh).Deleted)
        End Using
    End Sub

    <Fact>
    Public Sub UpperEnvelopeOfTwoMeshesKeepsTheHigherAndHidesTheSources()
        Using project As New ProyectoGeom()
            ' The tilted surface z = x and the flat surface z = 5 cover the same square and cross
            ' along x = 5.
            Dim tilted = AddGrid(project, "tilted", 4, 10, Function(x, y) x)
            Dim flat = AddGrid(project, "flat", 4, 10, Function(x, y) 5)
            Dim first = Ref(TipoEntidad.Triangulo, tilted), second = Ref(TipoEntidad.Triangulo, flat)
            ' Each Capture returns a function, and it is called at once to read the mesh.
            Dim result = SurfaceEnvelope.Generate(SurfaceEnvelopeOperations.Capture(project, first)(), SurfaceEnvelopeOperations.Capture(project, second)(), True)
            ' CaptureSurfaceResults also returns a callable, which is run straight away on the
            ' result.
            SurfaceEnvelopeOperations.CaptureSurfaceResults(project, first, second)(result, CancellationToken.None)
            Dim index = SurfaceEnvelopeOperations.AddResult(project, result, first, second, "Upper", "Contact", True, "Envelope")
            ' Groups 0 and 1 are the sources, so the envelope lands at index 2.
            Assert.Equal(2, index)
            Dim t = project.Triangulos
            Dim added = t.Triangles.Where(Function(f) f.GroupIndex >= 2).SelectMany(Function(f) {f.V0, f.V1, f.V2}).Select(Function(v) t.Vertices(v).Position).ToList()
            Assert.NotEmpty(added)
            ' Every new vertex sits on the higher surface, Z = max(X, 5). At X 7.5 that gives 7.5,
            ' and at X 2.5 it gives 5.
            Assert.All(added, Sub(p) Assert.Equal(Math.Max(p.X, 5), p.Z, 6))
            Assert.Equal("Contact", project.Lineas.Groups.Single().Name)
            ' The sources are hidden once the envelope is added.
            Assert.False(t.Groups(tilted).Visible)
            Assert.True(project.Undo())
            ' Undo makes the hidden source visible again.
            Assert.True(t.Groups(tilted).Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SurfaceBoundaryOfAMeshBecomesOneClosedLine()
        Using project As New ProyectoGeom()
            ' A 3 x 3 grid on a 9 x 9 square, all at height 2.
            Dim mesh = AddGrid(project, "pad", 3, 9, Function(x, y) 2)
            Dim loops = SurfaceBoundaryOperations.Capture(project, Ref(TipoEntidad.Triangulo, mesh))()
            Dim lines = SurfaceBoundaryOperations.AddResult(project, Ref(TipoEntidad.Triangulo, mesh), loops, "Edge", "Boundary")
            Dim index = Assert.Single(lines)
            Assert.True(project.Lineas.Groups(index).Closed)
            Dim segments = project.Lineas.GetSegmentsOfGroup(index).ToList()
            ' The outline of a 9 x 9 square, measured in plan, is 4 x 9 = 36 long.
            Assert.Equal(36.0, segments.Sum(Function(s) Math.Sqrt((s.EndPoint.X - s.StartPoint.X) ^ 2 + (s.EndPoint.Y - s.StartPoint.Y) ^ 2)), 6)
        End Using
    End Sub

    <Fact>
    Public Sub SurfaceCleanupRewritesTheGroupAndUndoPutsTheSegmentsBack()
        Using project As New ProyectoGeom()
            ' Three points in a row along y = 0 followed by a turn give three segments.
            Dim index = EntitiesSaveHelper.GuardarComoSuperficie(project, New List(Of Point3D) From {New Point3D(0, 0, 0), New Point3D(1, 0, 0), New Point3D(2, 0, 0), New Point3D(2, 1, 0)}, False)
            Dim snapshots = SurfaceCleanupOperations.Capture(project, {index})
            ' The tolerance of 0.001 lets the straight run (0,0)-(1,0)-(2,0) collapse into one
            ' segment, which leaves two.
            Dim results = snapshots.Select(Function(s) SurfacePolylineCleanup.Clean(s.Segments, 0.001, 1)).ToArray()
            Assert.NotNull(SurfaceCleanupOperations.Apply(project, snapshots, results, "Cleanup"))
            Assert.Equal(2, project.Superficies.GetSegmentsOfGroup(index).Count())
            Assert.True(project.Undo())
            ' Undo puts the three original segments back.
            Assert.Equal(3, project.Superficies.GetSegmentsOfGroup(index).Count())
            ' A second pass over the cleaned group changes nothing and gives no command.
            Assert.True(project.Redo())
            Dim again = SurfaceCleanupOperations.Capture(project, {index})
            Assert.Null(SurfaceCleanupOperations.Apply(project, again, again.Select(Function(s) SurfacePolylineCleanup.Clean(s.Segments, 0.001, 1)).ToArray(), "Cleanup"))
        End Using
    End Sub

End Class
