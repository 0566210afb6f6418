Imports System.Reflection
Imports System.Windows.Forms
Imports GarmeRen
Imports MelviLor
Imports RMFreeCore.Data.Factory

Public Class DrillholeWindowTests

    ' Opens an information window through its Show entry and waits (at most 10 s) for its grid to be filled.
    Friend Shared Function Shown(project As ProyectoGeom, show As Action) As DataTable
        ' The project's private list of information windows; the Show entry must add exactly one
        ' window to it.
        Dim windows = DirectCast(GetType(ProyectoGeom).GetField("_projectInformationWindows", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(project), IEnumerable(Of Form))
        ' As on the program's UI thread, awaits in the Show entries come back to this thread.
        If Not TypeOf SynchronizationContext.Current Is WindowsFormsSynchronizationContext Then SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' The window may open only after an await, so its arrival is polled for.
        show()
        WaitFor(Function() windows.Any())
        Dim window = Assert.Single(windows)
        Try
            ' The grid's DataSource is set once the rows are loaded; the table stays readable
            ' after the window is closed and disposed.
            Dim grid = DirectCast(GetType(SondeoInformationWindow).GetField("_grid", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window), DataGridView)
            WaitFor(Function() grid.DataSource IsNot Nothing)
            Return Assert.IsType(Of DataTable)(grid.DataSource)
        Finally
            window.Close()
            window.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub LocalHoleShowsItsLithologySamplesAndSurveyStations()
        ' A local hole at 10, 5 with value 1.5 and lithology ox, plus two vertical stations at 0
        ' and 10 m, lets all three windows read without a database.
        Dim project = NewBlockProject()
        Dim g = AddHoles(project, (10, 5, 1.5, "ox"))
        Dim hole = project.Sondeos.Sondeos(0), group = project.Sondeos.Groups(g)
        hole.Desviaciones.AddRange({New SondeoDesviacion With {.Distancia = 0, .Inclinacion = -90}, New SondeoDesviacion With {.Distancia = 10, .Inclinacion = -90}})
        Assert.True(SondeoInformationWindow.CanRead(hole, group))

        Dim lithology = Shown(project, Sub() SondeoInformationWindow.ShowLithology(hole, group, IntPtr.Zero, project))
        Assert.Equal({(0.0, 10.0, "ox")}, lithology.Rows.Cast(Of DataRow)().Select(Function(r) (CDbl(r("DepthFrom")), CDbl(r("DepthTo")), CStr(r("Lithology")))))
        Dim samples = Shown(project, Sub() SondeoInformationWindow.ShowSamples(hole, group, IntPtr.Zero, project))
        ' The local field is captioned with the element name Cu and holds the sample value 1.5.
        Assert.Equal("Cu", samples.Columns("LocalField_0").Caption)
        Assert.Equal(1.5, CDbl(samples.Rows(0)("LocalField_0")))
        Dim situation = Shown(project, Sub() SondeoInformationWindow.ShowSituation(hole, group, IntPtr.Zero, project))
        ' Vertical stations drop the hole 10 m over 10 m, so the elevation goes from 5 at the
        ' collar to -5 at distance 10.
        Assert.Equal({(0.0, 5.0), (10.0, -5.0)}, situation.Rows.Cast(Of DataRow)().Select(Function(r) (CDbl(r("Distance")), CDbl(r("Elevation")))))
    End Sub

    ''' <summary>
    ''' Reads a private instance field of the owner's runtime type by name and casts it to T.
    ''' </summary>
    Private Shared Function Field(Of T)(owner As Object, name As String) As T
        Return DirectCast(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    ''' <summary>
    ''' The same poll as WaitUntil in DrillholeDatabaseTests, with a 10-second limit.
    ''' </summary>
    Friend Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim limit = Date.UtcNow.AddSeconds(10)
        While Not condition() AndAlso Date.UtcNow < limit
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    <Fact>
    Public Sub SurveyEditSavesTheTypedCollarAndAnAddedStation()
        Dim collar As New DataTable(), survey As New DataTable()
        For Each c In {"este", "norte", "elevacion"} : collar.Columns.Add(c, GetType(Double)) : Next
        For Each c In {"distancia", "direccion", "inclinacion"} : survey.Columns.Add(c, GetType(Double)) : Next
        collar.Rows.Add(10.0, 5.0, 5.0)
        survey.Rows.Add(0.0, 0.0, -90.0) : survey.Rows.Add(10.0, 0.0, -90.0)
        Dim written As (Position As SondeoCollarPosition, Stations As List(Of SondeoSurveyStation)) = Nothing
        ' Snapshot of hole 7 with one collar row (10, 5, 5) and two vertical stations.
        Dim original As New SondeoSurveyEditSnapshot(7, "", "", collar, survey)
        ' The save callback validates the change, records the position and stations it got, and
        ' returns the snapshot it was given, so SavedSurvey must be that very object.
        Using dialog As New SondeoSurveyEditDialog("H7", Function() original,
                Function(o, p, s)
                    SondeoSurveyEditService.ValidateChange(o, p, s)
                    written = (p, s)
                    Return o
                End Function)
            Try
                dialog.Show()
                Dim grid = Field(Of DataGridView)(dialog, "_grid")
                WaitFor(Function() grid.DataSource IsNot Nothing)
                Assert.Equal(2, grid.Rows.Count)
                ' Typed with a comma as the decimal separator; the assertion expects it read as
                ' 12.5.
                Field(Of TextBox)(dialog, "_east").Text = "12,5"
                ' The added station is expected one metre past the last one, at 11 after 10.
                Field(Of Button)(dialog, "_add").PerformClick()
                Field(Of Button)(dialog, "_save").PerformClick()
                WaitFor(Function() dialog.SavedSurvey IsNot Nothing)
                Assert.Same(original, dialog.SavedSurvey)
                Assert.Equal((12.5, 5.0), (written.Position.East, written.Position.North))
                Assert.Equal({0.0, 10.0, 11.0}, written.Stations.Select(Function(s) s.Distance))
            Finally
                dialog.Close()
            End Try
        End Using
    End Sub

End Class
