Imports System.Reflection
Imports System.Windows.Forms
Imports GalvaRo.Blocks
Imports GalvaRo.Boreholes
Imports MelviLor
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models

' Drillhole jobs on a deposit database made from the template on the test MariaDB / PostgreSQL server.
Public Class DrillholeDatabaseTests

    Private Shared ReadOnly Settings As New SondeoImportSettings With {.Name = "Test", .DipConvention = SondeoDipConvention.PositiveDown}

    Private Shared Function File(kind As SondeoImportKind, headers As String(), ParamArray rows As String()()) As SondeoImportFile
        Return SondeoTableImport.Analyze(kind, New BlockImportTable With {.Source = kind.ToString(), .Headers = headers, .Rows = rows.ToList()})
    End Function

    ' Imports hole H1 (collar 100, 200, 50; vertical, 20 m; Ox 0-8, Sul 8-20) through the bridge and returns its database id.
    Private Shared Function ImportH1(source As SondeoDataSourceContext) As Integer
        Dim files As New List(Of SondeoImportFile) From {
            File(SondeoImportKind.Collar, {"holeid", "x", "y", "z", "length"}, {"H1", "100", "200", "50", "20"}),
            File(SondeoImportKind.Survey, {"holeid", "depth", "azimuth", "dip"}, {"H1", "0", "0", "90"}),
            File(SondeoImportKind.Lithology, {"holeid", "from", "to", "lithology"}, {"H1", "0", "8", "Ox"}, {"H1", "8", "20", "Sul"})}
        Dim request = SondeoDatabaseImportBridge.Request(SondeoTableImport.Build(files, Settings), files, False, True, True)
        Assert.Equal((True, True, False), (request.WriteCollars, request.WriteLithology, request.WriteAssays))
        request.ExpectedPreviewFingerprint = SondeoDatabaseImportService.Preview(source, request).Fingerprint
        Dim saved = SondeoDatabaseImportService.Save(source, request)
        Assert.Equal(2, saved.Lithologies)
        Return saved.HoleIds("H1")
    End Function

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub ImportedHoleIsTakenBackAsTheReferenceOfALithologyOnlyTable(type As BlockDatabaseType)
        Using deposit As New ScratchDeposit(type)
            ImportH1(deposit.Source)
            Dim lithology As New List(Of SondeoImportFile) From {File(SondeoImportKind.Lithology, {"holeid", "from", "to", "lithology"}, {"H1", "0", "20", "Ox"})}
            Dim files = SondeoDatabaseImportBridge.WithDatabaseReferences(lithology, deposit.Source, Settings, CancellationToken.None)
            Assert.Equal(New SondeoImportKind() {SondeoImportKind.Lithology, SondeoImportKind.Collar, SondeoImportKind.Survey}, files.Select(Function(f) f.Kind).ToArray())
            Dim hole = Assert.Single(SondeoTableImport.Build(files, Settings).Holes)
            Assert.Equal((100.0, 200.0, 50.0), (hole.X0, hole.Y0, hole.Z0))
            Dim unknown As New List(Of SondeoImportFile) From {File(SondeoImportKind.Lithology, {"holeid", "from", "to", "lithology"}, {"H9", "0", "20", "Ox"})}
            Assert.Equal("MissingHole", Assert.Throws(Of ArgumentException)(Function() SondeoDatabaseImportBridge.WithDatabaseReferences(unknown, deposit.Source, Settings, CancellationToken.None)).Message)
        End Using
    End Sub

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub ZoneIntersectionDialogSavesANewZoneOverTheChosenDepths(type As BlockDatabaseType)
        Using deposit As New ScratchDeposit(type)
            Dim id = ImportH1(deposit.Source)
            Using dialog As New SondeoZoneIntersectionDialog(deposit.Source, id, "H1", 2, 5)
                Try
                    Dim field = Function(name As String) GetType(SondeoZoneIntersectionDialog).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
                    dialog.Show()
                    Dim limit = Date.UtcNow.AddSeconds(15)
                    While Not CBool(field("_ready")) AndAlso Date.UtcNow < limit
                        Application.DoEvents() : Thread.Sleep(10)
                    End While
                    DirectCast(field("_newZone"), CheckBox).Checked = True
                    DirectCast(field("_name"), TextBox).Text = "Oxide"
                    DirectCast(field("_save"), Button).PerformClick()
                    While dialog.SavedIntersection Is Nothing AndAlso Date.UtcNow < limit
                        Application.DoEvents() : Thread.Sleep(10)
                    End While
                    Assert.NotNull(dialog.SavedIntersection)
                Finally
                    dialog.Close()
                End Try
            End Using
            Dim zone = Assert.Single(SondeoZoneIntersectionService.LoadForHole(deposit.Source, id).Intersections)
            Assert.Equal(("Oxide", 2.0, 5.0), (zone.ZoneName, zone.From.Value, zone.To.Value))
        End Using
    End Sub

End Class
