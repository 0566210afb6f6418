Imports System.Drawing
Imports System.IO
Imports MelviLor

Public Class RasterImportTests

    <Fact>
    Public Sub PngWithWorldFileIsPlacedWhereTheWorldFileSays()
        Dim folder = Path.Combine(Path.GetTempPath(), "RecMinRaster" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim png = Path.Combine(folder, "pit.png")
            ' A 4 x 2 bitmap with one red pixel. PixelWidth and PixelHeight must later report
            ' exactly this size.
            Using bmp As New Bitmap(4, 2)
                bmp.SetPixel(0, 0, Color.Red)
                bmp.Save(png, Imaging.ImageFormat.Png)
            End Using
            ' Pixel size 2, upper-left pixel centred at (1000, 5000).
            File.WriteAllLines(Path.Combine(folder, "pit.pgw"), {"2", "0", "0", "-2", "1000", "5000"})

            Dim project As New ProyectoGeom()
            ' The .pgw file beside the PNG shares its base name and supplies the placement.
            RecMinImporter.CargarRecMinEnProyecto(project, png, "TOT", 0)

            Dim image = project.Rasters.Images.Single()
            ' The raster group is named after the file without its extension.
            Assert.Equal("pit", project.Rasters.Groups(image.GroupIndex).Name)
            Assert.True(image.IsGeoreferenced)
            Assert.Equal((4, 2), (image.PixelWidth, image.PixelHeight))
            ' The world file gives pixel centres, while the geotransform starts at the outer
            ' corner, so half a pixel is moved: GT0 = 1000 - 2/2 = 999 and GT3 = 5000 + 2/2 =
            ' 5001. The -2 row step is kept in GT5.
            Assert.Equal((999.0, 2.0, 0.0, 5001.0, 0.0, -2.0), (image.GT0, image.GT1, image.GT2, image.GT3, image.GT4, image.GT5))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
