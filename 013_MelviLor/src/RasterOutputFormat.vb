''' <summary>
''' Names one GDAL driver with its file extension and display name; ToString shows the name.
''' </summary>
Public NotInheritable Class RasterOutputFormat
    Public Property Driver As String
    Public Property Extension As String
    Public Property Name As String
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
