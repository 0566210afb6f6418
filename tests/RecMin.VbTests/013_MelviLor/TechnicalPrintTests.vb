Imports System.Drawing
Imports System.IO
Imports GarmeRen
Imports MelviLor

Public Class TechnicalPrintTests

    <Fact>
    Public Sub PageFitsTheViewAndPrintsTheDrawingWithATitleBlockAndLogo()
        Dim project As New ProyectoGeom()
        EntitiesSaveHelper.GuardarComoLinea(project, New List(Of Point3D) From {New Point3D(-100, -50, 0), New Point3D(100, 50, 0)}, False)
        ' Zoom 2 over an 800 x 600 view shows 400 x 300 drawing units, which VisibleWidth and
        ' VisibleHeight must report.
        Dim view As New ViewState With {.TipoVista = TipoVista.XY, .Zoom = 2, .OrigenX = 0, .OrigenY = 0, .OffsetX = 400, .OffsetY = 300}
        Dim logoPath = Path.Combine(Path.GetTempPath(), "RecMinLogo" & Guid.NewGuid().ToString("N") & ".png")
        ' The logo is solid red so that its pixels can be told apart from the black drawing when
        ' the sheet is scanned.
        Using logo As New Bitmap(40, 40), lg = Graphics.FromImage(logo)
            lg.Clear(Color.Red)
            logo.Save(logoPath, Imaging.ImageFormat.Png)
        End Using
        Try
            Using page As New TechnicalPrintPage(project, New Size(800, 600), view)
                Assert.Equal((400.0, 300.0), (page.VisibleWidth, page.VisibleHeight))
                ' The sheet is 297 x 210 mm with a 10 mm margin. The same area is used for the fit
                ' scale and for placing the title block.
                Dim area = TechnicalPrintPage.DrawingArea(297, 210, 10, True)
                ' 300 m over the 190 mm high drawing area.
                Assert.Equal(300 / 0.19, page.FitScale(area), 3)
                Dim titleBlock As New PrintTitleBlock With {.Enabled = True, .Company = "Lanritra", .Title = "Pit plan", .LogoPath = logoPath}
                ' The bitmap is sized as the sheet's millimetres times UnitsPerMm.
                Dim width = CInt(297 * TechnicalPrintPage.UnitsPerMm), height = CInt(210 * TechnicalPrintPage.UnitsPerMm)
                Using sheet As New Bitmap(width, height), g = Graphics.FromImage(sheet)
                    page.Render(g, 297, 210, 10, 2000, False, 0, titleBlock)
                    Dim block = titleBlock.Bounds(area)
                    Dim red = 0, inked = 0
                    ' The scan samples every second pixel in both directions and skips two pixels
                    ' at each edge of the area.
                    For y = CInt(area.Top) + 2 To CInt(area.Bottom) - 2 Step 2
                        For x = CInt(area.Left) + 2 To CInt(area.Right) - 2 Step 2
                            Dim c = sheet.GetPixel(x, y)
                            ' Inside the title block only strongly red pixels count, as logo.
                            ' Anywhere else, any pixel that is not white counts as drawing.
                            If block.Contains(x, y) Then
                                If c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60 Then red += 1
                            ElseIf c.ToArgb() <> Color.White.ToArgb() Then
                                inked += 1
                            End If
                        Next
                    Next
                    ' Both thresholds are loose lower bounds, and the counts go into the messages
                    ' so a failure shows how far off it was.
                    Assert.True(red > 50, "logo pixels: " & red)
                    Assert.True(inked > 20, "drawing pixels: " & inked)
                End Using
                ' The same call with 0 in place of 2000 must be refused with ArgumentException.
                Assert.Throws(Of ArgumentException)(Sub() page.Render(Graphics.FromImage(New Bitmap(1, 1)), 297, 210, 10, 0, False, 0))
            End Using
        Finally
            File.Delete(logoPath)
        End Try
    End Sub

End Class
