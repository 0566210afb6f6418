Imports System.Reflection
Imports System.Windows.Forms
Imports GalvaRo.Blocks
Imports GalvaRo.Boreholes
Imports GarmeRen
Imports MelviLor
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models

' Drillhole jobs on a deposit database made from the template on the test MariaDB / PostgreSQL server.
Public Class DrillholeDatabaseTests

    ''' <summary>
    ''' Shared by every import and reference lookup here; with dips positive downward, the survey
    ''' dip of 90 in ImportH1 describes a vertical hole.
    ''' </summary>
    Private Shared ReadOnly Settings As New SondeoImportSettings With {.Name = "Test", .DipConvention = SondeoDipConvention.PositiveDown}

    ''' <summary>
    ''' Wraps a header row and string rows in an in-memory table whose source is the kind's name,
    ''' and lets SondeoTableImport.Analyze turn it into an import file.
    ''' </summary>
    Private Shared Function File(kind As SondeoImportKind, headers As String(), ParamArray rows As String()()) As SondeoImportFile
        Return SondeoTableImport.Analyze(kind, New BlockImportTable With {.Source = kind.ToString(), .Headers = headers, .Rows = rows.ToList()})
    End Function

    ' Imports hole H1 (collar 100, 200, 50; vertical, 20 m; Ox 0-8, Sul 8-20) through the bridge and returns its database id.
    Private Shared Function ImportH1(source As SondeoDataSourceContext) As Integer
        ' Collar, a single survey station and two lithology intervals (0-8 Ox, 8-20 Sul); no assay
        ' file is given.
        Dim files As New List(Of SondeoImportFile) From {
            File(SondeoImportKind.Collar, {"holeid", "x", "y", "z", "length"}, {"H1", "100", "200", "50", "20"}),
            File(SondeoImportKind.Survey, {"holeid", "depth", "azimuth", "dip"}, {"H1", "0", "0", "90"}),
            File(SondeoImportKind.Lithology, {"holeid", "from", "to", "lithology"}, {"H1", "0", "8", "Ox"}, {"H1", "8", "20", "Sul"})}
        Dim request = SondeoDatabaseImportBridge.Request(SondeoTableImport.Build(files, Settings), files, False, True, True)
        ' Pins what the request writes: collars and lithology, not assays.
        Assert.Equal((True, True, False), (request.WriteCollars, request.WriteLithology, request.WriteAssays))
        ' Preview runs before Save, and its fingerprint is put on the request that Save then
        ' receives.
        request.ExpectedPreviewFingerprint = SondeoDatabaseImportService.Preview(source, request).Fingerprint
        Dim saved = SondeoDatabaseImportService.Save(source, request)
        ' Both lithology rows must be saved; HoleIds maps the hole name to the id the deposit gave
        ' it.
        Assert.Equal(2, saved.Lithologies)
        Return saved.HoleIds("H1")
    End Function

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub ImportedHoleIsTakenBackAsTheReferenceOfALithologyOnlyTable(type As BlockDatabaseType)
        ' A scratch deposit of the given server type is made for this test and disposed at the end
        ' of the Using block.
        Using deposit As New ScratchDeposit(type)
            ImportH1(deposit.Source)
            Dim lithology As New List(Of SondeoImportFile) From {File(SondeoImportKind.Lithology, {"holeid", "from", "to", "lithology"}, {"H1", "0", "20", "Ox"})}
            ' Only a lithology table is given; the collar and survey of H1 are taken back from the
            ' deposit and appended after it, in the order asserted below.
            Dim files = SondeoDatabaseImportBridge.WithDatabaseReferences(lithology, deposit.Source, Settings, CancellationToken.None)
            Assert.Equal(New SondeoImportKind() {SondeoImportKind.Lithology, SondeoImportKind.Collar, SondeoImportKind.Survey}, files.Select(Function(f) f.Kind).ToArray())
            Dim hole = Assert.Single(SondeoTableImport.Build(files, Settings).Holes)
            ' The rebuilt hole takes its collar 100, 200, 50 from the database rows that ImportH1
            ' wrote.
            Assert.Equal((100.0, 200.0, 50.0), (hole.X0, hole.Y0, hole.Z0))
            Dim unknown As New List(Of SondeoImportFile) From {File(SondeoImportKind.Lithology, {"holeid", "from", "to", "lithology"}, {"H9", "0", "20", "Ox"})}
            ' A hole that the deposit lacks, H9, makes the lookup throw with the message
            ' "MissingHole" instead of building a hole.
            Assert.Equal("MissingHole", Assert.Throws(Of ArgumentException)(Function() SondeoDatabaseImportBridge.WithDatabaseReferences(unknown, deposit.Source, Settings, CancellationToken.None)).Message)
        End Using
    End Sub

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub InformationWindowReadsTheLithologyOfALinkedHoleFromTheDeposit(type As BlockDatabaseType)
        Using deposit As New ScratchDeposit(type)
            Dim project = PlanningProject(deposit)
            Dim hole = project.Sondeos.Sondeos(0), group = project.Sondeos.Groups(0)
            ' The local lithology is emptied, so the two rows the window shows can only come from
            ' the deposit: the imported intervals ending at 8 and 20.
            hole.Lithologias.Clear()
            Dim table = DrillholeWindowTests.Shown(project, Sub() SondeoInformationWindow.ShowLithology(hole, group, IntPtr.Zero, project))
            Assert.Equal(2, table.Rows.Count)
            Assert.Equal({8.0, 20.0}, table.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToDouble(r(1))))
        End Using
    End Sub

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub ZoneIntersectionDialogSavesANewZoneOverTheChosenDepths(type As BlockDatabaseType)
        Using deposit As New ScratchDeposit(type)
            Dim id = ImportH1(deposit.Source)
            ' The dialog is opened on H1's database id with the depths 2 and 5 chosen.
            Using dialog As New SondeoZoneIntersectionDialog(deposit.Source, id, "H1", 2, 5)
                Try
                    ' The dialog's controls and ready flag are private fields, read by reflection.
                    Dim field = Function(name As String) GetType(SondeoZoneIntersectionDialog).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
                    dialog.Show()
                    ' One 15-second limit covers both waits, so the save wait gets only what
                    ' loading left.
                    Dim limit = Date.UtcNow.AddSeconds(15)
                    ' DoEvents keeps the message loop running so the dialog can finish loading
                    ' while the test polls.
                    While Not CBool(field("_ready")) AndAlso Date.UtcNow < limit
                        Application.DoEvents() : Thread.Sleep(10)
                    End While
                    DirectCast(field("_newZone"), CheckBox).Checked = True
                    DirectCast(field("_name"), TextBox).Text = "Oxide"
                    DirectCast(field("_save"), Button).PerformClick()
                    While dialog.SavedIntersection Is Nothing AndAlso Date.UtcNow < limit
                        Application.DoEvents() : Thread.Sleep(10)
                    End While
                    ' On timeout SavedIntersection stays Nothing and this assertion fails instead
                    ' of the test hanging.
                    Assert.NotNull(dialog.SavedIntersection)
                Finally
                    dialog.Close()
                End Try
            End Using
            ' Reloading from the deposit shows the zone was written with the name typed and the
            ' depths the dialog was given.
            Dim zone = Assert.Single(SondeoZoneIntersectionService.LoadForHole(deposit.Source, id).Intersections)
            Assert.Equal(("Oxide", 2.0, 5.0), (zone.ZoneName, zone.From.Value, zone.To.Value))
        End Using
    End Sub

    ' A project whose drillhole group holds H1 and reads the deposit, which gets one sector for planned holes.
    Private Shared Function PlanningProject(deposit As ScratchDeposit) As ProyectoGeom
        ' Identifiers are escaped through the connection, so the same insert runs on MariaDB and
        ' PostgreSQL.
        Dim id = ImportH1(deposit.Source)
        Using e = deposit.Open()
            e.ExecuteNonQuery($"INSERT INTO {e.EscapeIdentifier("sectores")} ({e.EscapeIdentifier("idsector")}, {e.EscapeIdentifier("sector")}) VALUES (1, 'Centro')")
        End Using
        Dim project As New ProyectoGeom()
        ' A hole added locally at H1's collar is linked to the deposit: its group takes the
        ' deposit as data source and its Id becomes H1's database id as text.
        AddHoles(project, (100, 200, 1.0, "Ox"))
        project.Sondeos.Groups(0).DataSourceContext = deposit.Source
        project.Sondeos.Sondeos(0).Id = id.ToString()
        Return project
    End Function

    ''' <summary>
    ''' Polls every 10 ms while pumping messages, for at most 15 s; it returns silently on timeout,
    ''' so callers assert the condition afterwards.
    ''' </summary>
    Private Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim limit = Date.UtcNow.AddSeconds(15)
        While Not condition() AndAlso Date.UtcNow < limit
            Application.DoEvents() : Thread.Sleep(10)
        End While
    End Sub

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub PlanningWindowSavesAHoleFromItsStartAndEndPoints(type As BlockDatabaseType)
        Using deposit As New ScratchDeposit(type)
            Dim project = PlanningProject(deposit)
            Dim draft As New SondeoPlanningDraft()
            ' Start 100, 200, 50 and end 100, 210, 40: 10 m north and 10 m down, a length of
            ' sqrt(200) = 14.14, or 14.1 once rounded.
            For axis = 0 To 2
                draft.Start(axis) = {100.0, 200.0, 50.0}(axis) : draft.End(axis) = {100.0, 210.0, 40.0}(axis)
            Next
            Using window As New SondeoPlanningWindow(project, 0, draft, deposit.Source, False)
                Try
                    Dim field = Function(name As String) GetType(SondeoPlanningWindow).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window)
                    window.Show()
                    Dim save = DirectCast(field("_save"), Button), fields = DirectCast(field("_fields"), Dictionary(Of String, TextBox))
                    ' Save is enabled only once the window has finished loading.
                    WaitUntil(Function() save.Enabled)
                    fields("Name").Text = "P-1"
                    save.PerformClick()
                    WaitUntil(Function() project.Sondeos.Sondeos.Count > 1)
                    ' The status label text is the failure message, so a rejected save shows its
                    ' reason.
                    Assert.True(project.Sondeos.Sondeos.Count = 2, DirectCast(field("_status"), Label).Text)
                Finally
                    window.Close()
                End Try
            End Using
            Dim planned = project.Sondeos.Sondeos(1)
            Assert.Equal(("P-1", True, 200.0), (planned.Nombre, planned.IsPlanned, planned.Y0))
            ' 10 m north and 10 m down: 45 degrees below the horizontal, due north.
            Assert.Equal((0.0, -45.0, Math.Round(Math.Sqrt(200), 1)), (planned.Desviaciones(0).Azimut, planned.Desviaciones(0).Inclinacion, planned.LongitudTotal))
            ' CheckNames finds P-1 in the deposit, so the planned hole was stored there as well as
            ' in the project.
            Assert.Equal(1, SondeoGridPlanningService.CheckNames(deposit.Source, {"P-1"}).Count)
        End Using
    End Sub

    <Theory>
    <InlineData(BlockDatabaseType.MariaDb)>
    <InlineData(BlockDatabaseType.PostgreSql)>
    Public Sub GridPlanningWindowSavesAPlannedBatch(type As BlockDatabaseType)
        Using deposit As New ScratchDeposit(type)
            Dim project = PlanningProject(deposit), g = 0
            ' The project's private list of open information windows is where
            ' ShowSondeoGridPlanning puts its window.
            Dim windows = DirectCast(GetType(ProyectoGeom).GetField("_projectInformationWindows", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(project), IEnumerable(Of Form))
            project.ShowSondeoGridPlanning(g, IntPtr.Zero)
            Dim window = Assert.IsType(Of SondeoGridPlanningWindow)(Assert.Single(windows))
            Try
                Dim field = Function(name As String) GetType(SondeoGridPlanningWindow).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window)
                Dim status = DirectCast(field("_status"), Label)
                ' Fields are filled only once neither a load nor a background job is running.
                WaitUntil(Function() Not CBool(field("_busy")) AndAlso Not CBool(field("_loading")))
                Dim fields = DirectCast(field("_fields"), Dictionary(Of String, TextBox))
                ' With these inputs the preview holds two holes, at X 100 and 125, as asserted
                ' after the save.
                fields("ToE").Text = "1" : fields("ToN").Text = "0"
                DirectCast(field("_previewButton"), Button).PerformClick()
                WaitUntil(Function() field("_preview") IsNot Nothing)
                ' The status text is shown if no preview was built.
                Assert.True(field("_preview") IsNot Nothing, status.Text)
                Dim before = project.Sondeos.Sondeos.Count
                DirectCast(field("_save"), Button).PerformClick()
                WaitUntil(Function() project.Sondeos.Sondeos.Count > before)
                ' Exactly two holes are added, all marked as planned.
                Assert.True(project.Sondeos.Sondeos.Count = before + 2, status.Text)
                Dim planned = project.Sondeos.Sondeos.Skip(before).ToList()
                Assert.All(planned, Sub(h) Assert.True(h.IsPlanned))
                Assert.Equal({100.0, 125.0}, planned.Select(Function(h) h.X0).OrderBy(Function(x) x))
                ' Two of the three names queried are reported, matching the two saved holes.
                Assert.Equal(2, SondeoGridPlanningService.CheckNames(deposit.Source, {"PLAN0001", "PLAN0002", "PLAN0003"}).Count)
                ' Its undo asks through a message box first, which is not driven here.
                Assert.True(DirectCast(field("_undo"), Button).Enabled)
            Finally
                ' Closing alone is not relied on to release the window; it is disposed as well.
                window.Close()
                window.Dispose()
            End Try
        End Using
    End Sub

End Class
