Imports System.IO
Imports GarmeRen
Imports MelviLor

Public Class LegacyFileTests

    <Theory>
    <InlineData(TipoEntidad.Linea, ".lin", "LIN")>
    <InlineData(TipoEntidad.Superficie, ".sup", "SUP")>
    <InlineData(TipoEntidad.Triangulo, ".t3", "T3")>
    Public Sub EntitySavedAsRecMinFileLoadsAgain(kind As TipoEntidad, extension As String, queabro As String)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinLegacy" & Guid.NewGuid().ToString("N") & extension)
        Dim pts As New List(Of Point3D) From {New Point3D(100, 200, 10), New Point3D(150, 200, 12), New Point3D(150, 260, 14), New Point3D(100, 250, 11)}
        Try
            Dim project As New ProyectoGeom()
            Select Case kind
                Case TipoEntidad.Linea : EntitiesSaveHelper.GuardarComoLinea(project, pts, True)
                Case TipoEntidad.Superficie : EntitiesSaveHelper.GuardarComoSuperficie(project, pts, True)
                Case Else : EntitiesSaveHelper.GuardarComoTriangulacion(project, pts)
            End Select
            EntityFileExporter.Save(project, kind, EntityFileExporter.Visible(project, kind), path)

            Dim opened As New ProyectoGeom()
            RecMinImporter.CargarRecMinEnProyecto(opened, path, queabro, 0)
            Assert.Equal(Geometry(project, kind), Geometry(opened, kind))
        Finally
            File.Delete(path)
        End Try
    End Sub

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
            Case Else
                For Each t In project.Triangulos.Triangles
                    For Each v In {t.V0, t.V1, t.V2}
                        Dim p = project.Triangulos.Vertices(v).Position
                        result.Add((p.X, p.Y, p.Z))
                    Next
                Next
        End Select
        Assert.NotEmpty(result)
        Return result
    End Function

End Class
