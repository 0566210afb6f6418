Imports System.IO
Imports GarmeRen
Imports MelviLor

Public Class ProjectDocumentTests

    <Fact>
    Public Sub SavedProjectOpensAgainWithItsPoints()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinDocument" & Guid.NewGuid().ToString("N") & ".rmrx")
        Try
            Dim project As New ProyectoGeom()
            Dim points As New List(Of Point3D) From {New Point3D(100.5, 200.25, 10), New Point3D(110, 205, 12.5), New Point3D(120, 190, 9)}
            EntitiesSaveHelper.GuardarComoPuntos(project, points)
            Dim snapshot As New ProjectDocumentSnapshot(project)
            snapshot.Write(path)
            project.MarkDocumentSaved(path, snapshot.Revision)
            Assert.False(project.HasUnsavedChanges)

            Dim opened As New ProyectoGeom()
            RecMinImporter.CargarRMRXEnProyecto(opened, path, False)

            Assert.Equal(1, opened.Puntos.Groups.Count)
            Dim read = opened.Puntos.GetPointsOfGroup(0).Select(Function(p) (p.Position.X, p.Position.Y, p.Position.Z)).ToList()
            Assert.Equal(points.Select(Function(p) (p.X, p.Y, p.Z)), read)
        Finally
            File.Delete(path)
        End Try
    End Sub

End Class
