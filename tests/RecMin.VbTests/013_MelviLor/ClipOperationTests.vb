Imports GarmeRen
Imports MelviLor
Imports MelviLor.ModeloGeometria.Clipping

Public Class ClipOperationTests

    ' A closed 10 x 10 square line, a point inside it and one outside, and two triangles: one inside, one outside.
    Friend Shared Function SquareProject() As ProyectoGeom
        Dim project As New ProyectoGeom()
        EntitiesSaveHelper.GuardarComoLinea(project, New List(Of Point3D) From {New Point3D(0, 0, 0), New Point3D(10, 0, 0), New Point3D(10, 10, 0), New Point3D(0, 10, 0)}, True)
        EntitiesSaveHelper.GuardarComoPuntos(project, New List(Of Point3D) From {New Point3D(5, 5, 3), New Point3D(20, 20, 3)})
        Dim t = project.Triangulos
        Dim g = t.AddGroup("mesh")
        For Each origin In {1.0, 21.0}
            Dim v = t.AddVertex(New Point3D(origin, 1, 0))
            t.AddVertex(New Point3D(origin + 2, 1, 0))
            t.AddVertex(New Point3D(origin, 3, 0))
            t.AddTriangleToGroup(g, v, v + 1, v + 2, 0)
        Next
        Return project
    End Function

    <Fact>
    Public Sub ClosedLineClipKeepsWhatIsInsideAndUndoBringsTheRestBack()
        Using project = SquareProject()
            Assert.True(ClosedLineClipOperations.CanClip(project, 0))
            ' Inside keeps what lies within the square, so the point at (20, 20) and the triangle
            ' at x 21 go, while the clip line keeps its four sides.
            Dim command = ClosedLineClipOperations.BuildCommand(project, 0, ClipKeepMode.Inside)
            project.EjecutarComando(command)
            Assert.Equal({(5.0, 5.0)}, project.Puntos.Points.Select(Function(p) (p.Position.X, p.Position.Y)))
            Dim kept = project.Triangulos.GetTrianglesOfGroup(0).Single()
            Assert.Equal(1.0, project.Triangulos.Vertices(kept.V0).Position.X)
            Assert.Equal(4, project.Lineas.GetSegmentsOfGroup(0).Count())
            ' The whole clip is one command, so one Undo brings back both the point and the
            ' triangle.
            Assert.True(project.Undo())
            Assert.Equal(2, project.Puntos.Points.Count)
            Assert.Equal(2, project.Triangulos.GetTrianglesOfGroup(0).Count())
        End Using
    End Sub

    <Fact>
    Public Sub ClosedLineClipRefusesAnOpenLine()
        Using project As New ProyectoGeom()
            EntitiesSaveHelper.GuardarComoLinea(project, New List(Of Point3D) From {New Point3D(0, 0, 0), New Point3D(10, 0, 0), New Point3D(10, 10, 0)}, False)
            Assert.False(ClosedLineClipOperations.CanClip(project, 0))
            ' Called without a keep mode, BuildCommand still checks the line and throws
            ' InvalidLine for the open one.
            Assert.Equal("InvalidLine", Assert.Throws(Of ArgumentException)(Sub() ClosedLineClipOperations.BuildCommand(project, 0)).Message)
        End Using
    End Sub

    <Fact>
    Public Sub PrismClipSplitsTheCrossingTriangleAndKeepsTheOutsideInANewGroup()
        Using project = SquareProject()
            Dim t = project.Triangulos
            ' A right triangle with legs of 10 crossing the square's east side at x = 10.
            Dim v = t.AddVertex(New Point3D(5, 2, 0))
            t.AddVertex(New Point3D(15, 2, 0))
            t.AddVertex(New Point3D(5, 12, 0))
            t.AddTriangleToGroup(0, v, v + 1, v + 2, 0)
            ' The clip volume is built from the square's four segments. Calculate gets copies of
            ' the vertex and triangle lists and returns its own vertex list, since split triangles
            ' need new vertices.
            Dim volume = ClosedLineClipOperations.CreateVolume(project.Lineas.GetSegmentsOfGroup(0).ToList())
            Dim result = TriangleLineClipOperations.Calculate(t.Vertices.ToList(), t.GetTrianglesOfGroup(0).ToArray(), volume, True)
            ' Half the absolute cross product of two edges gives each triangle's plan area. The
            ' sum uses the vertex list passed in, so split pieces are measured with the result's
            ' vertices rather than the project's.
            Dim area = Function(tris As IEnumerable(Of Triangle), verts As List(Of TriVertex)) tris.Sum(Function(f)
                                                                                                        Dim a = verts(f.V0).Position, b = verts(f.V1).Position, c = verts(f.V2).Position
                                                                                                        Return Math.Abs((b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y)) / 2
                                                                                                    End Function)
            ' Inside: the first triangle (area 2) and the part of the big one west of x = 10 and south of y = 10; outside: the second and the corners cut off east (12.5) and north (2).
            Assert.Equal(2 + 50 - 12.5 - 2, area(result.Inside, result.Vertices), 6)
            ' The hypotenuse meets x = 10 at y 7, cutting off an east corner with legs of 5
            ' (12.5). It meets y = 10 at x 7, cutting off a north corner with legs of 2 (2). The
            ' big triangle is 10 x 10 / 2 = 50.
            Assert.Equal(2 + 12.5 + 2, area(result.Outside, result.Vertices), 6)
            ' Both keeps the inside part in group 0 and moves the outside part to a new group
            ' named Outside; the returned index is 1.
            Dim outside = TriangleLineClipOperations.Apply(project, 0, result, TriangleLineKeep.Both, "Outside", "Clip")
            Assert.Equal(1, outside)
            Assert.Equal(result.Inside.Count, t.GetTrianglesOfGroup(0).Count())
            Assert.Equal(result.Outside.Count, t.GetTrianglesOfGroup(1).Count())
            ' One Undo restores group 0 to its three original triangles: the two from
            ' SquareProject and the big one.
            Assert.True(project.Undo())
            Assert.Equal(3, t.GetTrianglesOfGroup(0).Count())
        End Using
    End Sub

End Class
