Imports System.IO
Imports GarmeRen
Imports MelviLor
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Models

' Block groups linked to a block table on the test MariaDB / PostgreSQL server: only Peso is held in the project.
Public Class BlockDatabaseTests

    Private Shared Function LinkedProject(info As DbBlkInfo) As ProyectoGeom
        Dim project As New ProyectoGeom()
        Dim g = project.Bloques.AddGroup("Linked")
        Dim group = project.Bloques.Groups(g)
        group.DataSourceContext = New BlockDataSourceContext With {.DatabaseInfo = info}
        group.Fields.AddRange({
            New BlockFieldDef With {.Name = "ley", .Index = 0, .DataType = BlockFieldType.Double, .IsLey = True},
            New BlockFieldDef With {.Name = "lito", .Index = 1, .DataType = BlockFieldType.String, .IsLito = True},
            New BlockFieldDef With {.Name = "Peso", .Index = 2, .DataType = BlockFieldType.Double, .IsPeso = True}})
        For i = 1 To 3
            project.Bloques.AddBlockToGroup(g, New BlockEntity With {.Center = New Point3D(i * 10, 10, 10), .SizeX = 10, .SizeY = 10, .SizeZ = 10,
                                                                     .Idx = i, .Idy = 1, .Idz = 1, .Values = New Object() {Nothing, Nothing, i * 10.0}})
        Next
        Return project
    End Function

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub ReportReadsTheMissingGradesFromTheTableAndDetachKeepsThem(type As BlockDatabaseType)
        Dim info = TestDatabases.BlockTable(type)
        Try
            Dim project = LinkedProject(info)
            Dim snapshot = BlockReportOperations.Capture(project, 0)
            Dim report = BlockReportOperations.Calculate(snapshot, snapshot.Fields(2), Nothing, {snapshot.Fields(0)}, Nothing, 0)
            ' (10*10 + 20*20 + 30*30) / 60
            Assert.Equal(1400 / 60.0, report.Total.Grades(0).Mean.Value, 9)
            BlockReportOperations.LoadFields(snapshot, snapshot.Fields)
            BlockInformationOperations.Detach(project, 0, snapshot)
            Assert.Null(project.Bloques.Groups(0).DataSourceContext)
            Assert.Equal({"L1", "L2", "L3"}, project.Bloques.Blocks.Select(Function(b) CStr(b.Values(1))))
        Finally
            TestDatabases.Drop(info)
        End Try
    End Sub

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub ModelValuesAndAFixedValueAreWrittenToTheLinkedTable(type As BlockDatabaseType)
        Dim info = TestDatabases.BlockTable(type)
        Try
            Dim project = LinkedProject(info)
            Dim updater As New BlockDatabaseUpdater()
            Dim fieldValues = BlockDatabaseOperations.CaptureFieldValues(project, 0, "Peso", 2)
            Dim columns = updater.ReadFields(fieldValues.Context)
            updater.UpdateFieldValues(fieldValues.Context, fieldValues.FieldRows, columns.Single(Function(c) c.Name = "ley"))
            Assert.Equal({20.0, 40.0, 60.0}, TestDatabases.Query(info, "ley").Select(Function(v) Convert.ToDouble(v)))

            Dim keys = BlockDatabaseOperations.Capture(project, 0)
            Assert.Equal(3, keys.Keys.Length)
            updater.UpdateField(keys.Context, keys.Keys, columns.Single(Function(c) c.Name = "lito"), "X")
            Assert.Equal({"X", "X", "X"}, TestDatabases.Query(info, "lito").Select(Function(v) CStr(v)))
            Assert.Contains(info.NombreTablaBlks, BlockDatabaseOperations.Destination(keys.Context))
        Finally
            TestDatabases.Drop(info)
        End Try
    End Sub

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub CsvExportAddsTheTableColumnsOfEachBlock(type As BlockDatabaseType)
        Dim info = TestDatabases.BlockTable(type)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "Blocks" & Guid.NewGuid().ToString("N") & ".csv")
        Try
            Dim project = LinkedProject(info)
            Dim result = BlockCsvExportOperations.Export(project.Bloques, 0, path)
            Assert.Equal(3L, result.BlockCount)
            Dim lines = File.ReadAllLines(path)
            Assert.Contains("lito", lines(0))
            Assert.Contains("L2", lines(2))
            Assert.Contains("20", lines(2))
        Finally
            TestDatabases.Drop(info)
            File.Delete(path)
            File.Delete(GarmeRen.BlockCsvExporter.MetadataPath(path))
        End Try
    End Sub

End Class
