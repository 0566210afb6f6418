Imports System.IO
Imports GarmeRen
Imports MelviLor

Public Class ProjectDocumentTests

    <Fact>
    Public Sub SavedProjectOpensAgainWithItsPoints()
        ' The GUID in the name keeps repeated or parallel runs from sharing a file, and the
        ' Finally block deletes it even when an assertion fails.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinDocument" & Guid.NewGuid().ToString("N") & ".rmrx")
        Try
            Dim project As New ProyectoGeom()
            Dim points As New List(Of Point3D) From {New Point3D(100.5, 200.25, 10), New Point3D(110, 205, 12.5), New Point3D(120, 190, 9)}
            EntitiesSaveHelper.GuardarComoPuntos(project, points)
            ' The snapshot is taken before writing. Its Revision is what MarkDocumentSaved
            ' records, so the project counts as saved only for the state that reached the file,
            ' and HasUnsavedChanges must then be False.
            Dim snapshot As New ProjectDocumentSnapshot(project)
            snapshot.Write(path)
            project.MarkDocumentSaved(path, snapshot.Revision)
            Assert.False(project.HasUnsavedChanges)

            ' A fresh project loads the file, so every point checked below comes from disk rather
            ' than from the project that wrote it.
            Dim opened As New ProyectoGeom()
            RecMinImporter.CargarRMRXEnProyecto(opened, path, False)

            Assert.Equal(1, opened.Puntos.Groups.Count)
            Dim read = opened.Puntos.GetPointsOfGroup(0).Select(Function(p) (p.Position.X, p.Position.Y, p.Position.Z)).ToList()
            ' The coordinates are compared as ordered tuples, so fractional values such as 100.5
            ' and 200.25 must survive the round trip unchanged and in their original order.
            Assert.Equal(points.Select(Function(p) (p.X, p.Y, p.Z)), read)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub SavedProjectOpensAgainWithItsNotesBlocksAndALayerReadFromAnAccessFile()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinDocument" & Guid.NewGuid().ToString("N") & ".rmrx")
        Try
            Dim project = BlockFixture.NewBlockProject()
            NoteOperations.Add(project, "Labels", New NoteEntity With {.Text = "Pit A", .Position = New Point3D(500010, 4200020, 30), .FontFamily = "Arial", .FontSize = 12}, "add")
            ' An Access source has no server connection.
            Dim layer As New CapaGroup With {.Name = "Seam", .[Variant] = CapaVariant.Geological, .DataSourceContext = New RMFreeCore.Data.Capas.CapaDataSourceContext()}
            project.Capas.Groups.Add(layer)
            ' This test writes through GuardarProyectoEnRMRX, not through the snapshot path used
            ' in the test above, and it checks a note, a layer and the fixture's blocks together.
            RecMinImporter.GuardarProyectoEnRMRX(project, path)

            Dim opened As New ProyectoGeom()
            RecMinImporter.CargarRMRXEnProyecto(opened, path, False)

            Assert.Equal("Seam", opened.Capas.Groups.Single().Name)
            Assert.Equal((500010.0, 4200020.0, 30.0), opened.Notas.Notes.Select(Function(n) (n.Position.X, n.Position.Y, n.Position.Z)).Single())
            ' The blocks built by BlockFixture are expected back with centre X 10, 20 and 30 in
            ' that order, and with Y and Z of zero.
            Assert.Equal({10.0, 20.0, 30.0}, opened.Bloques.Blocks.Select(Function(b) b.Center.X))
            Assert.All(opened.Bloques.Blocks, Sub(b) Assert.Equal((0.0, 0.0), (b.Center.Y, b.Center.Z)))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub SavedProjectWritesAnOpaqueColourWithAlphaOne()
        Dim ns As XNamespace = "http://lanritra.es/recminpro/xml/rmrx/namespace"
        Dim document = RecMinImporter.GenerarRMRXDocumento(New ProyectoGeom())
        ' Even an empty new project writes a colour element. The first one must carry alpha as 1,
        ' not as 255.
        Assert.Equal("rgba(0, 0, 0, 1)", document.Descendants(ns + "colour").First().Value)
    End Sub

End Class
