' Reads one band of a GDAL raster into memory along with its validity mask. Each fully valid 2×2
' block of pixel centres becomes two triangles, placed by a six-term affine geotransform, and the
' triangles go to the triangle contouring routine. IsTiff is a separate extension test. Transform
' packs an image entity's six geotransform terms into the order that Generate's centre formula and
' the conversion code both read.
Imports System.Globalization
Imports System.Text.Json
Imports GarmeRen

Public NotInheritable Class RasterContourOperations
    Public Shared Function IsTiff(path As String) As Boolean
        ' The match ignores case, so "A.TIF" and "b.tiff" pass, while ".geotiff" and a path with
        ' no extension do not.
        Return {".tif", ".tiff"}.Contains(IO.Path.GetExtension(path), StringComparer.OrdinalIgnoreCase)
    End Function

    Public Shared Function Transform(image As RasterImageEntity) As Double()
        ' Terms are ordered as GDAL orders them: x origin, x step per column, x step per row, y
        ' origin, y step per column, y step per row.
        Return {image.GT0, image.GT1, image.GT2, image.GT3, image.GT4, image.GT5}
    End Function

    ''' <summary>
    ''' Contour lines of one band of an elevation raster, every interval from origin: the cells between four
    ''' valid pixel centres, placed by the geotransform (the raster's own when none is given), are split into
    ''' two triangles each and contoured in plan as a triangulation is. Colour bands and rasters without a
    ''' georeference are refused.
    ''' </summary>
    Public Shared Function Generate(path As String, band As Integer, interval As Double, origin As Double,
                                    cancellation As Threading.CancellationToken, progress As IProgress(Of Double),
                                    Optional geoTransform As Double() = Nothing) As GalvaRo.Surfaces.TriangleContourResult
        ' Drivers must be registered before Gdal.Open can recognise any format.
        OSGeo.GDAL.Gdal.AllRegister()
        Using dataset = OSGeo.GDAL.Gdal.Open(path, OSGeo.GDAL.Access.GA_ReadOnly)
            ' Band numbers are 1-based, so band 0 is refused just as a band past RasterCount is.
            If dataset Is Nothing OrElse band < 1 OrElse band > dataset.RasterCount Then Throw New ArgumentException("InvalidRaster")
            Dim source = dataset.GetRasterBand(band)
            If source.GetRasterColorTable() IsNot Nothing OrElse {OSGeo.GDAL.ColorInterp.GCI_PaletteIndex, OSGeo.GDAL.ColorInterp.GCI_RedBand, OSGeo.GDAL.ColorInterp.GCI_GreenBand,
                    OSGeo.GDAL.ColorInterp.GCI_BlueBand, OSGeo.GDAL.ColorInterp.GCI_AlphaBand}.Contains(source.GetRasterColorInterpretation()) Then Throw New ArgumentException("NotElevationRaster")
            ' A caller-supplied array replaces the raster's own transform entirely; it is still
            ' checked below.
            Dim t = geoTransform
            If t Is Nothing Then
                t = New Double(5) {}
                dataset.GetGeoTransform(t)
            End If
            ' GDAL reports the identity transform (0, 1, 0, 0, 0, 1) for a raster without georeference.
            If t.Length <> 6 OrElse t(1) * t(5) - t(2) * t(4) = 0 OrElse t.SequenceEqual({0.0, 1.0, 0.0, 0.0, 0.0, 1.0}) Then Throw New ArgumentException("NoGeoreference")
            Dim width = dataset.RasterXSize, height = dataset.RasterYSize
            ' Both buffers are row-major; pixel (x, y) sits at index y * width + x.
            Dim values(width * height - 1) As Double, valid(width * height - 1) As Byte
            source.ReadRaster(0, 0, width, height, values, width, height, 0, 0)
            ' The mask holds 0 for pixels GDAL treats as invalid, such as nodata, and non-zero
            ' otherwise.
            source.GetMaskBand().ReadRaster(0, 0, width, height, valid, width, height, 0, 0)
            ' The 0.5 offsets move from the pixel corner to its centre. With t = (1000, 2, 0,
            ' 5000, 0, -2), pixel (0, 0) lands at (1001, 4999).
            Dim centre = Function(x As Integer, y As Integer) New Point3D(t(0) + (x + 0.5) * t(1) + (y + 0.5) * t(2), t(3) + (x + 0.5) * t(4) + (y + 0.5) * t(5), values(y * width + x))
            Dim usable = Function(x As Integer, y As Integer) valid(y * width + x) <> 0 AndAlso IsFinite(values(y * width + x))
            Dim faces As New List(Of GalvaRo.Lines.ProjectionFace)
            For y = 0 To height - 2
                cancellation.ThrowIfCancellationRequested()
                For x = 0 To width - 2
                    ' One invalid corner drops the whole cell. Nodata holes therefore become gaps
                    ' rather than triangles that slope down to a fill value.
                    If usable(x, y) AndAlso usable(x + 1, y) AndAlso usable(x, y + 1) AndAlso usable(x + 1, y + 1) Then
                        faces.Add(New GalvaRo.Lines.ProjectionFace(centre(x, y), centre(x + 1, y), centre(x + 1, y + 1)))
                        faces.Add(New GalvaRo.Lines.ProjectionFace(centre(x, y), centre(x + 1, y + 1), centre(x, y + 1)))
                    End If
                Next
            Next
            ' An all-invalid raster, or one only one pixel wide or high, yields no cells at all.
            If faces.Count = 0 Then Throw New ArgumentException("NotElevationRaster")
            ' Math.Max keeps the fraction defined when the contouring reports a Total of 0.
            Dim report = If(progress Is Nothing, Nothing, New Progress(Of GalvaRo.Surfaces.ContourProgress)(Sub(p) progress.Report(p.Processed / Math.Max(1, p.Total))))
            Return GalvaRo.Surfaces.TriangleContours.Generate(faces, GalvaRo.Surfaces.ContourPlane.XY, interval, origin, cancellation, report)
        End Using
    End Function

    Private Shared Function Number(value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

End Class
