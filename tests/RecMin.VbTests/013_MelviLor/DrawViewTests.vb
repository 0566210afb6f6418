Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports GarmeRen
Imports MelviLor

Public Class DrawViewTests

    Friend Shared Function SampleProject() As ProyectoGeom
        Dim project As New ProyectoGeom()
        ' The closing True is saved with the outline that DrawToolTests treats as closed; the
        ' sample's coordinates and heights (outline corners 100, 120, 140, 110; point 130) are the
        ' values those tests assert on.
        EntitiesSaveHelper.GuardarComoLinea(project, New List(Of Point3D) From {New Point3D(1000, 2000, 100), New Point3D(1400, 2000, 120), New Point3D(1400, 2300, 140), New Point3D(1000, 2300, 110)}, True)
        EntitiesSaveHelper.GuardarComoTriangulacion(project, New List(Of Point3D) From {New Point3D(1100, 2100, 90), New Point3D(1300, 2100, 95), New Point3D(1300, 2250, 100), New Point3D(1100, 2250, 92)})
        EntitiesSaveHelper.GuardarComoPuntos(project, New List(Of Point3D) From {New Point3D(1200, 2150, 130)})
        Return project
    End Function

    ''' <summary>
    ''' Takes the top-left pixel as the background and counts the differing pixels on every second
    ''' row and column, so only a quarter of the image is probed (100x100 pixels give 2,500 probes);
    ''' the thresholds below are in these sampled units.
    ''' </summary>
    Private Shared Function DrawnPixels(png As Byte()) As Integer
        Using stream As New MemoryStream(png), bmp As New Bitmap(stream)
            Dim background = bmp.GetPixel(0, 0).ToArgb()
            Dim count = 0
            For y = 0 To bmp.Height - 1 Step 2
                For x = 0 To bmp.Width - 1 Step 2
                    If bmp.GetPixel(x, y).ToArgb() <> background Then count += 1
                Next
            Next
            Return count
        End Using
    End Function

    ''' <summary>
    ''' Every view test starts here: a 640x480 form with a fresh ViewState, shown before the project
    ''' is attached, then zoomed to all.
    ''' </summary>
    Friend Shared Function OpenView(project As ProyectoGeom) As FrmDraw
        ' Grid labels off: under Mono, libgdiplus keeps VisibleClipBounds rotated after the labels'
        ' Save/RotateTransform/Restore, and the renderer then culls triangles and points.
        project.Vista = New ViewState()
        project.Vista.Grid.ShowLabels = False
        Dim form As New FrmDraw With {.Size = New Size(640, 480), .StartPosition = FormStartPosition.Manual}
        form.Show()
        form.SetProyecto(project)
        form.VerTodo()
        ' Lets queued layout and paint messages run so the canvas size and viewport are settled
        ' before a test reads them.
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub FrmDrawShowsTheProjectAfterZoomAllAndInASideView()
        Using project = SampleProject(), form = OpenView(project)
            Dim plan = form.CaptureScenePreviewPng()
            Assert.True(DrawnPixels(plan) > 200)
            ' The zoom-all in OpenView is expected to leave a view step that can be undone.
            Assert.True(form.CanUndoView())

            form.CambiarVista(TipoVista.XZ, LadoVista.Sur)
            ' The side view is fitted again after the switch, before it is captured.
            form.VerTodo()
            Application.DoEvents()
            Assert.Equal(TipoVista.XZ, form.ViewportState.TipoVista)
            Dim side = form.CaptureScenePreviewPng()
            Assert.True(DrawnPixels(side) > 50)
            ' The XZ projection draws a different pixel set from the plan, so equal counts would
            ' mean the view did not change.
            Assert.NotEqual(DrawnPixels(plan), DrawnPixels(side))
        End Using
    End Sub

    <Fact>
    Public Sub ActivatingTheViewAgainKeepsTheUsersZoom()
        Using project = SampleProject(), form = OpenView(project)
            ' OnActivated is protected, so it is reached by reflection; the first call settles
            ' activation before the user zoom is applied.
            Dim activate = Sub() GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form, {EventArgs.Empty})
            activate()
            form.ViewportState.Zoom *= 4
            Dim zoom = form.ViewportState.Zoom
            ' A second activation must not refit the view: the zoom, four times the fitted one,
            ' has to survive it.
            activate()
            Assert.Equal(zoom, form.ViewportState.Zoom)
        End Using
    End Sub

End Class
