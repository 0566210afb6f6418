Imports System.Globalization
Imports System.Text.Json
Imports GarmeRen

Public NotInheritable Class RasterContourOperations
    ''' <summary>
    ''' The extension test ignores case, so ".TIF" also counts.
    ''' </summary>
    Public Shared Function IsTiff(path As String) As Boolean
        Return {".tif", ".tiff"}.Contains(IO.Path.GetExtension(path), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns GT0 to GT5 in GDAL geotransform order, ready for SetGeoTransform.
    ''' </summary>
    Public Shared Function Transform(image As RasterImageEntity) As Double()
        Return {image.GT0, image.GT1, image.GT2, image.GT3, image.GT4, image.GT5}
    End Function

    Private Shared Function Number(value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

End Class
