Imports System.IO
Imports System.Windows.Forms
Imports GarmeRen
Imports MelviLor

''' <summary>
''' Round-trips entities through the RecMin native file formats, and reads a hand-written points
''' file.
''' </summary>
Public Class LegacyFileTests

    ''' <summary>
    ''' Each row pairs an entity kind with the extension it is saved under and the reader code used
    ''' to load it. Points saved as .csv and as .dat are both read with "PTS".
    ''' </summary>
    <Theory>
    <InlineData(TipoEntidad.Linea, ".lin", "LIN")>
    <InlineData(TipoEntidad.Superficie, ".sup", "SUP")>
    <InlineData(TipoEntidad.Triangulo, ".t3", "T3")>
    <InlineData(TipoEntidad.Punto, ".csv", "PTS")>
    <InlineData(TipoEntidad.Punto, ".dat", "PTS")>
    Public Sub EntitySavedAsRecMinFileLoadsAgain(kind As TipoEntidad, extension As String, queabro As String)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinLegacy" & Guid.NewGuid().ToString("N") & extension)
        ' The same four points serve as a line, a surface, a point set or a triangulation.
        Dim pts As New List(Of Point3D) From {New Point3D(100, 200, 10), New Point3D(150, 200, 12), New Point3D(150, 260, 14), New Point3D(100, 250, 11)}
        Try
            Dim project As New ProyectoGeom()
            Select Case kind
                Case TipoEntidad.Linea : EntitiesSaveHelper.GuardarComoLinea(project, pts, True)
                Case TipoEntidad.Superficie : EntitiesSaveHelper.GuardarComoSuperficie(project, pts, True)
                Case TipoEntidad.Punto : EntitiesSaveHelper.GuardarComoPuntos(project, pts)
                Case Else : EntitiesSaveHelper.GuardarComoTriangulacion(project, pts)
            End Select
            ' Only the groups of this kind that Visible returns are written.
            EntityFileExporter.Save(project, kind, EntityFileExporter.Visible(project, kind), path)

            Dim opened As New ProyectoGeom()
            Load(opened, path, queabro, 0)
            ' Geometry keeps load order, so the reader must return coordinates in the same order
            ' they were written.
            Assert.Equal(Geometry(project, kind), Geometry(opened, kind))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub RecMinPointsFileLoadsItsPointsAndSkipsNoteAndLineBlocks()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinLegacy" & Guid.NewGuid().ToString("N") & ".pts")
        ' The file holds three blocks in turn: a TX0 notes block, a LIN line block and a PTS block
        ' with two points. Only the last block should reach the project.
        File.WriteAllText(path, """RecMin"",""TX0"",2,4,1,5" & vbCrLf & "255,1,0,0" & vbCrLf & """Notas"",0,0,0" & vbCrLf & "5,6,7,""Pozo 1"",0" & vbCrLf &
                          """RecMin"",""LIN"",3,4,1,6" & vbCrLf & "255,1,0,#FALSE#" & vbCrLf & """Eje"",0,0,""""" & vbCrLf & "#TRUE#,0,0,0" & vbCrLf & "0,0,0,1,1,1" & vbCrLf &
                          """RecMin"",""PTS"",3,4,2,3" & vbCrLf & "255,3,1,0" & vbCrLf & """C:\datos\Sondeos"",0,0,0" & vbCrLf & "#FALSE#,0,0,0" & vbCrLf &
                          "100.5,200.25,10" & vbCrLf & "110,205,12.5" & vbCrLf)
        Try
            Dim project As New ProyectoGeom()
            Load(project, path, "PTS", 0)
            ' The line and note blocks before the points block leave no segments and no note
            ' groups.
            Assert.Empty(project.Lineas.Segments)
            Assert.Equal(0, project.Notas.Groups.Count)
            Dim group = Assert.Single(project.Puntos.Groups)
            ' The test expects the group to be named after the last part of the stored path, with
            ' point size 3 and hidden.
            Assert.Equal(("Sondeos", 3, False), (group.Name, group.PointSize, group.Visible))
            ' The coordinates are read with a decimal point, so 100.5 stays 100.5.
            Assert.Equal({(100.5, 200.25, 10.0), (110.0, 205.0, 12.5)}, Geometry(project, TipoEntidad.Punto))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub SceneSavedAsTotLoadsAgainWithEveryKind()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinScene" & Guid.NewGuid().ToString("N") & ".tot")
        Dim pts As New List(Of Point3D) From {New Point3D(100, 200, 10), New Point3D(150, 200, 12), New Point3D(150, 260, 14), New Point3D(100, 250, 11)}
        Dim kinds = {TipoEntidad.Linea, TipoEntidad.Punto, TipoEntidad.Superficie, TipoEntidad.Triangulo}
        Try
            Dim project As New ProyectoGeom()
            EntitiesSaveHelper.GuardarComoLinea(project, pts, True)
            EntitiesSaveHelper.GuardarComoPuntos(project, pts)
            EntitiesSaveHelper.GuardarComoSuperficie(project, pts, True)
            EntitiesSaveHelper.GuardarComoTriangulacion(project, pts)
            ' A .tot scene holds every entity kind in one file.
            ProjectDocumentFiles.WriteScene(project, path)

            Dim opened As New ProyectoGeom()
            Load(opened, path, "TOT", 0)
            ' Each kind is compared on its own. Geometry fails if a kind loads empty, so every
            ' kind must survive the round trip.
            For Each kind In kinds
                Assert.Equal(Geometry(project, kind), Geometry(opened, kind))
            Next
        Finally
            File.Delete(path)
        End Try
    End Sub

    ' A read error is reported in a message box: it is closed as soon as it shows, so a broken reader fails the test instead of hanging it.
    Private Shared Sub Load(project As ProyectoGeom, path As String, queabro As String, linasup As Integer)
        ' The handler closes every open form each time the message loop goes idle. ToList copies
        ' OpenForms first, because closing a form changes that collection during the loop.
        Dim closeMessages As EventHandler = Sub()
                                                For Each open In Application.OpenForms.Cast(Of Form)().ToList()
                                                    open.Close()
                                                Next
                                            End Sub
        ' The handler is attached only around the import and removed in Finally, so forms opened
        ' later by other tests are left alone.
        AddHandler Application.Idle, closeMessages
        Try
            RecMinImporter.CargarRecMinEnProyecto(project, path, queabro, linasup)
        Finally
            RemoveHandler Application.Idle, closeMessages
        End Try
    End Sub

    ''' <summary>
    ''' Each segment adds its start and then its end point. Each triangle adds the positions of V0,
    ''' V1 and V2 in that order, so both order and count are compared.
    ''' </summary>
    Private Shared Function Geometry(project As ProyectoGeom, kind As TipoEntidad) As List(Of (Double, Double, Double))
        Dim result As New List(Of (Double, Double, Double))
        Select Case kind
            Case TipoEntidad.Linea
                For Each s In project.Lineas.Segments
                    result.Add((s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z))
                    result.Add((s.EndPoint.X, s.EndPoint.Y, s.EndPoint.Z))
                Next
            Case TipoEntidad.Superficie
                For Each s In project.Superficies.Segments
                    result.Add((s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z))
                    result.Add((s.EndPoint.X, s.EndPoint.Y, s.EndPoint.Z))
                Next
            Case TipoEntidad.Punto
                For Each p In project.Puntos.Points
                    result.Add((p.Position.X, p.Position.Y, p.Position.Z))
                Next
            Case Else
                For Each t In project.Triangulos.Triangles
                    For Each v In {t.V0, t.V1, t.V2}
                        Dim p = project.Triangulos.Vertices(v).Position
                        result.Add((p.X, p.Y, p.Z))
                    Next
                Next
        End Select
        ' Without this check, a reader that loaded nothing would pass by comparing two empty
        ' lists.
        Assert.NotEmpty(result)
        Return result
    End Function

End Class
