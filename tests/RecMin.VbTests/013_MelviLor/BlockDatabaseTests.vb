Imports System.IO
Imports GarmeRen
Imports MelviLor
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Models

' Block groups linked to a block table on the test MariaDB / PostgreSQL server: only Peso is held in the project.
Public Class BlockDatabaseTests

    ''' <summary>
    ''' Builds a group linked to the test table, with three 10 m blocks at x 10, 20 and 30. Only
    ''' Peso (10, 20, 30) is filled; ley and lito are Nothing, so any value the tests see for them
    ''' must come from the table.
    ''' </summary>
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
        ' Drop sits in Finally, so the table is removed even when an assertion fails.
        Try
            Dim project = LinkedProject(info)
            Dim snapshot = BlockReportOperations.Capture(project, 0)
            ' Weight is Peso (Fields(2)) and the one grade is ley (Fields(0)). The expected mean
            ' is weighted by Peso, so the table's ley values for blocks 1 to 3 must be 10, 20 and
            ' 30.
            Dim report = BlockReportOperations.Calculate(snapshot, snapshot.Fields(2), Nothing, {snapshot.Fields(0)}, Nothing, 0)
            ' (10*10 + 20*20 + 30*30) / 60
            Assert.Equal(1400 / 60.0, report.Total.Grades(0).Mean.Value, 9)
            ' LoadFields first brings every table field into the snapshot, so Detach can write
            ' lito into the blocks while it clears the group's DataSourceContext.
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
            ' Takes Peso (field index 2) of the blocks in group 0; UpdateFieldValues then writes
            ' those rows into the table column ley, which is picked from ReadFields.
            Dim fieldValues = BlockDatabaseOperations.CaptureFieldValues(project, 0, "Peso", 2)
            ' ReadFields lists the table's own columns; the Single calls below throw if ley or
            ' lito is missing or appears twice.
            Dim columns = updater.ReadFields(fieldValues.Context)
            updater.UpdateFieldValues(fieldValues.Context, fieldValues.FieldRows, columns.Single(Function(c) c.Name = "ley"))
            Assert.Equal({20.0, 40.0, 60.0}, TestDatabases.Query(info, "ley").Select(Function(v) Convert.ToDouble(v)))

            Dim keys = BlockDatabaseOperations.Capture(project, 0)
            Assert.Equal(3, keys.Keys.Length)
            ' UpdateField writes one fixed value, "X", to the row of each captured key, so all
            ' three rows change.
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
        ' A GUID in the name keeps concurrent runs apart; Finally deletes both the CSV and the
        ' metadata file whose path MetadataPath derives from it.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "Blocks" & Guid.NewGuid().ToString("N") & ".csv")
        Try
            Dim project = LinkedProject(info)
            Dim result = BlockCsvExportOperations.Export(project.Bloques, 0, path)
            Assert.Equal(3L, result.BlockCount)
            Dim lines = File.ReadAllLines(path)
            ' The lito header comes from the table, not the project; lines(2) is the second block,
            ' with L2 and its Peso of 20.
            Assert.Contains("lito", lines(0))
            Assert.Contains("L2", lines(2))
            Assert.Contains("20", lines(2))
        Finally
            TestDatabases.Drop(info)
            File.Delete(path)
            File.Delete(GarmeRen.BlockCsvExporter.MetadataPath(path))
        End Try
    End Sub

    <Fact>
    Public Sub UnlinkedGroupConvertsThroughAMemorySourceOnItsOwnGrid()
        Dim project = NewBlockProject()
        ' This group has no DataSourceContext, so CaptureConversion builds an in-memory source
        ' from the blocks themselves.
        Dim data = BlockDatabaseOperations.CaptureConversion(project, 0)
        Dim info = data.MemorySource.Metadata
        ' The origin fits centre minus index times size: block 1 has x 10 and Idx 1 (10 - 10 = 0),
        ' and y 0 and Idy 1 (0 - 10 = -10). IniX and FinX are the Idx range, 1 to 3.
        Assert.Equal((0.0F, -10.0F, 1, 3, "Peso", "Lito"), (info.OrigenX, info.OrigenY, info.IniX, info.FinX, info.FieldWeight, info.FieldLithology))
        Dim read As New List(Of (Integer, Double, String))
        Using reader = data.MemorySource.OpenReader(data.MemorySource.Columns)
            While reader.Read()
                read.Add((CInt(reader("idx")), CDbl(reader("Au")), CStr(reader("Lito"))))
            End While
        End Using
        Assert.Equal({(1, 1.0, "A"), (2, 2.0, "B"), (3, 3.0, "B")}, read)
        Dim blocks = project.Bloques.Blocks
        ' At x 21, block 2 no longer fits that grid (21 - 2 x 10 = 1, not 0), so the conversion is
        ' refused with MemoryGeometry.
        Dim moved = blocks(1) : moved.Center = New Point3D(21, 0, 0) : blocks(1) = moved
        Assert.Equal("MemoryGeometry", Assert.Throws(Of ArgumentException)(Sub() BlockDatabaseOperations.CaptureConversion(project, 0)).Message)
    End Sub

    <Fact>
    Public Sub InformationUpdateWritesTheActiveBlocksAndRecolours()
        Dim project = NewBlockProject()
        ' With Au as the colour field, changing Au also changes the colour values checked below.
        project.Bloques.Groups(0).ColorFieldName = "Au"
        Dim blocks = project.Bloques.Blocks
        ' Block 1 is made inactive, so the Active scope leaves its Au of 1 untouched.
        Dim first = blocks(0) : first.Active = False : blocks(0) = first
        Dim snapshot = BlockReportOperations.Capture(project, 0)
        Dim update As New BlockDatabaseFieldUpdate(BlockInformationOperations.Column(snapshot.Fields(0)), 5.0)
        ' Running the prepared command through EjecutarComando makes the whole update one undoable
        ' step.
        project.EjecutarComando(BlockInformationOperations.PrepareUpdate(project, 0, snapshot, GalvaRo.Blocks.BlockActivityScope.Active, {update}, "info"))
        Assert.Equal({1.0, 5.0, 5.0}, project.Bloques.Blocks.Select(Function(b) CDbl(b.Values(0))))
        Assert.Equal({False, True, True}, project.Bloques.Blocks.Select(Function(b) b.HasColorValue AndAlso b.ColorNumericValue = 5))
        ' The snapshot was taken before the update, so CheckCurrent rejects it as ChangedSource.
        Assert.Equal("ChangedSource", Assert.Throws(Of ArgumentException)(Sub() BlockInformationOperations.CheckCurrent(project, 0, snapshot)).Message)
        Assert.True(project.Undo())
        Assert.Equal({1.0, 2.0, 3.0}, project.Bloques.Blocks.Select(Function(b) CDbl(b.Values(0))))
    End Sub

End Class
