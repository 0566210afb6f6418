Imports System.Drawing
Imports System.Windows.Forms
Imports GarmeRen
Imports MelviLor
Imports RMFreeCore.IO.Xml

''' <summary>
''' Tests how legends reach project entities: renaming and recolouring, reading numbers under a
''' decimal-comma culture, and showing a drillhole legend on the 2D drawing.
''' </summary>
Public Class LegendTests

    ' The overlay panels FrmDraw keeps on its canvas, by legend name.
    Private Shared Function Panels(form As FrmDraw) As ICollection(Of LegendOverlayPanel2D)
        ' The private field is read by reflection. If the field is renamed, GetField returns
        ' Nothing and the next line throws.
        Dim field = GetType(FrmDraw).GetField("_legendOverlayPanels2D", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return DirectCast(field.GetValue(form), IDictionary(Of String, LegendOverlayPanel2D)).Values
    End Function

    <Fact>
    Public Sub RenamedLegendRecoloursTheBlocksThatUseIt()
        Dim project = NewBlockProject()
        Dim group = project.Bloques.Groups(0)
        ' The group colours its blocks from field "Lito" through the legend named "Rocks".
        group.ColorFieldName = "Lito" : group.ColorLegendName = "Rocks"
        Dim legend As New LegendDefinition With {.Name = "Rock types", .NullColor = Color.Gray.ToArgb()}
        legend.Items.Add(New LegendItem With {.ExactValue = "A", .ColorArgb = Color.Red.ToArgb()})
        legend.Items.Add(New LegendItem With {.ExactValue = "B", .ColorArgb = Color.Blue.ToArgb()})
        ' Only "Rocks" is reported, the one legend a group refers to.
        Assert.Equal({"Rocks"}, ProjectLegendUsageService.GetUsedLegendNames(project))
        ' Apply is given the old name "Rocks". Every group that used it is switched to the new
        ' name "Rock types" and recoloured, and True reports that something changed.
        Assert.True(LegendProjectRefresh.Apply(project, "Rocks", legend))
        Assert.Equal("Rock types", group.ColorLegendName)
        ' The three blocks are coloured red, blue and blue from their exact-value matches.
        Assert.Equal({Color.Red.ToArgb(), Color.Blue.ToArgb(), Color.Blue.ToArgb()}, project.Bloques.Blocks.Select(Function(b) b.ColorArgb))
        ' False means no group used the name "Other", so nothing was changed.
        Assert.False(LegendProjectRefresh.Apply(project, "Other", New LegendDefinition With {.Name = "Unused"}))
    End Sub

    <Fact>
    Public Sub RefreshedLegendReadsADecimalCommaAssayInACommaCulture()
        Dim project As New ProyectoGeom()
        Dim g = AddHoles(project, (10, 5, 0.0, "ox"))
        project.Sondeos.Groups(g).AssayFields(0).DefaultLegendName = "Cu"
        Dim assay = project.Sondeos.Sondeos(0).Assays(0).Valores(0)
        ' The assay text "1,5" uses a decimal comma.
        assay.Value = "1,5"
        Dim legend As New LegendDefinition With {.Name = "Cu", .IsNumeric = True, .NullColor = Color.Gray.ToArgb()}
        ' Values of 10 and above are red and values from 0 are blue. Read as 1.5 the assay is
        ' blue, but read as 15 it would be red.
        legend.Items.Add(New LegendItem With {.MinValue = 10, .ColorArgb = Color.Red.ToArgb()})
        legend.Items.Add(New LegendItem With {.MinValue = 0, .ColorArgb = Color.Blue.ToArgb()})
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The es-ES culture uses a comma as its decimal separator. The old culture is restored in
        ' Finally so later tests keep theirs.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            Assert.True(LegendProjectRefresh.Apply(project, "Cu", legend))
            ' The drillhole colour resolver reads the same text alike, and invariant thousands still read.
            Assert.Equal(Color.Blue.ToArgb(), SondeoAssayColorResolver.ResolveColor("1,5", legend, 0))
            ' "1,234.5" is read as 1234.5, which is above 10 and so red.
            Assert.Equal(Color.Red.ToArgb(), SondeoAssayColorResolver.ResolveColor("1,234.5", legend, 0))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' 1.5, not 15.
        Assert.Equal(Color.Blue.ToArgb(), assay.ColorArgb)
    End Sub

    <Fact>
    Public Sub DrillholeLithologyLegendIsOverlaidOnTheDrawingAndHiddenAgain()
        Dim project As New ProyectoGeom()
        AddHoles(project, (10, 5, 1.0, "ox"), (30, 5, 3.0, "sf"))
        project.Vista = New ViewState()
        project.Vista.Grid.ShowLabels = False
        ' Manual start position and a fixed 640 × 480 size keep the form layout the same on every
        ' run.
        Using form As New FrmDraw With {.Size = New Size(640, 480), .StartPosition = FormStartPosition.Manual}
            form.Show()
            form.SetProyecto(project)
            ' DoEvents lets the form process pending messages before its legends are queried.
            Application.DoEvents()
            ' The legend name joins the hole group "Holes" and the field "Lito".
            Assert.Equal({"Holes - Lito"}, form.GetUsedLegendNames2D())
            form.SetLegendVisible2D("Holes - Lito", True)
            Application.DoEvents()
            Assert.True(form.IsLegendVisible2D("Holes - Lito"))
            Dim definition = ProjectLegendUsageService.LoadOverlayLegendDefinition(project, "Holes - Lito")
            ' The overlay legend lists the categories found in the holes, "ox" and "sf".
            Assert.Equal({"ox", "sf"}, definition.Items.Select(Function(i) i.ExactValue))
            Dim panel = Assert.Single(Panels(form))
            Assert.True(panel.Width > 0 AndAlso panel.Height > 0)
            ' The panel must be placed on the canvas panel, not on the form itself.
            Assert.Equal("pnlCanvas", panel.Parent.Name)
            form.SetLegendVisible2D("Holes - Lito", False)
            ' Hiding the legend removes its entry from the field, and the panel object is
            ' disposed.
            Assert.Empty(Panels(form))
            Assert.True(panel.IsDisposed)
        End Using
    End Sub

End Class
