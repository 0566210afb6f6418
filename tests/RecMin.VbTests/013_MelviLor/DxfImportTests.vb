Imports System.IO
Imports GarmeRen
Imports MelviLor

''' <summary>
''' Each test writes a DXF file under a unique temporary name, loads it into a fresh project through
''' the DXF reader, and deletes the file in Finally whether or not the asserts pass.
''' </summary>
Public Class DxfImportTests

    <Fact>
    Public Sub DxfWrittenByTheExporterComesBackWithItsGeometry()
        ' The Guid is written in "N" format, 32 hex digits without hyphens, so tests running at
        ' the same time never share a file.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinDxf" & Guid.NewGuid().ToString("N") & ".dxf")
        Try
            Dim project As New ProyectoGeom()
            ' The project gets one entity of each kind the DXF writer handles: two points, a
            ' three-point surface line and a four-point triangulation.
            EntitiesSaveHelper.GuardarComoPuntos(project, New List(Of Point3D) From {New Point3D(5, 6, 7), New Point3D(8, 9, 10)})
            EntitiesSaveHelper.GuardarComoSuperficie(project, New List(Of Point3D) From {New Point3D(0, 0, 1), New Point3D(10, 0, 2), New Point3D(10, 10, 3)}, False)
            EntitiesSaveHelper.GuardarComoTriangulacion(project, New List(Of Point3D) From {New Point3D(0, 0, 0), New Point3D(4, 0, 1), New Point3D(4, 4, 2), New Point3D(0, 4, 3)})
            QuavaRex.Dxf.DxfExporter.Export(project, path)

            Dim opened As New ProyectoGeom()
            ' The format is chosen by the "DXF" code. The last argument is passed as 0, as in the
            ' other import tests.
            RecMinImporter.CargarRecMinEnProyecto(opened, path, "DXF", 0)

            ' The comparisons use sorted text, so the order in which the writer emits entities
            ' does not matter, but every coordinate must read back exactly.
            Assert.Equal(Points(project), Points(opened))
            Assert.Equal(Segments(project), Segments(opened))
            Assert.Equal(Triangles(project), Triangles(opened))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub DxfImportKeepsEachLayersFacesInItsTriangleGroup()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinDxf" & Guid.NewGuid().ToString("N") & ".dxf")
        Try
            ' This is a minimal DXF written by hand as alternating group-code and value lines,
            ' with a single ENTITIES section.
            Dim lines As New List(Of String) From {"0", "SECTION", "2", "ENTITIES"}
            ' There are four faces on layers A and B in turn, so the layers are interleaved in the
            ' file. Each face is shifted 10 along X, so the faces at 0, 10, 20 and 30 never
            ' overlap.
            For Each face In {("A", 0), ("B", 10), ("A", 20), ("B", 30)}
                ' Code 8 is the layer and codes 10 to 33 are the four corners. The third and
                ' fourth corners are equal, which DXF treats as a triangle.
                lines.AddRange({"0", "3DFACE", "8", face.Item1, "10", $"{face.Item2}", "20", "0", "30", "0", "11", $"{face.Item2 + 5}", "21", "0", "31", "0",
                                "12", $"{face.Item2}", "22", "5", "32", "1", "13", $"{face.Item2}", "23", "5", "33", "1"})
            Next
            lines.AddRange({"0", "ENDSEC", "0", "EOF"})
            File.WriteAllLines(path, lines)

            Dim opened As New ProyectoGeom()
            RecMinImporter.CargarRecMinEnProyecto(opened, path, "DXF", 0)

            ' Exactly two groups of two triangles each means faces from the same layer were
            ' gathered together even though they were not adjacent in the file.
            Assert.Equal({2, 2}, Enumerable.Range(0, opened.Triangulos.Groups.Count).Select(Function(g) opened.Triangulos.GetTrianglesOfGroup(g).Count()))
        Finally
            File.Delete(path)
        End Try
    End Sub

    ''' <summary>
    ''' The interpolation formats each double with the current culture. The same format is used on
    ''' both sides of every comparison.
    ''' </summary>
    Private Shared Function Text(p As Point3D) As String
        Return $"{p.X} {p.Y} {p.Z}"
    End Function

    Private Shared Function Points(p As ProyectoGeom) As List(Of String)
        ' Sorting makes the list independent of the order in which points were loaded.
        Return p.Puntos.Points.Select(Function(e) Text(e.Position)).OrderBy(Function(s) s).ToList()
    End Function

    Private Shared Function Segments(p As ProyectoGeom) As List(Of String)
        Return p.Superficies.Segments.Select(Function(s) Text(s.StartPoint) & " " & Text(s.EndPoint)).OrderBy(Function(s) s).ToList()
    End Function

    Private Shared Function Triangles(p As ProyectoGeom) As List(Of String)
        ' The corner texts inside each triangle are sorted, so a triangle compares equal whatever
        ' its vertex indices or winding after import, as long as its three positions are the same.
        Return p.Triangulos.Triangles.Select(Function(t) String.Join(" ", {t.V0, t.V1, t.V2}.Select(Function(v) Text(p.Triangulos.Vertices(v).Position)).OrderBy(Function(s) s))).OrderBy(Function(s) s).ToList()
    End Function

End Class
