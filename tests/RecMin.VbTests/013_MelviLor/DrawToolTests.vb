Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports GarmeRen
Imports MelviLor

' FrmDraw's tools driven by mouse presses on its canvas under Xvfb, on DrawViewTests' sample project
' (closed line 1000..1400 x 2000..2300, a triangulation inside it, a point at 1200, 2150).
Public Class DrawToolTests

    Private Shared Function Canvas(form As FrmDraw) As Control
        Return form.Controls.Find("pnlCanvas", True).Single()
    End Function

    ''' <summary>The canvas pixel of a world point in the plan view (FrmDraw's own offset and zoom mapping).</summary>
    Private Shared Function ToScreen(form As FrmDraw, x As Double, y As Double) As Point
        Dim v = form.ViewportState
        Return New Point(CInt(Math.Round(v.OffsetX + (x - v.OrigenX) * v.Zoom)), CInt(Math.Round(v.OffsetY - (y - v.OrigenY) * v.Zoom)))
    End Function

    Private Shared Sub Mouse(canvas As Control, kind As String, p As Point, Optional button As MouseButtons = MouseButtons.Left)
        GetType(Control).GetMethod("OnMouse" & kind, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(canvas, {New MouseEventArgs(button, 1, p.X, p.Y, 0)})
        Application.DoEvents()
    End Sub

    ''' <summary>An idle handler that closes any dialog but the view: a modal one shown by the job must not hang the suite.</summary>
    Private Shared Function CloseDialogsBut(form As Form) As EventHandler
        Return Sub()
                   For Each open In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                       open.Close()
                   Next
               End Sub
    End Function

    Private Shared Sub Click(canvas As Control, p As Point, Optional button As MouseButtons = MouseButtons.Left)
        Mouse(canvas, "Move", p, MouseButtons.None)
        Mouse(canvas, "Down", p, button)
        Mouse(canvas, "Up", p, button)
    End Sub

    <Fact>
    Public Sub ZoomToAllBringsTheWholeProjectBackIntoTheCanvas()
        Using project = DrawViewTests.SampleProject(), form = DrawViewTests.OpenView(project)
            form.ViewportState.Zoom *= 40
            form.ViewportState.OrigenX += 5000
            form.VerTodo()
            Dim area = Canvas(form).ClientRectangle
            Dim corners = {ToScreen(form, 1000, 2000), ToScreen(form, 1400, 2300)}
            Assert.All(corners, Sub(c) Assert.True(area.Contains(c), c.ToString()))
            ' Fitted: the 400 m width fills most of the canvas.
            Assert.InRange(corners(1).X - corners(0).X, area.Width \ 2, area.Width)
        End Using
    End Sub

    <Fact>
    Public Sub MeasuringBetweenTwoSnappedCornersGivesTheirDistance()
        Using project = DrawViewTests.SampleProject(), form = DrawViewTests.OpenView(project)
            Dim canvasControl = Canvas(form)
            Dim tool = CType(GetType(FrmDraw).GetProperty("_measurement", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form), PointMeasurementTool)
            Dim measured As PointMeasurementResult = Nothing
            AddHandler tool.Completed, Sub(result) measured = result
            ' The result is reported in a message box: it is closed as soon as it shows.
            Dim closeReport = CloseDialogsBut(form)
            AddHandler Application.Idle, closeReport
            Try
                form.BeginMeasurement()
                Assert.True(form.IsMeasuring)
                Click(canvasControl, ToScreen(form, 1000, 2000))
                Assert.Null(measured)
                Click(canvasControl, ToScreen(form, 1400, 2300))
            Finally
                RemoveHandler Application.Idle, closeReport
            End Try
            Assert.NotNull(measured)
            Assert.Equal(New Point3D(1000, 2000, 100), measured.A)
            Assert.Equal(New Point3D(1400, 2300, 140), measured.B)
            Assert.Equal(500.0, measured.Horizontal, 6)
            Assert.Equal(Math.Sqrt(500 * 500 + 40 * 40), measured.Distance, 6)
        End Using
    End Sub

    <Fact>
    Public Sub DrawingAClosedPolylineOnThreeCornersSavesItAsALine()
        Using project = DrawViewTests.SampleProject(), form = DrawViewTests.OpenView(project)
            Dim canvasControl = Canvas(form)
            ' Snapping to lines on (015's toggle), so the corners bring their heights and no height is asked for.
            project.Snap.SnapLines = True
            Dim tool As New DrawPolylineTool(project)
            form.SetPolylineTool(tool)
            form.ActivarDibujoPolilinea()
            Dim finishMenu As ContextMenuStrip = Nothing
            AddHandler tool.RequestFinishMenu, Sub(closed)
                                                   Assert.True(closed)
                                                   finishMenu = OpenFinishMenu()
                                               End Sub
            For Each corner In {(1000, 2000), (1400, 2000), (1400, 2300), (1000, 2000)}
                Click(canvasControl, ToScreen(form, corner.Item1, corner.Item2))
            Next
            Assert.NotNull(finishMenu)
            Dim closeDialogs = CloseDialogsBut(form)
            AddHandler Application.Idle, closeDialogs
            Try
                finishMenu.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "[FrmDraw.Finish.SaveAsLine]").PerformClick()
            Finally
                RemoveHandler Application.Idle, closeDialogs
                finishMenu.Close()
            End Try
            Assert.Equal(2, project.Lineas.Groups.Count)
            Assert.True(project.Lineas.Groups(1).Closed)
            ' The three snapped corners keep their heights (the closing click is not a height anchor).
            Assert.Equal({(1000.0, 2000.0, 100.0), (1400.0, 2000.0, 120.0), (1400.0, 2300.0, 140.0)},
                         project.Lineas.GetSegmentsOfGroup(1).Take(3).Select(Function(seg) (seg.StartPoint.X, seg.StartPoint.Y, seg.StartPoint.Z)))
            Assert.False(tool.HasVertices)
            Assert.True(project.Undo())
            Assert.True(project.Lineas.Groups.Count = 1 OrElse project.Lineas.Groups(1).Deleted)
        End Using
    End Sub

    <Fact>
    Public Sub ClippingByADrawnSquareKeepsWhatIsInsideItsPrism()
        Using project = DrawViewTests.SampleProject(), form = DrawViewTests.OpenView(project)
            Dim finishMenu = DrawSquare(project, form)
            Try
                finishMenu.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "[FrmDraw.Clip.Inside]").PerformClick()
            Finally
                finishMenu.Close()
            End Try
            ' The point at 1200, 2150 stays; the outline lies wholly outside; the triangulation is cut to the square.
            Assert.Equal(1, project.Puntos.Points.Count)
            Assert.Empty(project.Lineas.Segments)
            Dim t = project.Triangulos
            Assert.NotEmpty(t.Triangles)
            Assert.All(t.Triangles.SelectMany(Function(f) {f.V0, f.V1, f.V2}).Select(Function(v) t.Vertices(v).Position),
                       Sub(p) Assert.True(p.X >= 1150 - 1 AndAlso p.X <= 1250 + 1 AndAlso p.Y >= 2125 - 1 AndAlso p.Y <= 2175 + 1, $"{p.X}, {p.Y}"))
            Assert.True(project.Undo())
            Assert.Equal(4, project.Lineas.Segments.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DeactivatingLayerUnitsInsideADrawnSquareSwitchesOffOnlyTheUnitThere()
        Using project = DrawViewTests.SampleProject(), form = DrawViewTests.OpenView(project)
            ' A layer with one unit (triangle) inside the square 1150..1250 x 2125..2175 and one outside it.
            Dim layer As New CapaGroup With {.Name = "Seam"}
            For Each c In {(1180, 2140), (1220, 2140), (1200, 2160), (1300, 2250), (1340, 2250), (1320, 2280)}
                layer.Vertices.Add(New CapaVertex("v", New Point3D(c.Item1, c.Item2, 100), New Point3D(0, 0, 1), 2))
            Next
            layer.Units.Add(New CapaEntity With {.V0 = 0, .V1 = 1, .V2 = 2})
            layer.Units.Add(New CapaEntity With {.V0 = 3, .V1 = 4, .V2 = 5})
            project.Capas.Groups.Add(layer)
            Dim finishMenu = DrawSquare(project, form)
            ' A kind the deactivation does not take is reported in a message box: it is closed as soon as it shows.
            Dim closeDialogs = CloseDialogsBut(form)
            AddHandler Application.Idle, closeDialogs
            Try
                Dim inside = finishMenu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "[UnitDeactivation.Inside]")
                ' Its first kind entry: layer units.
                inside.DropDownItems(0).PerformClick()
            Finally
                RemoveHandler Application.Idle, closeDialogs
                finishMenu.Close()
            End Try
            Assert.Equal({False, True}, layer.Units.Select(Function(u) u.Active))
            Assert.True(project.Puntos.Points(0).Active)
            Assert.True(project.Undo())
            Assert.All(layer.Units, Sub(u) Assert.True(u.Active))
        End Using
    End Sub

    <Fact>
    Public Sub TypedMissingHeightStaysWhenALaterPointIsUndone()
        Using project = DrawViewTests.SampleProject()
            project.Vista = New ViewState()
            Dim tool As New DrawPolylineTool(project) With {.IsActive = True}
            For Each x In {5000, 5100, 5200}
                tool.CommitPoint(New Point3D(x, 7000, 0), TipoVista.XY)
            Next
            tool.ResolveMissingCoordinate(555)
            Assert.True(tool.CancelLastPoint())
            Assert.Equal({555.0, 555.0}, tool.Vertices3D.Select(Function(p) p.Z))
        End Using
    End Sub

    ''' <summary>Draws the closed square 1150..1250 x 2125..2175 and returns the finish menu it opens.</summary>
    Private Shared Function DrawSquare(project As ProyectoGeom, form As FrmDraw) As ContextMenuStrip
        Dim canvasControl = Canvas(form)
        Dim tool As New DrawPolylineTool(project)
        form.SetPolylineTool(tool)
        form.ActivarDibujoPolilinea()
        Dim finishMenu As ContextMenuStrip = Nothing
        AddHandler tool.RequestFinishMenu, Sub(closed) finishMenu = OpenFinishMenu()
        For Each corner In {(1150, 2125), (1250, 2125), (1250, 2175), (1150, 2175), (1150, 2125)}
            Click(canvasControl, ToScreen(form, corner.Item1, corner.Item2))
        Next
        Return finishMenu
    End Function

    ''' <summary>The finish menu FrmDraw has just shown: Mono keeps every tool strip in ToolStripManager's list.</summary>
    Private Shared Function OpenFinishMenu() As ContextMenuStrip
        Dim strips = CType(GetType(ToolStripManager).GetField("toolstrips", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), List(Of WeakReference))
        Return strips.Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Last(Function(m) m IsNot Nothing AndAlso m.Visible)
    End Function

    <Fact>
    Public Sub SectioningTheProjectAlongADrawnAxisKeepsTheStripAndAddsItsProfile()
        Using project = DrawViewTests.SampleProject(), form = DrawViewTests.OpenView(project)
            Dim canvasControl = Canvas(form)
            Dim messages As New List(Of String)
            AddHandler form.SectionMessage, Sub(text) messages.Add(text)
            form.BeginSectionDrawing()
            Mouse(canvasControl, "Move", ToScreen(form, 1050, 2150), MouseButtons.None)
            Mouse(canvasControl, "Down", ToScreen(form, 1050, 2150))
            Mouse(canvasControl, "Move", ToScreen(form, 1350, 2150))
            Mouse(canvasControl, "Up", ToScreen(form, 1350, 2150))
            ' Width: 20 m each side of the axis.
            Click(canvasControl, ToScreen(form, 1200, 2170))
            Assert.Equal(1, project.Puntos.Points.Count)
            ' The profile of the triangulation follows the line group; the line's own segments all lay outside the strip.
            Assert.Equal(2, project.Lineas.Groups.Count)
            Assert.Empty(project.Lineas.GetSegmentsOfGroup(0))
            Assert.NotEmpty(project.Lineas.GetSegmentsOfGroup(1))
            Assert.All(project.Triangulos.Triangles.SelectMany(Function(f) {f.V0, f.V1, f.V2}), Sub(v) Assert.InRange(project.Triangulos.Vertices(v).Position.Y, 2129.0, 2171.0))
            Assert.Equal(3, messages.Count)
            Assert.True(project.Undo())
            Assert.Equal(1, project.Lineas.Groups.Count)
            Assert.Equal(4, project.Lineas.GetSegmentsOfGroup(0).Count())
        End Using
    End Sub

    <Fact>
    Public Sub PlanSnapSkipsAnInactivePointAndSurvivesAFarBoreholeAtHighZoom()
        Using project = DrawViewTests.SampleProject()
            ' The sample point (1200, 2150) lies on the canvas origin.
            project.Vista = New ViewState With {.OrigenX = 1200, .OrigenY = 2150}
            project.Snap.SnapPoints = True
            Dim snap As New SnapEngine(project)
            Assert.Equal(New Point3D(1200, 2150, 130), snap.TrySnap(Point.Empty, TipoVista.XY, 8).WorldPoint)
            Dim p = project.Puntos.Points(0) : p.Active = False : project.Puntos.Points(0) = p
            Assert.Null(snap.TrySnap(Point.Empty, TipoVista.XY, 8))
            ' A hole 100 m away at zoom 1000 lies 100,000 px from the cursor.
            AddHoles(project, (1300, 2150, 1.0, "ox"))
            project.Vista.Zoom = 1000
            Assert.Null(snap.TrySnap(Point.Empty, TipoVista.XY, 8))
        End Using
    End Sub

End Class
