Imports System.Reflection
Imports System.Windows.Forms
Imports GarmeRen
Imports MelviLor

Public Class DrillholeWindowTests

    ' Opens an information window through its Show entry and waits (at most 10 s) for its grid to be filled.
    Private Shared Function Shown(project As ProyectoGeom, show As Action) As DataTable
        Dim windows = DirectCast(GetType(ProyectoGeom).GetField("_projectInformationWindows", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(project), IEnumerable(Of Form))
        show()
        Dim window = Assert.Single(windows)
        Try
            Dim grid = DirectCast(GetType(SondeoInformationWindow).GetField("_grid", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window), DataGridView)
            Dim limit = Date.UtcNow.AddSeconds(10)
            While grid.DataSource Is Nothing AndAlso Date.UtcNow < limit
                Application.DoEvents()
                Thread.Sleep(10)
            End While
            Return Assert.IsType(Of DataTable)(grid.DataSource)
        Finally
            window.Close()
            window.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub LocalHoleShowsItsLithologySamplesAndSurveyStations()
        Dim project = NewBlockProject()
        Dim g = AddHoles(project, (10, 5, 1.5, "ox"))
        Dim hole = project.Sondeos.Sondeos(0), group = project.Sondeos.Groups(g)
        hole.Desviaciones.AddRange({New SondeoDesviacion With {.Distancia = 0, .Inclinacion = -90}, New SondeoDesviacion With {.Distancia = 10, .Inclinacion = -90}})
        Assert.True(SondeoInformationWindow.CanRead(hole, group))

        Dim lithology = Shown(project, Sub() SondeoInformationWindow.ShowLithology(hole, group, IntPtr.Zero, project))
        Assert.Equal({(0.0, 10.0, "ox")}, lithology.Rows.Cast(Of DataRow)().Select(Function(r) (CDbl(r("DepthFrom")), CDbl(r("DepthTo")), CStr(r("Lithology")))))
        Dim samples = Shown(project, Sub() SondeoInformationWindow.ShowSamples(hole, group, IntPtr.Zero, project))
        Assert.Equal("Cu", samples.Columns("LocalField_0").Caption)
        Assert.Equal(1.5, CDbl(samples.Rows(0)("LocalField_0")))
        Dim situation = Shown(project, Sub() SondeoInformationWindow.ShowSituation(hole, group, IntPtr.Zero, project))
        Assert.Equal({(0.0, 5.0), (10.0, -5.0)}, situation.Rows.Cast(Of DataRow)().Select(Function(r) (CDbl(r("Distance")), CDbl(r("Elevation")))))
    End Sub

End Class
