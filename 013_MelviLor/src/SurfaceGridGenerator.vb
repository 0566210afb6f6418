Imports OSGeo.GDAL

Public Class SurfaceGridGenerator

    ''' <summary>
    ''' Wraps the shared localization lookup so every message from this class is looked up under the
    ''' "SurfaceGridGenerator" section.
    ''' </summary>
    Private Shared Function TranslateGrid(key As String, ParamArray arguments() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("SurfaceGridGenerator", key, arguments)
    End Function

    ' Guarda la grilla derivada de la superficie como un raster GeoTIFF.
    Public Shared Function SaveGridAsTiff(grid As RMFreeCore.Geometry.Triangulation.RegularGridResult, outputPath As String) As String
        Gdal.AllRegister()

        ' Get GTiff driver
        Dim tiffDriver As OSGeo.GDAL.Driver = Gdal.GetDriverByName("GTiff")
        If tiffDriver Is Nothing Then
            Throw New InvalidOperationException(TranslateGrid("Error.DriverNotFound", "GTiff"))
        End If

        ' Create output dataset
        Dim dataset As Dataset = tiffDriver.Create(outputPath, grid.Width, grid.Height, 1, OSGeo.GDAL.DataType.GDT_Float32, Nothing)

        ' Set geotransform
        dataset.SetGeoTransform(New Double() {
            grid.OriginX,
            grid.PixelSizeX,
            0,
            grid.OriginY,
            0,
            grid.PixelSizeY
        })

        ' Write raster data
        Dim band As Band = dataset.GetRasterBand(1)
        ' Values are written as one Float32 band with Width*Height entries in row-major order.
        band.WriteRaster(0, 0, grid.Width, grid.Height, grid.Values,
                         grid.Width, grid.Height, 0, 0)

        ' Set no-data value
        band.SetNoDataValue(Double.NaN)

        ' Cleanup
        dataset.FlushCache()
        ' The file is only complete after Dispose. Returning earlier would leave it unwritten.
        dataset.Dispose()

        Return outputPath
    End Function

    ' Genera una grilla de elevaciones a partir de una superficie 3D
    ' usando puntos muestreados de la superficie como muestras Z.
    Public Shared Sub GenerateGridFromSurface(proy As ProyectoGeom, groupIndex As Integer, gridStep As Double)
        ' Samples the surface, then sets each cell to a Z value weighted by 1/d² over all samples.
        ' Cost grows with cells times samples.
        Gdal.AllRegister()
        OSGeo.OGR.Ogr.RegisterAll()

        ' 1. Obtener puntos muestreados de la superficie
        Dim samples = ProyectoTriangulationSource.SamplePointsFromSurfaceGroup(proy, groupIndex, gridStep)
        If samples.Count < 3 Then Throw New InvalidOperationException(TranslateGrid("Error.InsufficientPoints"))

        ' 2. Crear capa temporal de puntos con campo Z
        Dim tempVec = OSGeo.OGR.Ogr.GetDriverByName("Memory").CreateDataSource("mem", Nothing)
        Dim layer As OSGeo.OGR.Layer = tempVec.CreateLayer("points", Nothing, OSGeo.OGR.wkbGeometryType.wkbPoint, Nothing)
        Dim zField As New OSGeo.OGR.FieldDefn("Z", OSGeo.OGR.FieldType.OFTReal)
        layer.CreateField(zField, 0)

        For Each p In samples
            Dim featureDefn = layer.GetLayerDefn()
            Dim feature As New OSGeo.OGR.Feature(featureDefn)
            Dim geom As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint)
            geom.AddPoint(p.X, p.Y, p.Z)
            feature.SetGeometry(geom)
            feature.SetField("Z", p.Z)
            layer.CreateFeature(feature)
            geom.Dispose()
            feature.Dispose()
        Next

        ' 3. Calcular dimensiones de la grilla
        Dim extent As New OSGeo.OGR.Envelope()
        ' Force=1 makes OGR compute the extent from the features instead of trusting cached
        ' bounds.
        layer.GetExtent(extent, 1)
        Dim xMin = extent.MinX, xMax = extent.MaxX, yMin = extent.MinY, yMax = extent.MaxY
        zField.Dispose()
        tempVec.Dispose()
        ' CInt rounds to nearest, with ties to even. Example: width 105 with step 10 gives 10.5
        ' and then 10 columns; width 115 gives 11.5 and then 12.
        Dim nx = CInt((xMax - xMin) / gridStep)
        Dim ny = CInt((yMax - yMin) / gridStep)

        ' 4. Crear raster de destino temporal
        Dim tiffDriver As OSGeo.GDAL.Driver = Gdal.GetDriverByName("GTiff")
        ' The same fixed name is reused, so each call overwrites the previous temporary raster.
        Dim tempFile = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "surface_dem.tif")
        Dim dataset = tiffDriver.Create(tempFile, nx, ny, 1, DataType.GDT_Float32, Nothing)
        dataset.SetGeoTransform(New Double() {xMin, gridStep, 0, yMax, 0, -gridStep})
        Dim band As Band = dataset.GetRasterBand(1)

        ' 5. Calcular Z promedio para cada celda
        Dim values(nx * ny - 1) As Single
        For iy = 0 To ny - 1
            For ix = 0 To nx - 1
                ' The sample position is the cell's center, half a step from the cell's
                ' upper-left corner given by the geotransform origin at xMin, yMax.
                Dim cx = xMin + (ix + 0.5) * gridStep
                Dim cy = yMax - (iy + 0.5) * gridStep
                Dim sumZ = 0.0
                Dim weightSum = 0.0

                For Each pt In samples
                    Dim dx = pt.X - cx, dy = pt.Y - cy
                    Dim dist = Math.Sqrt(dx * dx + dy * dy)
                    ' A sample closer than 0.0001 replaces the weighted average outright. This
                    ' also avoids dividing by zero.
                    If dist < 0.0001 Then
                        sumZ = pt.Z
                        weightSum = 1
                        Exit For
                    End If
                    ' Example: z=10 at distance 1 and z=20 at distance 2 give weights 1 and 0.25,
                    ' so (10+5)/1.25 = 12.
                    Dim w = 1.0 / (dist * dist)
                    weightSum += w
                    sumZ += pt.Z * w
                Next
                values(iy * nx + ix) = CSng(sumZ / weightSum)
            Next
        Next
        band.WriteRaster(0, 0, nx, ny, values, nx, ny, 0, 0)
        dataset.FlushCache()
        dataset.Dispose()

        ' 6. Importar el DEM
        RasterImporter.ImportarRaster(proy, tempFile, 1.0)
    End Sub
End Class
