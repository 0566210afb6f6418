' Imports an image file into the project's raster collection through GDAL, storing its pixel size,
' a georeferenced flag and the six affine geotransform coefficients in a RasterImageEntity.
' ImportarRaster validates input, opens the dataset, and decides georeferencing from the
' projection string, the transform and any ground control points. A non-georeferenced image is
' handed to CentrarRasterEnProyecto, which replaces its transform with a north-up one centered on
' the project's global bounding box. The entity then goes into a group named after the file,
' created with a matching draw item, and the dataset is disposed in every path after it opens.
Imports System.IO
Imports OSGeo.GDAL
Imports RMFreeCore.Localization
Imports GarmeRen

Public Class RasterImporter

#Region "Translation"

    ''' <summary>
    ''' Looks up messages under the "RasterImporter" section, passing any arguments on for
    ''' formatting.
    ''' </summary>
    Private Shared Function TranslateRaster(key As String, ParamArray arguments() As Object) As String
        Return LocalizationService.T("RasterImporter", key, arguments)
    End Function

#End Region

    ''' <summary>
    ''' Importa un raster a la sección Rasters del proyecto.
    ''' Si el raster NO está georreferenciado, se coloca centrado sobre el bounding global del proyecto,
    ''' conservando el tamaño en píxeles usando un GSD por defecto.
    ''' </summary>
    Public Shared Sub ImportarRaster(proy As ProyectoGeom, rutaRaster As String, Optional defaultNonGeoreferencedPixelSize As Double = 1.0)

        If proy Is Nothing Then
            Throw New ArgumentNullException("proy")
        End If

        If String.IsNullOrWhiteSpace(rutaRaster) Then
            Throw New ArgumentException(TranslateRaster("Error.EmptyPath"), "rutaRaster")
        End If

        If Not File.Exists(rutaRaster) Then
            Throw New FileNotFoundException(TranslateRaster("Error.FileNotFound", rutaRaster), rutaRaster)
        End If

        ' Drivers must be registered before Gdal.Open so that it can recognize the file format.
        Gdal.AllRegister()

        Dim ds As Dataset = Gdal.Open(rutaRaster, Access.GA_ReadOnly)

        ' A null dataset means no driver could read the file; it is turned into an exception
        ' before the Try, so Dispose is never called on Nothing.
        If ds Is Nothing Then
            Throw New InvalidOperationException(TranslateRaster("Error.CannotOpen", rutaRaster))
        End If

        Try
            ' VB declares upper bound 5, giving the six slots GetGeoTransform fills.
            Dim gt(5) As Double
            Dim isGeoFlag As Boolean = False

            Try
                ds.GetGeoTransform(gt)

                Dim hasProj As Boolean = Not String.IsNullOrWhiteSpace(ds.GetProjectionRef())
                ' GDAL reports (0,1,0,0,0,1) when a file has no transform; each coefficient is
                ' compared against that within 1e-12.
                Dim isIdentity As Boolean = Math.Abs(gt(0)) < 0.000000000001 _
                                         AndAlso Math.Abs(gt(1) - 1.0) < 0.000000000001 _
                                         AndAlso Math.Abs(gt(2)) < 0.000000000001 _
                                         AndAlso Math.Abs(gt(3)) < 0.000000000001 _
                                         AndAlso Math.Abs(gt(4)) < 0.000000000001 _
                                         AndAlso Math.Abs(gt(5) - 1.0) < 0.000000000001

                ' Any one signal counts as georeferenced; for example, a plain PNG with no
                ' projection, identity transform and no GCPs gives False.
                isGeoFlag = hasProj OrElse Not isIdentity OrElse ds.GetGCPCount() > 0

            Catch
                ' Any failure while reading metadata is treated as not georeferenced, so the
                ' coefficients are normally replaced by the centering step.
                isGeoFlag = False
            End Try

            Dim img As New RasterImageEntity() With {
                .FilePath = rutaRaster,
                .PixelWidth = ds.RasterXSize,
                .PixelHeight = ds.RasterYSize,
                .IsGeoreferenced = isGeoFlag,
                .GT0 = gt(0),
                .GT1 = gt(1),
                .GT2 = gt(2),
                .GT3 = gt(3),
                .GT4 = gt(4),
                .GT5 = gt(5),
                .Visible = True,
                .Opacity = 1.0
            }

            ' Only non-georeferenced images are moved; real transforms are kept exactly as read.
            If Not isGeoFlag Then
                CentrarRasterEnProyecto(proy, img, defaultNonGeoreferencedPixelSize)
            End If

            ' The group name is the file name without extension, e.g. "ortho.tif" becomes "ortho".
            Dim nombreGrupo As String = Path.GetFileNameWithoutExtension(rutaRaster)
            Dim idxGrupo As Integer = GetOrCreateRasterGroup(proy, nombreGrupo)

            proy.Rasters.AddImageToGroup(idxGrupo, img)

        Finally
            ' Releases the GDAL dataset even when centering or adding the image throws.
            ds.Dispose()
        End Try
    End Sub

    Private Shared Sub CentrarRasterEnProyecto(proy As ProyectoGeom, ByRef img As RasterImageEntity, defaultPixelSize As Double)

        If proy Is Nothing OrElse img Is Nothing Then
            Return
        End If

        ' Zero-size images are left untouched, keeping their original transform and a false
        ' georeferenced flag.
        If img.PixelWidth <= 0 OrElse img.PixelHeight <= 0 Then
            Return
        End If

        ' Zero, negative, NaN or infinite pixel sizes fall back to 1 world unit per pixel.
        If defaultPixelSize <= 0 OrElse Double.IsNaN(defaultPixelSize) OrElse Double.IsInfinity(defaultPixelSize) Then
            defaultPixelSize = 1.0
        End If

        ' Centro del proyecto (usamos bounding global actual)
        Dim bb = proy.GetGlobalBoundingBox()
        Dim proyMin = bb.Item1
        Dim proyMax = bb.Item2

        Dim centerX As Double
        Dim centerY As Double

        Dim spanX As Double = proyMax.X - proyMin.X
        Dim spanY As Double = proyMax.Y - proyMin.Y

        ' Only positive, finite spans on both axes count as a usable extent; an empty project or
        ' one whose points share an X or Y value falls back to the origin.
        If spanX > 0.0 AndAlso spanY > 0.0 AndAlso
           Not Double.IsNaN(spanX) AndAlso Not Double.IsNaN(spanY) AndAlso
           Not Double.IsInfinity(spanX) AndAlso Not Double.IsInfinity(spanY) Then

            centerX = (proyMin.X + proyMax.X) * 0.5
            centerY = (proyMin.Y + proyMax.Y) * 0.5
        Else
            ' Si no hay extensión válida, centramos en el origen.
            centerX = 0.0
            centerY = 0.0
        End If

        ' GSD por defecto (si no sabemos nada del raster)
        Dim pixelSizeX As Double = defaultPixelSize
        Dim pixelSizeY As Double = defaultPixelSize

        ' Example: 1000x500 pixels at size 0.5 with center (100,200) gives width 500 and height
        ' 250, so GT0 = -150 and GT3 = 325, spanning X -150..350 and Y 75..325.
        Dim widthWorld As Double = img.PixelWidth * pixelSizeX
        Dim heightWorld As Double = img.PixelHeight * pixelSizeY

        ' Recalculamos el geotransform centrado sobre el proyecto.
        img.GT0 = centerX - widthWorld * 0.5
        img.GT1 = pixelSizeX
        img.GT2 = 0.0
        img.GT3 = centerY + heightWorld * 0.5
        img.GT4 = 0.0
        ' Negative so that rows run downward from the top edge at GT3, the usual north-up layout
        ' with no rotation terms.
        img.GT5 = -pixelSizeY

        ' After this the synthetic transform is treated like a real one by anything reading the
        ' flag.
        img.IsGeoreferenced = True
    End Sub

    Private Shared Function GetOrCreateRasterGroup(proy As ProyectoGeom, key As String) As Integer
        ' The index returned by AddGroup is the one used both for the draw item and for adding the
        ' image.
        Dim idxGrupo As Integer = proy.Rasters.AddGroup(key)

        ' Pairs the raster group index with a draw item of entity type Imagen in the project.
        proy.EnsureDrawItem(GarmeRen.TipoEntidad.Imagen, idxGrupo)

        Return idxGrupo
    End Function

End Class
